' Shows the results of a batch query in a two-column grid, one row per term in input order,
' listing each known term's matched categories with their probabilities. SetPredictions rebuilds
' all rows and selects the first one. ClearPredictions empties the grid. Both set the shared
' _updating flag, so programmatic cell changes don't fire TermSelected. When the user moves to a
' row, TermSelected is raised, and listeners read SelectedIndex to find the chosen row.
Imports MiniAILab.Core

''' <summary>
''' Kompakter Ergebnis-Block für die Mehrfachabfrage im Detailbereich.
''' </summary>
Friend NotInheritable Class BatchResultsPanel
    Inherits UserControl

    Private ReadOnly _heading As Label = Theme.MakeLabel("MEHRFACHABFRAGE", 9, Theme.Cyan)
    Private ReadOnly _grid As New DataGridView()
    ''' <summary>
    ''' True only while rows are being rebuilt or cleared, so the CurrentCellChanged events those
    ''' changes trigger are ignored.
    ''' </summary>
    Private _updating As Boolean

    Public Event TermSelected As EventHandler

    Public Sub New()
        Me.Dock = DockStyle.Fill
        Me.Margin = New Padding(0, 10, 14, 0)
        Me.BackColor = Theme.Surface
        Me.AutoScaleMode = AutoScaleMode.None
        Me.Padding = New Padding(14, 0, 14, 4)
        Me.DoubleBuffered = True

        _heading.Dock = DockStyle.Top
        _heading.Height = 28

        With _grid
            .AccessibleName = "Ergebnisse der Mehrfachabfrage"
            .Dock = DockStyle.Fill
            .ReadOnly = True
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .AllowUserToResizeRows = False
            .AllowUserToOrderColumns = False
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            .BackgroundColor = Theme.Surface
            .BorderStyle = BorderStyle.None
            .GridColor = Theme.Line
            .RowHeadersVisible = False
            .EnableHeadersVisualStyles = False
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .MultiSelect = False
            .Font = Theme.UiFont(9, False)
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            .ColumnHeadersHeight = 25
            .RowTemplate.Height = 28
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
            .DefaultCellStyle = New DataGridViewCellStyle() With {.BackColor = Theme.Surface, .ForeColor = Theme.Ink, .SelectionBackColor = Theme.Field, .SelectionForeColor = Theme.Cyan, .Padding = New Padding(5, 0, 5, 0)}
            .ColumnHeadersDefaultCellStyle = New DataGridViewCellStyle() With {.BackColor = Theme.Field, .ForeColor = Theme.Muted, .Padding = New Padding(5, 0, 5, 0)}
            ' Mono paints cells only with a font of their style's own; Windows takes the grid's.
            .ColumnHeadersDefaultCellStyle.Font = .Font
            .DefaultCellStyle.Font = .Font
            .DefaultCellStyle.WrapMode = DataGridViewTriState.True
            .DefaultCellStyle.Alignment = DataGridViewContentAlignment.TopLeft
            .Columns.Add("word", "Begriff")
            ' Header text and cell texts must match what SetPredictions writes into column 1.
            .Columns.Add("category", "Ergebnis · unbekannt oder Kategorien ab 50 %")
            .Columns(0).FillWeight = 35
            .Columns(1).FillWeight = 65
            ' Disabling sorting keeps row order equal to the order of the predictions list, so
            ' SelectedIndex can be used directly as an index into that list.
            For Each column As DataGridViewColumn In .Columns
                column.SortMode = DataGridViewColumnSortMode.NotSortable
            Next
        End With

        ' The Fill grid is added before the Top heading, so docking gives the heading its top
        ' strip first and the grid fills the rest.
        Me.Controls.Add(_grid)
        Me.Controls.Add(_heading)

        AddHandler _grid.CurrentCellChanged, Sub(sender As Object, e As EventArgs)
                                                 If _updating OrElse SelectedIndex < 0 Then Return
                                                 RaiseEvent TermSelected(Me, EventArgs.Empty)
                                             End Sub
    End Sub

    Public ReadOnly Property SelectedIndex As Integer
        Get
            ' Returns -1 when there is no current row, for example after ClearPredictions or an
            ' empty batch.
            Return If(_grid.CurrentRow Is Nothing, -1, _grid.CurrentRow.Index)
        End Get
    End Property

    Public Sub SetPredictions(predictions As IList(Of QueryPrediction), names As String(), categoryCount As Integer)
        _updating = True
        Try
            _grid.Rows.Clear()
            For Each prediction As QueryPrediction In predictions
                Dim matches As Integer() = prediction.MatchedIndices(categoryCount)
                ' Unknown words get a fixed note. Known words without matches get "no category"
                ' text. Otherwise each match shows as name plus a one-decimal percentage, e.g.
                ' 0.875 becomes "87.5 %" (separator depends on culture), joined by spaced dots.
                Dim result As String = If(Not prediction.IsKnownWord, "Unbekannt · nicht im Datensatz", If(matches.Length = 0, "Keine Kategorie ab 50 %", String.Join("   ·   ", matches.Select(Function(index) names(index) & ": " & prediction.Probabilities(index).ToString("P1")))))
                ' Above eight matches, only the count is shown, e.g. 9 matches gives "9 Kategorien
                ' ab 50 % …", keeping the cell short.
                If prediction.IsKnownWord AndAlso matches.Length > 8 Then result = matches.Length.ToString() & " Kategorien ab 50 % · alle Werte rechts (scrollen)"
                Dim row As Integer = _grid.Rows.Add(prediction.Word, result)
                _grid.Rows(row).MinimumHeight = 28
                ' Orange marks unknown words, cyan marks rows with matches, and muted marks known
                ' words without any match.
                _grid.Rows(row).Cells(1).Style.ForeColor = If(Not prediction.IsKnownWord, Theme.Orange, If(matches.Length > 0, Theme.Cyan, Theme.Muted))
            Next
            ' Selecting the first row while _updating is still true raises no TermSelected. An
            ' empty list leaves no current row.
            If _grid.Rows.Count > 0 Then _grid.CurrentCell = _grid.Rows(0).Cells(0)
            _heading.Text = "MEHRFACHABFRAGE · " & predictions.Count.ToString() & " BEGRIFFE     Zeile wählen: Netz und Ergebnis anzeigen"
        Finally
            _updating = False
        End Try
    End Sub

    Public Sub ClearPredictions()
        _updating = True
        _grid.Rows.Clear()
        _updating = False
    End Sub
End Class
