' Paints the latest query result in the upper part of the control and training progress in a
' fixed-height strip at the bottom. Callers push state through SetPrediction, ClearPrediction,
' SetTraining and ClearHistory. Each of these stores its values in fields and invalidates, and
' OnPaint draws everything from those fields. UpdateScoreScroll derives the row count and row
' height from the control height and configures the embedded scrollbar. It runs on resize and
' whenever the name list changes, and the scrollbar's Value is the index of the first category row
' drawn.
Imports System.Drawing.Drawing2D
Imports MiniAILab.Core

Friend NotInheritable Class ResultsPanel
    Inherits Control

    ''' <summary>
    ''' Nothing means no query has been made yet; ScoresVisible, DecisionText and the paint branches
    ''' all test this before reading scores.
    ''' </summary>
    Private _probabilities() As Double
    ''' <summary>
    ''' Optional earlier probabilities, drawn as small tick markers on each bar; Nothing hides the
    ''' markers and switches the legend text.
    ''' </summary>
    Private _before() As Double
    Private _names() As String = {}
    ''' <summary>
    ''' Rows at an index of this value or higher are drawn muted, without a bar and with a dash, so
    ''' the name list may be longer than the filled categories.
    ''' </summary>
    Private _categoryCount As Integer
    Private _word As String = String.Empty
    ''' <summary>
    ''' While true, scores show an ellipsis and bars and check marks stay hidden until
    ''' RevealPrediction clears it.
    ''' </summary>
    Private _waiting As Boolean
    Private _knownWord As Boolean
    ''' <summary>
    ''' Nothing shows a dash as the loss and stops SetTraining from adding a history point.
    ''' </summary>
    Private _loss? As Double
    Private _epoch As Integer
    Private _targetEpochs As Integer
    Private _sampleCount As Integer
    Private _rate As Double = 0.03
    Private _state As String = "Noch nicht trainiert"
    ''' <summary>
    ''' Points are (epoch, loss) pairs; SetTraining keeps the X of consecutive points distinct, and
    ''' DrawLoss rescales them to the curve area.
    ''' </summary>
    Private ReadOnly _history As New List(Of PointF)()
    ''' <summary>
    ''' Pixel height reserved at the bottom for the training section; ScoreTop is the y of the first
    ''' score row.
    ''' </summary>
    Private Const TrainingHeight = 158
    Private Const ScoreTop = 108
    Private Const MinimumScoreRowHeight! = 22F
    Private _visibleScoreRows As Integer = 1
    Private _scoreRowHeight! = MinimumScoreRowHeight
    ' Vertical scrollbar confined to the score column.
    Private ReadOnly _scoreScroll As New VScrollBar With {
        .Minimum = 0, .SmallChange = 1, .LargeChange = 1, .AccessibleName = "Weitere Kategorieergebnisse"}

    Public Sub New()
        DoubleBuffered = True
        SetStyle(ControlStyles.ResizeRedraw, True)
        BackColor = Theme.Surface
        Dock = DockStyle.Fill
        Margin = New Padding(0)
        AccessibleName = "Ergebnis, Wahrscheinlichkeiten und Trainingsfortschritt"
        Controls.Add(_scoreScroll)
        ' Scrolling only needs a repaint, because OnPaint reads the scrollbar Value as the first
        ' row to draw.
        AddHandler _scoreScroll.ValueChanged, Sub()
                                                  Invalidate()
                                              End Sub
    End Sub

    Public Sub SetPrediction(word As String,
                             names() As String,
                             count As Integer,
                             probabilities() As Double,
                             before() As Double,
                             waiting As Boolean,
                             isKnownWord As Boolean)
        _word = word
        ' The arrays are cloned so later changes to the caller's arrays do not alter what is
        ' painted.
        _names = CType(names.Clone(), String())
        _categoryCount = count
        _probabilities = CType(probabilities.Clone(), Double())
        _before = If(before Is Nothing, Nothing, CType(before.Clone(), Double()))
        _waiting = waiting
        _knownWord = isKnownWord
        ' The name count may have changed, so the scroll range and row sizes are recomputed before
        ' the repaint.
        UpdateScoreScroll()
        Invalidate()
    End Sub

    Public Sub RevealPrediction()
        _waiting = False
        Invalidate()
    End Sub

    Public ReadOnly Property ScoresVisible As Boolean
        Get
            ' Unknown words have probabilities but are still treated as not visible, so their rows
            ' show dashes.
            Return _probabilities IsNot Nothing AndAlso _knownWord
        End Get
    End Property

    Public ReadOnly Property DecisionText As String
        Get
            If _probabilities Is Nothing Then Return "Wort eingeben → ABFRAGEN"
            If Not _knownWord Then Return "Unbekannt · nicht im Datensatz"

            ' Matches come from QueryPrediction limited to _categoryCount; the message picks
            ' singular or plural from the match count.
            Dim prediction As New QueryPrediction(_word, _probabilities, False)
            Dim matches = prediction.MatchedIndices(_categoryCount)
            Dim categoryNoun = If(matches.Length = 1, " Kategorie", " Kategorien")
            Return If(matches.Length = 0,
                      "Keine Kategorie ab 50 %",
                      $"{matches.Length}{categoryNoun} ab 50 % (✓)")
        End Get
    End Property

    Public Sub ClearPrediction(names() As String, count As Integer)
        _word = String.Empty
        _names = CType(names.Clone(), String())
        _categoryCount = count
        _probabilities = Nothing
        _before = Nothing
        _waiting = False
        _knownWord = False
        ' Returns to the first row so the next result starts at the top of the list.
        _scoreScroll.Value = 0
        UpdateScoreScroll()
        Invalidate()
    End Sub

    Public Sub SetTraining(epoch As Integer, targetEpochs As Integer, loss As Double?,
                           count As Integer, rate As Double, state As String, recordPoint As Boolean)
        _epoch = epoch
        _targetEpochs = targetEpochs
        _loss = loss
        _sampleCount = count
        _rate = rate
        _state = state
        ' A point is added only when the caller asks for one and a loss exists.
        If recordPoint AndAlso loss.HasValue Then
            ' A repeated update for the same epoch keeps the first loss recorded for it.
            If _history.Count = 0 OrElse _history(_history.Count - 1).X <> epoch Then
                _history.Add(New PointF(epoch, CSng(loss.Value)))
            End If
            ' Thinning walks backwards so earlier indices stay valid. With 501 points it removes
            ' indices 499, 497 … 1, which is 250 points, and keeps 251, including the first and
            ' last.
            If _history.Count > 500 Then
                ' Drop every other intermediate point to keep the curve readable.
                For i As Integer = _history.Count - 2 To 1 Step -2
                    _history.RemoveAt(i)
                Next
            End If
        End If
        Invalidate()
    End Sub

    Public Sub ClearHistory()
        _history.Clear()
        Invalidate()
    End Sub

    Private Sub UpdateScoreScroll()
        If _scoreScroll Is Nothing Then Return
        ' The score rows share the space between header and training panel.
        Dim vis = Math.Max(MinimumScoreRowHeight, CSng(Height - TrainingHeight - ScoreTop - 25))
        ' Example: Height 400 gives vis = 400 − 158 − 108 − 25 = 109 and maxRows = floor(109 / 22)
        ' = 4.
        Dim maxRows = Math.Max(1, CInt(Math.Floor(vis / MinimumScoreRowHeight)))
        Dim scrollable = _names.Length > maxRows
        ' When scrolling, 21 pixels are taken back for the range caption drawn at trainingTop −
        ' 46. With 6 names and vis 109 this leaves 88, which gives 4 rows of 22. With 3 names
        ' nothing is reserved and each row gets min(37, 109 / 3) ≈ 36.3.
        If scrollable Then vis = Math.Max(MinimumScoreRowHeight, vis - 21)
        _visibleScoreRows = Math.Max(1, Math.Min(_names.Length, CInt(Math.Floor(vis / MinimumScoreRowHeight))))
        _scoreRowHeight = Math.Min(37.0F, vis / _visibleScoreRows)
        ' Value is clamped to the last valid first row (names − visible rows) before Maximum can
        ' shrink below it.
        _scoreScroll.Value = Math.Min(_scoreScroll.Value, Math.Max(0, _names.Length - _visibleScoreRows))
        ' Maximum = n − 1 together with LargeChange = visible rows makes the largest value the
        ' scrollbar can reach n − visible, which matches the clamp above.
        _scoreScroll.Maximum = Math.Max(0, _names.Length - 1)
        _scoreScroll.LargeChange = _visibleScoreRows
        _scoreScroll.Visible = scrollable
        ' The bar sits in a 16-pixel strip at the right edge, as tall as the visible rows.
        _scoreScroll.SetBounds(Math.Max(0, Width - 19), ScoreTop, 16, CInt(_visibleScoreRows * _scoreRowHeight))
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        UpdateScoreScroll()
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        If _scoreScroll.Visible Then
            ' Each wheel notch moves three rows against the wheel direction and is clamped to 0 …
            ' n − visible. The sign of Delta is used, not its size.
            _scoreScroll.Value = Math.Max(0, Math.Min(_names.Length - _visibleScoreRows,
                                                      _scoreScroll.Value - Math.Sign(e.Delta) * 3))
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        Dim inset = 22.0F
        Dim textWidth = Width - inset * 2
        Dim trainingTop = CSng(Height - TrainingHeight)

        ' ---------- RANKING ----------
        Theme.DrawText(g, "ERGEBNIS / MEHRFACHZUORDNUNG", 9, Theme.Muted,
                       New RectangleF(inset, 15, textWidth, 25), True, StringAlignment.Near)
        Theme.DrawText(g, If(_probabilities Is Nothing, "Keine Abfrage", "» " & _word & " «"), 22, Theme.Ink,
                       New RectangleF(inset, 43, textWidth, 38), True, StringAlignment.Near)
        ' Check marks are computed only for visible scores; otherwise an empty array means no row
        ' is a hit.
        Dim matched = If(ScoresVisible,
                         New QueryPrediction(_word, _probabilities, False).MatchedIndices(_categoryCount),
                         New Integer() {})
        ' Unknown words get orange status text; in every other state it is cyan.
        Theme.DrawText(g, If(_waiting AndAlso ScoresVisible, "Signal durchläuft das Netz …", DecisionText), 10,
                       If(_probabilities IsNot Nothing AndAlso Not _knownWord, Theme.Orange, Theme.Cyan),
                       New RectangleF(inset, 82, textWidth, 24), True, StringAlignment.Near)

        Dim rowHeight = _scoreRowHeight
        ' Rows shorter than 30 pixels move the bar and marker up so they fit inside the 22-pixel
        ' minimum row.
        Dim compact = rowHeight < 30
        Dim firstScore = _scoreScroll.Value
        If _names.Length > 0 Then
            ' Draws from the first visible row to whichever comes first: the last visible row or
            ' the last name.
            For score = firstScore To Math.Min(_names.Length - 1, firstScore + _visibleScoreRows - 1)
                Dim y = ScoreTop + (score - firstScore) * rowHeight
                Dim filled = score < _categoryCount
                Dim shown = filled AndAlso ScoresVisible
                Dim colour = If(filled, Theme.OutputColor(score), Theme.Muted)
                ' Hits are hidden while waiting, so check marks appear only after
                ' RevealPrediction.
                Dim hit = Not _waiting AndAlso matched.Contains(score)
                Theme.DrawText(g, If(hit, "✓ ", "") & (score + 1).ToString("00") & "  " & _names(score), 9, colour,
                               New RectangleF(inset, y, textWidth - 67, 20),
                               hit,
                               StringAlignment.Near)
                ' "P1" formats a value such as 0.873 as 87.3 % in the current culture's style.
                Theme.DrawText(g, If(Not shown, "—", If(_waiting, "…", _probabilities(score).ToString("P1"))), 9, Theme.Ink,
                               New RectangleF(Width - inset - 70, y, 70, 20), True, StringAlignment.Far)

                If filled Then
                    Using field As New SolidBrush(Theme.Field), fill As New SolidBrush(colour)
                        g.FillRectangle(field, inset, y + If(compact, 19, 23), textWidth, 3)
                        ' Bar length is textWidth times the probability, so a full bar needs a
                        ' value of 1.
                        If shown AndAlso Not _waiting Then g.FillRectangle(fill, inset, y + If(compact, 19, 23), textWidth * CSng(_probabilities(score)), 3)
                    End Using
                End If
                If shown AndAlso _before IsNot Nothing Then
                    Using marker As New Pen(Theme.Ink, 1)
                        ' The marker x is placed the same way as a bar end, using the earlier
                        ' probability.
                        Dim markerX = inset + textWidth * CSng(_before(score))
                        g.DrawLine(marker, markerX, y + If(compact, 17, 20), markerX, y + If(compact, 21, 29))
                    End Using
                End If
            Next
        End If
        If _scoreScroll.Visible Then
            ' Example: first row index 4, 4 visible rows and 12 names give "Ausgänge 05–08 / 12".
            Theme.DrawText(g, $"Ausgänge {(firstScore + 1).ToString("00")}–{Math.Min(_names.Length, firstScore + _visibleScoreRows).ToString("00")} / {_names.Length} · scrollen",
                           8, Theme.Cyan, New RectangleF(inset, trainingTop - 46, textWidth, 20), False, StringAlignment.Near)
        End If
        ' The legend switches between an unknown-word warning, the plain range, and a range that
        ' explains the tick markers.
        Theme.DrawText(g,
                       If(_probabilities IsNot Nothing AndAlso Not _knownWord, "Unbekannt ≠ 0 % · keine gesicherte Zuordnung",
                          If(_before Is Nothing, "Je Kategorie 0–100 % · unabhängig",
                          "Je Kategorie 0–100 % · │ vor dem Training")),
                       8, Theme.Muted, New RectangleF(inset, trainingTop - 25, textWidth, 22), False, StringAlignment.Near)
        Using line As New Pen(Theme.Line)
            g.DrawLine(line, inset, trainingTop, Width - inset, trainingTop)
        End Using

        ' ---------- LEARNING ----------
        Theme.DrawText(g, "TRAINING / BINÄRE CROSS-ENTROPY", 9, Theme.Muted, New RectangleF(inset, trainingTop + 4, textWidth, 24), True, StringAlignment.Near)
        Theme.DrawText(g, If(_loss Is Nothing, "—", _loss.Value.ToString("F4")), 22, Theme.Ink, New RectangleF(inset, trainingTop + 25, textWidth * 0.48F, 44), True, StringAlignment.Near)
        Dim lossRect = New RectangleF(inset + textWidth * 0.49F, trainingTop + 33, textWidth * 0.51F, 32)
        DrawLoss(g, lossRect)
        Theme.DrawText(g, $"Epoche {_epoch:N0} / {_targetEpochs:N0}", 10, Theme.Ink, New RectangleF(inset, trainingTop + 70, textWidth, 25),
                       False, StringAlignment.Near)
        ' Epoch progress bar.
        Using track As New SolidBrush(Theme.Field), bar As New SolidBrush(Theme.Cyan)
            g.FillRectangle(track, inset, trainingTop + 100, textWidth, 3)
            ' The check on _targetEpochs avoids dividing by zero, and Min caps the bar at full
            ' width once the epoch passes the target.
            If _targetEpochs > 0 Then g.FillRectangle(bar, inset, trainingTop + 100, textWidth * CSng(Math.Min(1.0, _epoch / _targetEpochs)), 3)
        End Using
        Theme.DrawText(g, $"{_sampleCount} Beispiele   ·   η {_rate:0.000}   ·   SGD", 9, Theme.Muted,
                       New RectangleF(inset, trainingTop + 106, textWidth, 24), False, StringAlignment.Near)
        Theme.DrawText(g, _state, 8, Theme.Green, New RectangleF(inset, trainingTop + 132, textWidth, 20),
                       False, StringAlignment.Near)
    End Sub

    Private Sub DrawLoss(g As Graphics, area As RectangleF)
        Using line As New Pen(Theme.Line)
            g.DrawLine(line, area.Left, area.Bottom, area.Right, area.Bottom)
        End Using
        ' DrawLines needs at least two points, so the baseline is drawn on its own until then.
        If _history.Count < 2 Then Return
        ' The y axis is scaled to the highest loss so the peak reaches the top of the area. The
        ' floor of .001 avoids dividing by zero when every loss is 0.
        Dim maximum = Math.Max(.001F, _history.Max(Function(p As PointF) p.Y))
        Dim origin = _history(0).X
        ' Example: epochs 10 to 110 give a span of 100, and a point at epoch 60 lands halfway
        ' across the area; Max(1) guards the case where all points share one X.
        Dim span = Math.Max(1F, _history(_history.Count - 1).X - origin)
        Dim points = _history.Select(Function(pt) New PointF(area.Left + (pt.X - origin) / span * area.Width, area.Bottom - pt.Y / maximum * area.Height)).ToArray()
        Using line As New Pen(Theme.Cyan, 1.8F)
            g.DrawLines(line, points)
        End Using
    End Sub
End Class
