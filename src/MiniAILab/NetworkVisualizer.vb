' Draws a four-layer feed-forward network from a NetworkSnapshot, with weighted connections
' coloured by sign and neurons glowing by activation, and lets the user inspect single neurons.
' ShowSnapshot stores the snapshot and the query word, rebuilds the layout only when layer sizes
' change, and can start an animation in which _progress runs from 0 to 3 while a pulse wave lights
' one layer after another. LayoutNodes must run before painting or hit testing, because both rely
' on the NeuronVisual objects it places. Mouse movement sets a hovered neuron with a tooltip,
' clicking pins one, and the pinned neuron takes precedence as focus for highlighting and the
' inspector box.
Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Text
Imports MiniAILab.Core

Friend NotInheritable Class NetworkVisualizer
    Inherits Control

    ''' <summary>
    ''' Stays Nothing until the first ShowSnapshot, and while it is Nothing both LayoutNodes and
    ''' OnPaint stop early.
    ''' </summary>
    Private _snapshot As NetworkSnapshot
    Private _names() As String = New String() {}
    ''' <summary>
    ''' Output neurons whose index is at or above this count are reported as unassigned in the
    ''' details text.
    ''' </summary>
    Private _categoryCount As Integer
    Private _word As String = String.Empty
    Private _hasInput As Boolean
    ''' <summary>
    ''' Only when this is set does the details text show an output probability instead of a
    ''' placeholder.
    ''' </summary>
    Private _knownWord As Boolean
    Private ReadOnly _encoder As New WordEncoder()
    ''' <summary>
    ''' Holds the same NeuronVisual objects as _nodeLayers: this flat list serves painting and hit
    ''' testing, while _nodeLayers gives connection endpoints by layer and index.
    ''' </summary>
    Private ReadOnly _nodes As New List(Of NeuronVisual)()
    Private _nodeLayers()() As NeuronVisual
    ''' <summary>
    ''' Animation progress is derived from elapsed clock time rather than from the tick count, so
    ''' late or skipped timer ticks do not slow the wave; the timer only triggers repaints.
    ''' </summary>
    Private ReadOnly _clock As New Stopwatch()
    Private ReadOnly _timer As New Timer() With {.Interval = 25}
    Private ReadOnly _tooltip As New ToolTip() With {
        .InitialDelay = 100,
        .ReshowDelay = 50,
        .AutoPopDelay = 18000,
        .BackColor = Theme.Field,
        .ForeColor = Theme.Ink
    }
    Private _hover As NeuronVisual
    Private _pinned As NeuronVisual
    ''' <summary>
    ''' Layer L counts as reached once _progress is at least L; 3.0 means finished with every layer
    ''' lit, which is also the value used whenever nothing is animating.
    ''' </summary>
    Private _progress As Double = 3.0R
    Private _activity As String = "BEREIT"

    ''' <summary>
    ''' Raised only when the timer reaches the end, not by StopAnimation and not by a non-animated
    ''' ShowSnapshot.
    ''' </summary>
    Public Event AnimationCompleted As EventHandler

    Public Sub New()
        DoubleBuffered = True
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        BackColor = Theme.Surface
        Dock = DockStyle.Fill
        Margin = New Padding(0, 0, 14, 0)
        AccessibleName = "Neuronales Netz mit echten Gewichten und Aktivierungen"
        AddHandler _timer.Tick, AddressOf AnimationTick
    End Sub

    Public ReadOnly Property IsAnimating As Boolean
        Get
            Return _timer.Enabled
        End Get
    End Property

    Public Sub ShowSnapshot(
        snapshot As NetworkSnapshot,
        names() As String,
        categoryCount As Integer,
        word As String,
        animate As Boolean,
        activity As String,
        Optional isKnownWord As Boolean = False)

        ' Computed before _snapshot is replaced so the old sizes can be compared; keeping the
        ' layout when the shape is unchanged also keeps the hover and pin state, which LayoutNodes
        ' would clear.
        Dim sizeChanged = _snapshot Is Nothing OrElse Not _snapshot.Sizes.SequenceEqual(snapshot.Sizes)
        _snapshot = snapshot
        ' The copy keeps later changes to the caller's array from altering the category names
        ' shown here.
        _names = DirectCast(names.Clone(), String())
        _categoryCount = categoryCount
        _word = word
        _hasInput = Not String.IsNullOrEmpty(word)
        _knownWord = _hasInput AndAlso isKnownWord
        _activity = activity
        _tooltip.Hide(Me)

        ' With no query word there is nothing to inspect, so both the focus and the hand cursor
        ' are dropped.
        If Not _hasInput Then
            _hover = Nothing
            _pinned = Nothing
            Cursor = Cursors.Default
        End If

        If sizeChanged Then LayoutNodes()
        ' Stopping first makes a call during a running animation restart the wave from zero.
        _timer.Stop()
        If animate Then
            _progress = 0.0R
            _clock.Restart()
            _timer.Start()
        Else
            _progress = 3.0R
            _clock.Reset()
        End If
        Invalidate()
    End Sub

    Public Sub StopAnimation()
        _timer.Stop()
        _clock.Reset()
        _progress = 3.0R
        Invalidate()
    End Sub

    Private Sub AnimationTick(sender As Object, e As EventArgs)
        ' Each layer transition takes 600 ms; for example, 900 ms elapsed gives 1.5, so layers 0
        ' and 1 are lit and pulses are halfway along the Hidden 1 to Hidden 2 connections; at 1800
        ' ms the wave ends.
        _progress = Math.Min(3.0R, _clock.Elapsed.TotalMilliseconds / 600.0R)
        If _progress >= 3.0R Then
            _timer.Stop()
            _clock.Stop()
            RaiseEvent AnimationCompleted(Me, EventArgs.Empty)
        End If
        Invalidate()
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' Positions depend on Width and Height, so every resize rebuilds them, which also clears
        ' hover and pin.
        LayoutNodes()
    End Sub

    Private Sub LayoutNodes()
        _nodes.Clear()
        _hover = Nothing
        _pinned = Nothing
        ' A control smaller than 10 px leaves _nodes empty, and OnPaint then draws only the
        ' headings.
        If _snapshot Is Nothing OrElse Width < 10 OrElse Height < 10 Then Return

        ReDim _nodeLayers(_snapshot.Sizes.Length - 1)
        ' The top offset keeps neurons below the layer labels at y 77 and 96, and the 78 px bottom
        ' reserve leaves room for the legend line at Height - 54.
        Dim top As Single = 131
        Dim usable As Single = Math.Max(80.0F, Height - top - 78.0F)
        Dim centers = LayerCenters()
        For layer = 0 To _snapshot.Sizes.Length - 1
            Dim compact = Height < 450
            ' Columns per layer: input 3 (6 when compact), Hidden 1 2 (3), Hidden 2 1 (2), output
            ' 1; a compact height below 450 px trades rows for columns.
            Dim columns = If(layer = 1, If(compact, 3, 2), If(layer = 0, If(compact, 6, 3), If(layer = 2 AndAlso compact, 2, 1)))
            Dim rows = CInt(Math.Ceiling(_snapshot.Sizes(layer) / CDbl(columns)))
            ' Dividing by rows - 1 puts the first row at top and the last at top + usable; a
            ' single row is centred by the rows = 1 branch below.
            Dim rowStep As Single = usable / Math.Max(1, rows - 1)
            Dim radius As Single = Math.Max(3.2F, Math.Min(7.0F, rowStep * 0.22F))
            Dim columnStep As Single = Math.Min(28.0F, Width * 0.026F)
            ' Output layers above eight neurons become a block 30% of the width wide. Up to 16
            ' neurons, the rows are limited to what fits at 28 px spacing: usable 300 gives
            ' floor(10.7) + 1 = 11 rows, so 14 outputs take 2 columns. Above 16 neurons, the
            ' column count aims at square cells: 64 outputs with a 300 px block and 300 px usable
            ' height give sqrt(64) = 8 columns.
            If layer = 3 AndAlso _snapshot.Sizes(layer) > 8 Then
                Dim blockWidth = Width * 0.3F
                If _snapshot.Sizes(layer) <= 16 Then
                    columns = CInt(Math.Ceiling(_snapshot.Sizes(layer) / CDbl(Math.Max(1, CInt(Math.Floor(usable / 28.0F)) + 1))))
                Else
                    columns = CInt(Math.Ceiling(Math.Sqrt(_snapshot.Sizes(layer) * blockWidth / usable)))
                End If
                rows = CInt(Math.Ceiling(_snapshot.Sizes(layer) / CDbl(columns)))
                rowStep = usable / Math.Max(1, rows - 1)
                columnStep = Math.Min(If(_snapshot.Sizes(layer) <= 16, 48.0F, 28.0F), blockWidth / Math.Max(1, columns - 1))
                radius = Math.Max(2.0F, Math.Min(4.8F, Math.Min(rowStep, columnStep) * 0.25F))
            End If

            ReDim _nodeLayers(layer)(_snapshot.Sizes(layer) - 1)
            For index = 0 To _snapshot.Sizes(layer) - 1
                ' Nodes fill column by column: with 12 inputs in 3 columns there are 4 rows, so
                ' index 5 lands in column 1, row 1.
                Dim column = index \ rows
                Dim row = index Mod rows
                Dim node As New NeuronVisual() With {
                    .Layer = layer,
                    .Index = index,
                    .Center = New PointF(Width * centers(layer) + (column - (columns - 1) / 2.0F) * columnStep,
                        top + If(rows = 1, usable / 2.0F, CSng(row * rowStep))),
                    .Radius = If(layer = 3 AndAlso _snapshot.Sizes(layer) <= 8, radius + 2.0F, radius)
                }
                _nodeLayers(layer)(index) = node
                _nodes.Add(node)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Layer centres are fractions of the width; a wide output block shifts all layers left to make
    ''' room. Reading Sizes(3) requires the snapshot to have at least four layers, as the paint loop
    ''' also assumes.
    ''' </summary>
    Private Function LayerCenters() As Single()
        If _snapshot Is Nothing OrElse _snapshot.Sizes(3) <= 8 Then
            Return New Single() {0.14F, 0.43F, 0.69F, 0.9F}
        End If
        Return New Single() {0.12F, 0.34F, 0.55F, 0.81F}
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        Theme.DrawText(g, "01 / DAS NEURONALE NETZ", 10, Theme.Ink, New RectangleF(22, 15, Width - 44, 26), True, StringAlignment.Near)
        Theme.DrawText(g, If(_hasInput, "Jede Verbindung ist ein Gewicht. Jedes Leuchten ein berechneter Wert.", "Keine Abfrage · Neuronen warten auf eine Eingabe."), 9, Theme.Muted, New RectangleF(22, 40, Width - 44, 22), False, StringAlignment.Near)
        If _snapshot Is Nothing OrElse _nodes.Count = 0 Then Return

        Dim centers = LayerCenters()
        Dim names() As String = {"EINGABE", "HIDDEN 1", "HIDDEN 2", "AUSGABE"}
        For layer = 0 To 3
            Dim x = Width * centers(layer)
            ' A layer label turns cyan once the wave has reached that layer.
            Dim labelColor = If(_hasInput AndAlso _progress >= layer, Theme.Cyan, Theme.Muted)
            Theme.DrawText(g, names(layer), 9, labelColor, New RectangleF(x - 65, 77, 130, 20), True, StringAlignment.Center)
            Theme.DrawText(g, _snapshot.Sizes(layer).ToString() & (If(layer = 3, " · Sigmoid", If(layer = 0, " Merkmale", " · Tanh"))), 8, Theme.Muted, New RectangleF(x - 66, 96, 132, 18), False, StringAlignment.Center)
        Next

        ' A pinned neuron overrides the hovered one, so hovering elsewhere does not move the
        ' highlight while something is pinned.
        Dim focus = If(_pinned, _hover)
        ' Connections are painted before neurons so the neurons sit on top of the lines.
        For layer = 0 To _snapshot.Layers.Length - 1
            DrawConnections(g, layer, focus)
        Next
        For Each node In _nodes
            DrawNeuron(g, node, ReferenceEquals(node, focus))
        Next

        Using pen As New Pen(Theme.Line)
            g.DrawLine(pen, 22, Height - 54, Width - 22, Height - 54)
        End Using
        Theme.DrawText(g, "+ positiv", 8, Theme.Cyan, New RectangleF(22, Height - 44, 76, 22), False, StringAlignment.Near)
        Theme.DrawText(g, "− negativ", 8, Theme.Orange, New RectangleF(102, Height - 44, 76, 22), False, StringAlignment.Near)
        Theme.DrawText(g, "Linienstärke = |Gewicht|", 8, Theme.Muted, New RectangleF(188, Height - 44, 155, 22), False, StringAlignment.Near)
        Theme.DrawText(g, If(focus Is Nothing, "Neuron berühren oder anklicken", "Details fixiert · Klick ins Leere löst"), 8, Theme.Muted, New RectangleF(Width - 267, Height - 44, 245, 22), False, StringAlignment.Far)
        ' DrawInspector itself returns unless a neuron is pinned, so hover alone yields only the
        ' tooltip.
        If focus IsNot Nothing Then DrawInspector(g, focus)

        If _timer.Enabled Then
            Dim labels() As String = {"Eingabe → Hidden 1", "Hidden 1 → Hidden 2", "Hidden 2 → Ausgabe"}
            ' Flooring selects the transition in progress, for example 2.4 selects "Hidden 2 →
            ' Ausgabe"; the clamp to 2 covers the final tick at exactly 3.
            Theme.DrawText(g, labels(Math.Min(2, CInt(Math.Floor(_progress)))), 8, Theme.Cyan, New RectangleF(Width - 255, 16, 233, 24), False, StringAlignment.Far)
        Else
            Theme.DrawText(g, _activity & If(_hasInput, " · " & _word, String.Empty), 8, Theme.Cyan, New RectangleF(Width - 255, 16, 233, 24), False, StringAlignment.Far)
        End If
    End Sub

    Private Sub DrawConnections(g As Graphics, layer As Integer, focus As NeuronVisual)
        Dim weights = _snapshot.Layers(layer).Weights
        ' Magnitudes are relative to the largest absolute weight of this layer; the 0.001 floor
        ' avoids dividing by zero for an all-zero matrix.
        Dim maximum = 0.001R
        For Each weight In weights
            maximum = Math.Max(maximum, Math.Abs(weight))
        Next

        Dim hasFocus = focus IsNot Nothing
        ' Dimension 0 indexes the target neuron in layer + 1, dimension 1 the source neuron in
        ' this layer.
        For toNode = 0 To weights.GetLength(0) - 1
            For fromNode = 0 To weights.GetLength(1) - 1
                Dim weight = weights(toNode, fromNode)
                Dim magnitude = Math.Abs(weight) / maximum
                Dim touchesFocus = hasFocus AndAlso ((focus.Layer = layer AndAlso focus.Index = fromNode) OrElse (focus.Layer = layer + 1 AndAlso focus.Index = toNode))
                ' Weights below 10% of the layer maximum are hidden unless they touch the focused
                ' neuron, which keeps dense layers readable.
                If magnitude < 0.1R AndAlso Not touchesFocus Then Continue For

                Dim startPoint = _nodeLayers(layer)(fromNode).Center
                Dim endPoint = _nodeLayers(layer + 1)(toNode).Center
                Dim sourceActivation = If(_progress >= layer, Math.Abs(_snapshot.Activations(layer)(fromNode)), 0.0R)
                ' For example, magnitude 1 with activation 1 gives 7 + 44 + 25 = 76; with a focus
                ' present, only lines touching it stay strong at 195, and all others fade to 7.
                Dim alpha = CInt(7 + magnitude * 44 + magnitude * sourceActivation * 25)
                If hasFocus Then alpha = If(touchesFocus, 195, 7)
                Dim lineColor = If(weight >= 0, Theme.Cyan, Theme.Orange)

                ' Width grows with magnitude, from 0.35 up to 1.65, or up to 2.75 on focused
                ' lines.
                Using pen As New Pen(Color.FromArgb(alpha, lineColor), CSng(0.35 + magnitude * If(touchesFocus, 2.4R, 1.3R)))
                    g.DrawLine(pen, startPoint, endPoint)
                End Using

                ' Pulses appear only on the segment currently being crossed and only where weight
                ' magnitude times source activation exceeds 0.13; the fractional part of _progress
                ' places the pulse between start and end.
                If _timer.Enabled AndAlso _progress >= layer AndAlso _progress < layer + 1 AndAlso magnitude * sourceActivation > 0.13R Then
                    Dim traveller = CSng(_progress - layer)
                    Dim pulse = New PointF(startPoint.X + (endPoint.X - startPoint.X) * traveller, startPoint.Y + (endPoint.Y - startPoint.Y) * traveller)
                    Dim glow = CSng(1.1 + magnitude * sourceActivation * 1.7)
                    Using halo As New SolidBrush(Color.FromArgb(25, lineColor)), core As New SolidBrush(Color.FromArgb(CInt(65 + magnitude * sourceActivation * 170), lineColor))
                        g.FillEllipse(halo, pulse.X - glow * 2, pulse.Y - glow * 2, glow * 4, glow * 4)
                        g.FillEllipse(core, pulse.X - glow, pulse.Y - glow, glow * 2, glow * 2)
                    End Using
                End If
            Next
        Next
    End Sub

    Private Sub DrawNeuron(g As Graphics, node As NeuronVisual, selected As Boolean)
        Dim activation = _snapshot.Activations(node.Layer)(node.Index)
        ' Brightness is the absolute activation clamped to 1, and stays 0 until the wave reaches
        ' this layer.
        Dim level = If(_progress >= node.Layer, Math.Min(1.0R, Math.Abs(activation)), 0.0R)
        Dim fill As Color = If(Not _hasInput, Theme.Muted, If(node.Layer = 3, Theme.OutputColor(node.Index), If(activation < 0, Theme.Orange, Theme.Cyan)))
        Dim x = node.Center.X
        Dim y = node.Center.Y
        Dim radius = node.Radius

        ' A dense output block above 16 neurons gets plain discs; the early return also skips rays
        ' and number labels.
        If node.Layer = 3 AndAlso _snapshot.Sizes(3) > 16 Then
            Using core As New SolidBrush(Color.FromArgb(CInt(70 + level * 170), fill)), pen As New Pen(If(selected, Theme.Ink, fill), If(selected, 2.0F, 0.8F))
                g.FillEllipse(core, x - radius, y - radius, radius * 2, radius * 2)
                g.DrawEllipse(pen, x - radius, y - radius, radius * 2, radius * 2)
            End Using
            Return
        End If

        If level > 0.03R OrElse (selected AndAlso _hasInput) Then
            For glowIndex = 3 To 1 Step -1
                Dim r = radius + glowIndex * 3
                ' The three corona rings fade outward because the alpha is divided by the ring
                ' index: at level 1 they get 18, 9 and 6.
                Using corona As New SolidBrush(Color.FromArgb(CInt((5 + level * 13) / glowIndex), fill))
                    g.FillEllipse(corona, x - r, y - r, r * 2, r * 2)
                End Using
            Next
        End If

        Dim rayAlpha = CInt(45 + level * 175)
        Using ray As New Pen(Color.FromArgb(rayAlpha, fill), 1)
            For spoke = 0 To 4
                ' The five spokes sit 72° apart and are rotated by 17° per index so neighbouring
                ' neurons do not look identical.
                Dim angle = (spoke * 72 + node.Index * 17) * Math.PI / 180.0R
                Dim direction = New PointF(CSng(Math.Cos(angle)), CSng(Math.Sin(angle)))
                Dim rootPoint = New PointF(x + direction.X * radius * 0.7F, y + direction.Y * radius * 0.7F)
                Dim tip = New PointF(x + direction.X * radius * 1.8F, y + direction.Y * radius * 1.8F)
                g.DrawLine(ray, rootPoint, tip)
                ' Adds a short barb at each spoke tip, turned sideways from the spoke direction.
                g.DrawLine(ray, tip, New PointF(tip.X - direction.Y * radius * 0.5F + direction.X * radius * 0.35F, tip.Y + direction.X * radius * 0.5F + direction.Y * radius * 0.35F))
            Next
            g.DrawLine(ray, x + radius, y, x + radius * 2.3F, y)
        End Using

        Using body As New SolidBrush(Color.FromArgb(CInt(70 + level * 170), fill))
            Using outline As New Pen(Color.FromArgb(CInt(100 + level * 155), fill), 1)
                ' The body is a slightly flattened ellipse, 0.85 of the radius high.
                g.FillEllipse(body, x - radius, y - radius * 0.85F, radius * 2, radius * 1.7F)
                g.DrawEllipse(outline, x - radius, y - radius * 0.85F, radius * 2, radius * 1.7F)
            End Using
        End Using
        Using nucleus As New SolidBrush(Color.FromArgb(CInt(60 + level * 195), Theme.Ink))
            g.FillEllipse(nucleus, x - radius * 0.28F, y - radius * 0.3F, radius * 0.55F, radius * 0.55F)
        End Using
        If selected Then
            Using selection As New Pen(Theme.Ink, 1)
                g.DrawEllipse(selection, x - radius - 5, y - radius - 5, (radius + 5) * 2, (radius + 5) * 2)
            End Using
        End If
        If node.Layer = 3 Then Theme.DrawText(g, (node.Index + 1).ToString("00"), 7, Theme.Muted, New RectangleF(x + radius + 10, y - 9, 26, 18), False, StringAlignment.Near)
    End Sub

    ''' <summary>
    ''' The same text feeds both the hover tooltip and the pinned inspector. Biases and weights for
    ''' a neuron in layer L come from Layers(L - 1), because each entry of Layers connects one layer
    ''' to the next; input neurons stop after their feature description.
    ''' </summary>
    Private Function NeuronDetails(node As NeuronVisual) As String
        Dim detail As New StringBuilder()
        detail.AppendLine("NEURON " & NodeName(node.Layer, node.Index))
        detail.AppendLine(If(_hasInput, "Wort: " & _word, "Keine Abfrage"))
        detail.AppendLine("Aktivierung: " & If(_hasInput, _snapshot.Activations(node.Layer)(node.Index).ToString("F4"), "—"))
        If node.Layer = 0 Then
            detail.AppendLine(_encoder.DescribeFeature(node.Index, _word))
            detail.Append("Eingang ohne Bias")
            Return detail.ToString().TrimEnd()
        End If

        detail.AppendLine("Bias: " & _snapshot.Layers(node.Layer - 1).Biases(node.Index).ToString("+0.0000;-0.0000;0.0000"))
        If node.Layer = 3 Then
            detail.AppendLine("Kategorie: " & _names(node.Index))
            ' Unassigned slots win over every other case; otherwise a value appears only for a
            ' known word with input present.
            Dim probability = If(node.Index >= _categoryCount, "— (unbelegt)", If(Not _hasInput, "—", If(_knownWord, _snapshot.Activations(3)(node.Index).ToString("P2"), "— (unbekannt)")))
            detail.AppendLine("Wahrscheinlichkeit: " & probability)
        End If
        detail.AppendLine("Stärkste Eingänge (nach |Gewicht|):")
        Dim weightsToNode = _snapshot.Layers(node.Layer - 1).Weights
        ' Lists the three sources with the largest absolute weight into this neuron; when input is
        ' present, a·w shows each source's contribution to the weighted sum.
        For Each sourceNode In Enumerable.Range(0, weightsToNode.GetLength(1)).OrderByDescending(Function(source) Math.Abs(weightsToNode(node.Index, source))).Take(3)
            detail.AppendLine(NodeName(node.Layer - 1, sourceNode) & ": " & weightsToNode(node.Index, sourceNode).ToString("+0.000;-0.000;0.000") & If(_hasInput, "   a·w=" & (_snapshot.Activations(node.Layer - 1)(sourceNode) * weightsToNode(node.Index, sourceNode)).ToString("+0.000;-0.000;0.000"), String.Empty))
        Next
        Return detail.ToString().TrimEnd()
    End Function

    Private Shared Function NodeName(layer As Integer, index As Integer) As String
        Dim names() As String = {"IN", "H1", "H2", "OUT"}
        ' For example, layer 2, index 4 gives "H2-05".
        Return names(layer) & "-" & (index + 1).ToString("00")
    End Function

    Private Sub DrawInspector(g As Graphics, node As NeuronVisual)
        If _pinned Is Nothing Then Return
        Dim boxWidth = Math.Min(330, Me.Width - 40)
        Dim boxHeight = If(node.Layer = 3, 216, 190)
        ' The box opens on the side opposite the neuron, so a neuron right of centre gets a box at
        ' the left edge.
        Dim x As Single = If(node.Center.X > Me.Width / 2.0R, 24, Me.Width - boxWidth - 24)
        Dim y As Single = Math.Max(119, Me.Height - boxHeight - 66)
        Using fill As New SolidBrush(Color.FromArgb(247, 38, 43, 52)), outline As New Pen(Theme.Cyan)
            g.FillRectangle(fill, x, y, boxWidth, boxHeight)
            g.DrawRectangle(outline, x, y, boxWidth, boxHeight)
        End Using
        Using font = Theme.UiFont(9, False), brush As New SolidBrush(Theme.Ink)
            g.DrawString(NeuronDetails(node), font, brush, New RectangleF(x + 12, y + 10, boxWidth - 24, boxHeight - 18))
        End Using
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' Among all neurons whose hit circle contains the pointer, the one with the nearest centre
        ' wins, which settles overlaps in dense layers.
        Dim closest = _nodes.Where(Function(item) item.HitTest(e.Location)) _
            .OrderBy(Function(item) (item.Center.X - e.X) ^ 2 + (item.Center.Y - e.Y) ^ 2) _
            .FirstOrDefault()
        ' Acting only on a change keeps the tooltip from being re-shown on every pixel of
        ' movement.
        If Not ReferenceEquals(closest, _hover) Then
            _hover = closest
            Cursor = If(closest Is Nothing, Cursors.Default, Cursors.Hand)
            _tooltip.Hide(Me)
            ' The position is clamped to keep the tooltip inside the control: x at most Width -
            ' 250, y between 0 and Height - 180.
            If closest IsNot Nothing Then _tooltip.Show(NeuronDetails(closest), Me, Math.Min(Width - 250, e.X + 18), Math.Max(0, Math.Min(Height - 180, e.Y + 12)), 18000)
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        _hover = Nothing
        _tooltip.Hide(Me)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        Dim closest = _nodes.Where(Function(item) item.HitTest(e.Location)) _
            .OrderBy(Function(item) (item.Center.X - e.X) ^ 2 + (item.Center.Y - e.Y) ^ 2) _
            .FirstOrDefault()
        ' Clicking the pinned neuron again, or clicking empty space, unpins; clicking another
        ' neuron moves the pin there.
        _pinned = If(ReferenceEquals(closest, _pinned), Nothing, closest)
        Invalidate()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _timer.Dispose()
            _tooltip.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class

''' <summary>
''' Screen placement of one neuron, created by LayoutNodes and shared by the layer array and the
''' flat list.
''' </summary>
Friend NotInheritable Class NeuronVisual
    Public Property Layer As Integer
    Public Property Index As Integer
    Public Property Center As PointF
    Public Property Radius As Single

    Public Function HitTest(location As Point) As Boolean
        Dim dx = location.X - Center.X
        Dim dy = location.Y - Center.Y
        ' The pointer target is never smaller than 9 px: radius 3.2 gives 9, and radius 7 gives
        ' 12.
        Dim detectionRadius = Math.Max(9.0F, Radius + 5.0F)
        Return dx * dx + dy * dy <= detectionRadius * detectionRadius
    End Function
End Class
