' A dialog that lists the session's samples, one row per word with its categories joined by
' commas, and tags each row with its TrainingSample. When deletion is allowed, the button or the
' Delete key removes the selected row's word through the session. It then drops the grid row,
' updates the note, records LastDeletedWord and raises SampleDeleted so the owner can react.
' RefreshState recomputes the count heading and the delete button's enabled state after every grid
' selection change and after each deletion.
Imports MiniAILab.Core

''' <summary>
''' Viewer for the saved training pairs that can also remove a complete term.
''' </summary>
Friend NotInheritable Class TrainingDataForm
    Inherits Form

    Private ReadOnly _session As TrainingSession
    ' Deletion is disabled while a training run is active or paused.
    Private ReadOnly _allowDeletion As Boolean
    Private ReadOnly _grid As New DataGridView()
    Private ReadOnly _heading As Label = Theme.MakeLabel(String.Empty, 9, Nothing)
    Private ReadOnly _note As Label = Theme.MakeLabel(String.Empty, 9, Nothing)
    Private ReadOnly _delete As Button = Theme.MakeButton("ZEILE LÖSCHEN", False)
    Private _lastDeletedWord As String
    ' Reports the dialog's edits to the owning form.
    Public Event SampleDeleted As EventHandler

    ''' <summary>
    ''' Holds only the most recent word removed successfully; it stays Nothing if nothing was
    ''' deleted.
    ''' </summary>
    Public Property LastDeletedWord As String
        Get
            Return _lastDeletedWord
        End Get
        Private Set(value As String)
            _lastDeletedWord = value
        End Set
    End Property

    Public Sub New(session As TrainingSession)
        ' The single-argument form allows deletion.
        MyClass.New(session, True)
    End Sub

    Public Sub New(session As TrainingSession, allowDeletion As Boolean)
        _session = session
        _allowDeletion = allowDeletion
        Text = Theme.AppTitle & " · Trainingsdaten"
        BackColor = Theme.Background
        ForeColor = Theme.Ink
        Font = Theme.UiFont(10, False)
        ' Scaling is off, so the pixel sizes set here are used exactly as given.
        AutoScaleMode = AutoScaleMode.None
        Size = New Size(600, 550)
        MinimumSize = New Size(450, 350)
        StartPosition = FormStartPosition.CenterParent
        ShowInTaskbar = False

        _heading.Dock = DockStyle.Top
        _heading.Height = 54

        With _grid
            .Dock = DockStyle.Fill
            .ReadOnly = True
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .AllowUserToResizeRows = False
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            .BackgroundColor = Theme.Surface
            .BorderStyle = BorderStyle.None
            .GridColor = Theme.Line
            .RowHeadersVisible = False
            .EnableHeadersVisualStyles = False
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            .ColumnHeadersHeight = 38
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .MultiSelect = False
            .ColumnHeadersDefaultCellStyle = New DataGridViewCellStyle With {.BackColor = Theme.Field, .ForeColor = Theme.Ink, .Padding = New Padding(8)}
            .DefaultCellStyle = New DataGridViewCellStyle With {.BackColor = Theme.Surface, .ForeColor = Theme.Ink, .SelectionBackColor = Theme.Field, .SelectionForeColor = Theme.Cyan, .Padding = New Padding(8, 4, 8, 4)}
            ' Mono paints cells only with a font of their style's own (Windows takes the form's), and
            ' it leaves a cell's text out with 8 pixels of padding above and below.
            .ColumnHeadersDefaultCellStyle.Font = Font
            .DefaultCellStyle.Font = Font
            ' Rows start 36 pixels high, but AllCells sizing with wrapping lets long category
            ' lists grow taller.
            .RowTemplate.Height = 36
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
            .DefaultCellStyle.WrapMode = DataGridViewTriState.[True]
            .AccessibleName = "Gespeicherte Trainingszuordnungen"
            .Columns.Add("word", "Wort")
            .Columns.Add("category", "Kategorien")
            For Each sample In session.Samples
                ' The sample is kept in Tag so deletion can get its Word without parsing the cell
                ' text.
                Dim index = .Rows.Add(sample.Word, String.Join(", ", sample.Categories))
                .Rows(index).Tag = sample
            Next
        End With

        _delete.ForeColor = Theme.Orange
        _delete.AccessibleName = "Ausgewählten Datensatz löschen"
        AddHandler _delete.Click, AddressOf DeleteSelected
        ' Both events are handled because the current cell and the selection can change
        ' separately, and the button depends on both.
        AddHandler _grid.CurrentCellChanged, Sub() RefreshState()
        AddHandler _grid.SelectionChanged, Sub() RefreshState()
        AddHandler _grid.KeyDown, Sub(sender As Object, e As KeyEventArgs)
                                      If e.KeyCode = Keys.Delete Then
                                          ' Suppressing the key press keeps Delete from being
                                          ' processed further by the grid.
                                          e.SuppressKeyPress = True
                                          DeleteSelected(sender, EventArgs.Empty)
                                      End If
                                  End Sub
        _note.Dock = DockStyle.Bottom
        _note.Height = 64
        _note.Padding = New Padding(8)
        _note.AutoEllipsis = False
        _note.Text = If(allowDeletion,
            "Zeile wählen und löschen (auch mit Entf). Entfernt das Wort mit allen seinen Kategorien.",
            "Während eines laufenden oder pausierten Trainings ist Löschen gesperrt.")

        Dim closeButton = Theme.MakeButton("SCHLIESSEN", False)
        Dim footer = Theme.MakeGrid(New Single() {60, 40}, New Single() {42})
        footer.Dock = DockStyle.Bottom
        footer.Height = 42
        footer.Controls.Add(_delete, 0, 0)
        footer.Controls.Add(closeButton, 1, 0)
        AddHandler closeButton.Click, Sub() Close()

        ' The Fill grid is added first, so it is docked last and takes the space left by the
        ' heading, note and footer. The footer, added last, sits at the very bottom below the
        ' note.
        Controls.Add(_grid)
        Controls.Add(_heading)
        Controls.Add(_note)
        Controls.Add(footer)
        ' Escape closes the dialog through the close button.
        CancelButton = closeButton
        RefreshState()
    End Sub

    Private Sub RefreshState()
        _heading.Text = "  " & _session.Samples.Count.ToString() & " Begriffe · Erneute Eingabe ergänzt eine Kategorie."
        ' A current row alone is not enough; it must also be selected, which matches the guard in
        ' DeleteSelected.
        _delete.Enabled = _allowDeletion AndAlso _grid.CurrentRow IsNot Nothing AndAlso _grid.CurrentRow.Selected
    End Sub

    Private Sub DeleteSelected(sender As Object, e As EventArgs)
        ' The same checks are repeated because the Delete key reaches this method without going
        ' through the button's Enabled state.
        If Not _allowDeletion OrElse _grid.CurrentRow Is Nothing OrElse Not _grid.CurrentRow.Selected Then Return

        Dim row = _grid.CurrentRow
        Dim sample = DirectCast(row.Tag, TrainingSample)
        ' If the session does not remove the word, the grid, the note and LastDeletedWord stay
        ' unchanged and no event is raised.
        If Not _session.RemoveSample(sample.Word) Then Return

        LastDeletedWord = sample.Word
        ' The grid row is removed only after the session has removed the word, so the two stay in
        ' step.
        _grid.Rows.Remove(row)
        _note.Text = "Gelöscht: " & sample.Word & ". Zum Aufbewahren SPEICHERN verwenden. Bisher gelernte Gewichte bleiben erhalten."
        RefreshState()
        RaiseEvent SampleDeleted(Me, EventArgs.Empty)
    End Sub
End Class
