' Hosts the main window of a small neural-network lab. It collects word-to-category samples into a
' TrainingSession, runs gradient-descent training in small slices from a timer, and renders
' forward-pass snapshots and predictions in the visualizer and results panels. Most handlers
' change _session and then call DatasetChanged to rebuild derived UI state, RefreshControls to
' match enabled inputs to the running/paused state, and RefreshMetrics to push loss and epoch
' figures. A training run is a fixed sequence: StartTraining copies a baseline network and a
' shuffled order, TrainingTick consumes samples within a time budget and rolls over epochs, and
' FinishTraining stops the timer and re-runs the current query. Saving and loading go through
' SessionStorage with a file the user picks, and _dirty tracks whether unsaved edits exist.
Imports MiniAILab.Core

''' <summary>
''' Training steps run inside the timer's Tick handler rather than on a separate worker, so each
''' tick must do bounded work and return quickly.
''' </summary>
Public NotInheritable Class MainForm

    ''' <summary>
    ''' Replaced wholesale by ApplyLoadedBrain on load, so no handler may keep its own reference to
    ''' the session across a load.
    ''' </summary>
    Private _session As New TrainingSession(Nothing, TrainingSession.DefaultCategoryCapacity)
    ''' <summary>
    ''' Turns a word into the input vector for both the live network and the baseline in ShowWord.
    ''' </summary>
    ReadOnly _encoder As New WordEncoder()
    ''' <summary>
    ''' Per-term results of the last multi-term query; a non-zero Count is what ClearBatchResults
    ''' uses to decide whether the batch panel needs hiding.
    ''' </summary>
    Private _batchPredictions As New List(Of QueryPrediction)()
    ''' <summary>
    ''' Activity prefix kept so DisplayBatchTerm can label later clicks in the batch list the same
    ''' way, e.g. "ABFRAGE 2/5".
    ''' </summary>
    Private _queryActivity As String = "ABFRAGE"

    Private _helpWindow As HelpForm
    ''' <summary>
    ''' Becomes True on the first unsaved change; MarkDirty updates the storage label only on the
    ''' False-to-True transition.
    ''' </summary>
    Private _dirty As Boolean
    ''' <summary>
    ''' False until the first Shown event and during ApplyLoadedBrain, so programmatic text and
    ''' value changes do not mark the session dirty.
    ''' </summary>
    Private _ready As Boolean
    ''' <summary>
    ''' Appended to the storage-status tooltip whenever that status is shown as an error.
    ''' </summary>
    Private _lastStorageError As String
    ''' <summary>
    ''' Path of the last manual save or load, offered as the default file name and shown in the
    ''' tooltip; ResetBrain clears it.
    ''' </summary>
    Private _manualPath As String

    ''' <summary>
    ''' Monotonic clock used only to throttle live redraws during training to about one every 110
    ''' ms.
    ''' </summary>
    ReadOnly _uiClock As Stopwatch = Stopwatch.StartNew()
    Private _lastRefresh As Long
    ''' <summary>
    ''' Paused is only meaningful while running; every stop path resets both flags together.
    ''' </summary>
    Private _running As Boolean
    Private _paused As Boolean
    ''' <summary>
    ''' Shuffled samples for the current epoch, consumed from _sampleIndex; reaching the array
    ''' length completes one epoch.
    ''' </summary>
    Private _order() As TrainingSample
    Private _sampleIndex As Integer
    ''' <summary>
    ''' Absolute target for CompletedEpochs, not a count per run: with 40 epochs done and 1000
    ''' requested it is 1040.
    ''' </summary>
    Private _epochGoal As Integer
    ''' <summary>
    ''' Parameter copy taken at the start of a run, whose outputs are drawn next to the live ones;
    ''' any dataset change discards it.
    ''' </summary>
    Private _baseline As NeuralNetwork
    ''' <summary>
    ''' Word rendered during live training and the fallback shown after training when the query
    ''' cannot be displayed.
    ''' </summary>
    Private _lastTrainingWord As String = String.Empty
    ''' <summary>
    ''' Starts True to match the borderless maximized window set in the constructor.
    ''' </summary>
    Private _fullScreen As Boolean = True
    ''' <summary>
    ''' Windowed bounds remembered when entering full screen; empty until the window has been in
    ''' windowed mode once.
    ''' </summary>
    Private _windowBounds As Rectangle

    ''' <summary>
    ''' Applies theme colors and the borderless maximized window, lays out the controls, wires all
    ''' events, and sets the initial enabled states before the window first appears.
    ''' </summary>
    Public Sub New()
        Text = Theme.AppTitle
        BackColor = Theme.Background
        ForeColor = Theme.Ink
        Font = Theme.UiFont(9.0F, False)
        AutoScaleMode = AutoScaleMode.None
        MinimumSize = New Size(1120, 800)
        Size = New Size(1440, 940)
        StartPosition = FormStartPosition.CenterScreen
        ' Lets FormKeyDown see F1, F11, Esc, Ctrl+S and Ctrl+O even while a child control has
        ' focus.
        KeyPreview = True
        DoubleBuffered = True
        FormBorderStyle = FormBorderStyle.None
        WindowState = FormWindowState.Maximized

        ' The handlers are attached only after layout, so property changes made during layout
        ' (such as the default speed) fire no handler.
        BuildLayout()

        AddHandler _batchResults.TermSelected, AddressOf BatchTermSelected
        AddHandler _trainingTimer.Tick, AddressOf TrainingTick
        ' The prediction is revealed only after the signal animation ends; SpeedChanged reveals it
        ' directly when switching to Echtzeit.
        AddHandler _visualizer.AnimationCompleted, Sub(sender, e) _results.RevealPrediction()
        AddHandler Shown, AddressOf FirstShown
        AddHandler KeyDown, AddressOf FormKeyDown
        AddHandler _add.Click, AddressOf AddSample
        AddHandler _demo.Click, AddressOf LoadDemo
        AddHandler _train.Click, AddressOf StartTraining
        AddHandler _ask.Click, AddressOf QueryClicked
        AddHandler _pause.Click, AddressOf PauseTraining
        AddHandler _reset.Click, AddressOf ResetBrain
        AddHandler _save.Click, AddressOf SaveClicked
        AddHandler _load.Click, AddressOf LoadClicked
        AddHandler _help.Click, AddressOf ShowHelp
        AddHandler _expandCategories.Click, AddressOf ExpandCategories
        ' These values are persisted by CurrentSettings, so editing them counts as an unsaved
        ' change once _ready is set.
        AddHandler _query.TextChanged, AddressOf SettingsChanged
        AddHandler _word.TextChanged, AddressOf SettingsChanged
        AddHandler _category.TextChanged, AddressOf SettingsChanged
        AddHandler _epochs.ValueChanged, AddressOf SettingsChanged
        AddHandler _rate.ValueChanged, AddressOf SettingsChanged
        AddHandler _speed.SelectedIndexChanged, AddressOf SpeedChanged
        AddHandler _query.KeyDown, AddressOf QueryKeyDown
        AddHandler _word.KeyDown, AddressOf TrainingWordKeyDown

        _tooltip.SetToolTip(_add, "Ergänzt die Kategorie für dieses Wort. Vorhandene Kategorien bleiben erhalten. NETZ TRAINIEREN lernt anschließend alle Zuordnungen.")
        _tooltip.SetToolTip(_epochs, "Zusätzliche vollständige Durchläufe über alle Trainingsbeispiele.")
        _tooltip.SetToolTip(_speed, "Langsam / Normal / Schnell: Lerntempo. Echtzeit: Abfrage sofort ohne Signalanimation, Training wie Schnell. Ändert nicht die Lernrate.")
        _tooltip.SetToolTip(_rate, "Schrittweite des stochastischen Gradientenabstiegs (SGD).")
        _tooltip.SetToolTip(_save, "Komplettes Gehirn als JSON-Datei sichern: Wörter, Kategorien, Gewichte, Biases und Einstellungen. Strg+S.")
        _tooltip.SetToolTip(_load, "Ein gespeichertes Gehirn laden. Strg+O.")
        _tooltip.SetToolTip(_help, "Hilfe für Einsteiger: Bedienung, Neuronen und Lernen. F1.")
        _tooltip.SetToolTip(_expandCategories, "Das aktuelle Gehirn auf bis zu 99 Kategorieplätze erweitern. Vorhandene Daten und gelernte Gewichte bleiben erhalten. Nach Ende des Trainings verfügbar.")
        _tooltip.SetToolTip(_storageStatus, "Jeder Start beginnt mit einem leeren Gehirn. Lernstände ausschließlich mit SPEICHERN und LADEN aufbewahren.")
        _tooltip.SetToolTip(_query, "Bis zu 50 Begriffe mit Leerzeichen, Komma, Semikolon oder Zeilenumbruch trennen. Jeder Begriff wird einzeln berechnet; maximal 64 Zeichen pro Begriff.")
        _tooltip.SetToolTip(_datasetLabel, "Bis zu 10.000 Trainingsbegriffe. NEUES GEHIRN: 1–99 Kategorieplätze wählen (Vorgabe 16). Die Lernqualität hängt von den Beispielen und dem kleinen Netz ab.")
        RefreshControls()
    End Sub

    ''' <summary>
    ''' Builds a four-row root grid: a 96 px header, the stretching network/results area, 180 px of
    ''' control cards and a 28 px status line.
    ''' </summary>
    Private Sub BuildLayout()
        Dim root As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4,
                                               .BackColor = Theme.Background, .Padding = New Padding(24, 0, 24, 12)}
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 96.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 180.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
        Controls.Add(root)

        Dim header As New Panel With {.Dock = DockStyle.Fill, .Margin = New Padding(0)}
        AddHandler header.Paint, AddressOf PaintHeader

        Dim closeButton As Button = Theme.MakeButton("✕", False)
        closeButton.Dock = DockStyle.None
        closeButton.Size = New Size(38, 30)
        closeButton.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        closeButton.AccessibleName = "Anwendung schließen"
        AddHandler closeButton.Click, Sub() Close()

        Dim fullScreen As Button = Theme.MakeButton("F11  VOLLBILD", False)
        fullScreen.Dock = DockStyle.None
        fullScreen.Size = New Size(126, 30)
        fullScreen.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler fullScreen.Click, Sub() ToggleFullScreen()
        header.Controls.Add(closeButton)
        header.Controls.Add(fullScreen)

        ' Save, load and storage status sit at fixed left offsets on the second header line (y =
        ' 51); only the right-hand controls move on resize.
        _save.Dock = DockStyle.None
        _save.SetBounds(400, 51, 98, 28)
        _load.Dock = DockStyle.None
        _load.SetBounds(506, 51, 98, 28)
        _storageStatus.Dock = DockStyle.None
        _storageStatus.SetBounds(616, 51, 260, 28)
        header.Controls.Add(_save)
        header.Controls.Add(_load)
        header.Controls.Add(_storageStatus)
        _help.Dock = DockStyle.None
        _help.Size = New Size(38, 28)
        _help.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        _help.AccessibleName = "Hilfe für Einsteiger (F1)"
        header.Controls.Add(_help)
        _expandCategories.Dock = DockStyle.None
        _expandCategories.Size = New Size(126, 28)
        _expandCategories.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        _expandCategories.AccessibleName = "Kategorieplätze erweitern"
        header.Controls.Add(_expandCategories)
        ' Right-anchored header controls are placed by hand on each resize. The status label fills
        ' the gap up to the expand button, leaving 12 px after its own left edge of 616 (hence
        ' 628), but never drops below 150 px. Example: header width 1392 puts help at 1354, the
        ' expand button at 1354 − 126 − 10 = 1218, and the status width at 1218 − 628 = 590.
        AddHandler header.Resize, Sub()
                                      closeButton.Location = New Point(header.Width - closeButton.Width, 16)
                                      fullScreen.Location = New Point(header.Width - closeButton.Width - fullScreen.Width - 10, 16)
                                      _help.Location = New Point(header.Width - _help.Width, 51)
                                      _expandCategories.Location = New Point(_help.Left - _expandCategories.Width - 10, 51)
                                      _storageStatus.Width = Math.Max(150, _expandCategories.Left - 628)
                                      ' Repaint is needed because the network statistics painted
                                      ' by PaintHeader are sized from the header width.
                                      header.Invalidate()
                                  End Sub
        root.Controls.Add(header, 0, 0)

        ' Splits the middle row 73/27 between the network area and the results panel.
        Dim main As TableLayoutPanel = Theme.MakeGrid({73.0F, 27.0F}, New Single() {})
        main.RowCount = 1
        main.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        _networkArea.Dock = DockStyle.Fill
        _networkArea.Margin = New Padding(0)
        _networkArea.ColumnCount = 1
        _networkArea.RowCount = 2
        _networkArea.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        _networkArea.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        ' A zero-height second row hides the batch list; ShowQuery grows it and ClearBatchResults
        ' sets it back to 0.
        _networkArea.RowStyles.Add(New RowStyle(SizeType.Absolute, 0.0F))
        _networkArea.Controls.Add(_visualizer, 0, 0)
        _networkArea.Controls.Add(_batchResults, 0, 1)
        _batchResults.Visible = False

        main.Controls.Add(_networkArea, 0, 0)
        main.Controls.Add(_results, 1, 0)
        root.Controls.Add(main, 0, 1)
        Dim controlRow As TableLayoutPanel = Theme.MakeGrid({44.0F, 28.0F, 28.0F}, New Single() {})
        controlRow.RowCount = 1
        controlRow.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        controlRow.Padding = New Padding(0, 15, 0, 0)
        controlRow.Controls.Add(BuildTrainingCard(), 0, 0)
        controlRow.Controls.Add(BuildQueryCard(), 1, 0)
        controlRow.Controls.Add(BuildSettingsCard(), 2, 0)
        root.Controls.Add(controlRow, 0, 2)

        root.Controls.Add(_status, 0, 3)
    End Sub

    ''' <summary>
    ''' Draws the title, subtitle and network size counters. The counts are read from
    ''' _session.Network on every paint, which is why DatasetChanged invalidates the header after a
    ''' reset, load or expansion.
    ''' </summary>
    Private Sub PaintHeader(sender As Object, e As PaintEventArgs)
        Dim header As Panel = CType(sender, Panel)
        Theme.DrawText(e.Graphics, Theme.AppTitle, 25.0F, Theme.Ink, New RectangleF(0, 11, 360, 40), True, StringAlignment.Near)
        Theme.DrawText(e.Graphics, "Ein echtes neuronales Netz beim Lernen beobachten", 10.0F, Theme.Muted, New RectangleF(1, 52, 470, 25), False, StringAlignment.Near)
        ' The counter text is right-aligned in a box starting at x = 470, at least 200 px wide: a
        ' 1392 px header gives 742, so the box spans 470 to 1196.
        Dim statsWidth As Integer = Math.Max(200, header.Width - 650)
        Theme.DrawText(e.Graphics,
                       _session.Network.NeuronCount.ToString() & " NEURONEN     " &
                       _session.Network.WeightCount.ToString("N0") & " GEWICHTE     " &
                       _session.Network.BiasCount.ToString() & " BIASES",
                       10.0F, Theme.Cyan, New RectangleF(470, 15, statsWidth - 16, 28), True, StringAlignment.Far)
    End Sub

    ''' <summary>
    ''' Six-row card: heading, column labels, entry row, 12 px spacer, buttons and hint text,
    ''' matching the row heights of the other two cards.
    ''' </summary>
    Private Function BuildTrainingCard() As Control
        Dim panel As TableLayoutPanel = Theme.MakeGrid({100.0F}, {25.0F, 20.0F, 35.0F, 12.0F, 34.0F, 23.0F})
        panel.Margin = New Padding(0, 0, 20, 0)
        panel.Controls.Add(_datasetLabel, 0, 0)

        Dim headings As TableLayoutPanel = Theme.MakeGrid({34.0F, 35.0F, 31.0F}, {20.0F})
        headings.Controls.Add(Theme.MakeLabel("WORT", 8.0F, Nothing), 0, 0)
        headings.Controls.Add(Theme.MakeLabel("KATEGORIE", 8.0F, Nothing), 1, 0)
        panel.Controls.Add(headings, 0, 1)

        Dim entry As TableLayoutPanel = Theme.MakeGrid({34.0F, 35.0F, 31.0F}, {35.0F})
        StyleCombo(_category)
        _category.Text = String.Empty
        ' Category names typed here are capped at 24 characters before they reach the session.
        _category.MaxLength = 24
        _category.AccessibleName = "Kategorie"
        entry.Controls.Add(_word, 0, 0)
        entry.Controls.Add(_category, 1, 0)
        entry.Controls.Add(_add, 2, 0)
        panel.Controls.Add(entry, 0, 2)

        Dim buttons As TableLayoutPanel = Theme.MakeGrid({34.0F, 43.0F, 23.0F}, {34.0F})
        Dim manageData As Button = Theme.MakeButton("DATEN …", False)
        ' The data dialog gets the live session and a flag that is False while training runs; each
        ' deletion it reports is handled by TrainingSampleDeleted.
        AddHandler manageData.Click, Sub()
                                         Using manager As New TrainingDataForm(_session, Not _running)
                                             AddHandler manager.SampleDeleted, AddressOf TrainingSampleDeleted
                                             manager.ShowDialog(Me)
                                         End Using
                                     End Sub
        buttons.Controls.Add(_demo, 0, 0)
        buttons.Controls.Add(_train, 1, 0)
        buttons.Controls.Add(manageData, 2, 0)
        panel.Controls.Add(buttons, 0, 4)
        panel.Controls.Add(Theme.MakeLabel("Gleiches Wort erneut: Kategorie ergänzen. Danach Netz trainieren.", 8.0F, Nothing), 0, 5)
        Return panel
    End Function

    Private Function BuildQueryCard() As Control
        Dim panel As TableLayoutPanel = Theme.MakeGrid({100.0F}, {25.0F, 20.0F, 35.0F, 12.0F, 34.0F, 23.0F})
        panel.Margin = New Padding(0, 0, 20, 0)
        panel.Controls.Add(Theme.MakeLabel("03 / ABFRAGE", 9.0F, Theme.Ink), 0, 0)
        panel.Controls.Add(Theme.MakeLabel("BEGRIFFE · MIT LEERZEICHEN, KOMMA ODER ;", 8.0F, Nothing), 0, 1)

        Dim entry As TableLayoutPanel = Theme.MakeGrid({58.0F, 42.0F}, {35.0F})
        ' The length limit comes from QueryEngine, so the text box cannot accept more than the
        ' engine is set up to take.
        _query.MaxLength = QueryEngine.MaximumQueryLength
        ' Multiline without AcceptsReturn lets pasted line breaks act as term separators, while
        ' Enter is routed to QueryKeyDown.
        _query.Multiline = True
        _query.AcceptsReturn = False
        _query.WordWrap = False
        entry.Controls.Add(_query, 0, 0)
        entry.Controls.Add(_ask, 1, 0)
        panel.Controls.Add(entry, 0, 2)
        Dim disclaimer As Label = Theme.MakeLabel("Das Netz lernt Schreibmuster. Ähnlichkeit garantiert keine richtige Bedeutung.", 9.0F, Nothing)
        disclaimer.AutoEllipsis = False
        panel.Controls.Add(disclaimer, 0, 4)
        panel.Controls.Add(Theme.MakeLabel("F11: Vollbild umschalten · Esc: Fenstermodus", 8.0F, Nothing), 0, 5)
        Return panel
    End Function

    Private Function BuildSettingsCard() As Control
        Dim panel As TableLayoutPanel = Theme.MakeGrid({100.0F}, {25.0F, 20.0F, 35.0F, 12.0F, 34.0F, 23.0F})
        panel.Controls.Add(Theme.MakeLabel("04 / LERNEN STEUERN", 9.0F, Theme.Ink), 0, 0)
        Dim headings As TableLayoutPanel = Theme.MakeGrid({32.0F, 29.0F, 39.0F}, {20.0F})
        headings.Controls.Add(Theme.MakeLabel("EPOCHEN +", 8.0F, Nothing), 0, 0)
        headings.Controls.Add(Theme.MakeLabel("LERNRATE η", 8.0F, Nothing), 1, 0)
        headings.Controls.Add(Theme.MakeLabel("TEMPO", 8.0F, Nothing), 2, 0)
        panel.Controls.Add(headings, 0, 1)
        Dim values As TableLayoutPanel = Theme.MakeGrid({32.0F, 29.0F, 39.0F}, {35.0F})
        ' Epochs per run: 1 to 100,000, default 1000, step 100, whole numbers only.
        StyleNumber(_epochs, 1D, 100000D, 1000D, 0, 100D)
        _epochs.AccessibleName = "Anzahl zusätzlicher Epochen"
        ' Learning rate: 0.001 to 1, default 0.03, three decimals, step 0.005.
        StyleNumber(_rate, 0.001D, 1D, 0.03D, 3, 0.005D)
        _rate.AccessibleName = "Lernrate"
        StyleCombo(_speed)
        _speed.DropDownStyle = ComboBoxStyle.DropDownList
        ' The item order is significant: TrainingTick indexes its per-tick sample table by this
        ' index, and ShowWord and SpeedChanged compare it with LabSettings.RealtimeSpeed.
        _speed.Items.AddRange(New Object() {"Langsam", "Normal", "Schnell", "Echtzeit"})
        ' Normal is the default; no handler is attached yet, so this does not mark the session
        ' dirty.
        _speed.SelectedIndex = 1
        _speed.AccessibleName = "Trainingsgeschwindigkeit"
        values.Controls.Add(_epochs, 0, 0)
        values.Controls.Add(_rate, 1, 0)
        values.Controls.Add(_speed, 2, 0)
        panel.Controls.Add(values, 0, 2)
        Dim actions As TableLayoutPanel = Theme.MakeGrid({38.0F, 62.0F}, {34.0F})
        actions.Controls.Add(_pause, 0, 0)
        actions.Controls.Add(_reset, 1, 0)
        panel.Controls.Add(actions, 0, 4)
        panel.Controls.Add(Theme.MakeLabel("Tanh → Tanh → Sigmoid · Gradient Descent", 8.0F, Nothing), 0, 5)
        Return panel
    End Function

    Private Shared Sub StyleCombo(combo As ComboBox)
        combo.Dock = DockStyle.Fill
        combo.Margin = New Padding(0, 3, 8, 0)
        combo.BackColor = Theme.Field
        combo.ForeColor = Theme.Ink
        combo.FlatStyle = FlatStyle.Flat
        combo.Font = Theme.UiFont(10.0F, False)
    End Sub

    Private Shared Sub StyleNumber(control As NumericUpDown, minimum As Decimal, maximum As Decimal, value As Decimal, places As Integer, increment As Decimal)
        control.Minimum = minimum
        control.Maximum = maximum
        control.DecimalPlaces = places
        ' Value is assigned after Minimum, Maximum and DecimalPlaces, because NumericUpDown
        ' rejects a value outside its current range.
        control.Value = value
        control.Increment = increment
        control.Dock = DockStyle.Fill
        control.BackColor = Theme.Field
        control.ForeColor = Theme.Ink
        control.BorderStyle = BorderStyle.FixedSingle
        control.Font = Theme.UiFont(10.0F, False)
        control.Margin = New Padding(0, 3, 8, 0)
    End Sub

    ''' <summary>
    ''' Runs on the first show: fills labels from the empty session and draws the empty network.
    ''' _ready is set last so this setup never counts as an unsaved change.
    ''' </summary>
    Private Sub FirstShown(sender As Object, e As EventArgs)
        DatasetChanged()
        ShowEmptyView("LEERES GEHIRN")
        SetStatus("Leeres Gehirn · Eigene Wörter hinzufügen, Beispieldaten verwenden oder einen Stand mit LADEN öffnen.")
        _ready = True
    End Sub

    Private Sub AddSample(sender As Object, e As EventArgs)
        Try
            ' The result is True for a new word and False when a category was added to a word
            ' already in the dataset; validation failures arrive as the two caught exception
            ' types.
            Dim created As Boolean = _session.AddSample(_word.Text, _category.Text)
            MarkDirty()
            DatasetChanged()
            ' Looks up the stored sample by normalized comparison so the match holds however the
            ' session stored the word, then reports its full category list.
            Dim sample As TrainingSample = _session.Samples.First(Function(item) WordEncoder.Normalize(item.Word) = WordEncoder.Normalize(_word.Text))
            SetStatus((If(created, "Hinzugefügt: ", "Zuordnungen: ")) & sample.Word & " → " & String.Join(", ", sample.Categories) & ". Jetzt NETZ TRAINIEREN starten.")
            ' Shows the word's current prediction without animation; the network has not learned
            ' the new pair yet.
            ShowWord(_word.Text, False, "BEISPIEL HINZUGEFÜGT")
        Catch ex As ArgumentException
            SetStatus(ex.Message, True)
        Catch ex As InvalidOperationException
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Appends the session's demo samples and resets derived UI through DatasetChanged; rejections
    ''' are reported in the status line.
    ''' </summary>
    Private Sub LoadDemo(sender As Object, e As EventArgs)
        Try
            _session.AddDemoData()
            MarkDirty()
            DatasetChanged()
            SetStatus("16 Beispielwörter geladen. NETZ TRAINIEREN lernt jetzt diese Zuordnungen.")
            ShowSavedQuery(False, "BEISPIELDATEN GELADEN")
        Catch ex As ArgumentException
            SetStatus(ex.Message, True)
        Catch ex As InvalidOperationException
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds everything derived from the dataset. It drops batch results and the baseline, whose
    ''' comparison no longer matches the data. It also clears the loss history, refills the category
    ''' suggestions and updates the counter label and header. Finally it sets _epochGoal to the
    ''' completed epochs so no run appears pending.
    ''' </summary>
    Private Sub DatasetChanged()
        ClearBatchResults()
        _baseline = Nothing
        _results.ClearHistory()
        _category.Items.Clear()
        For Each value As String In _session.Categories
            _category.Items.Add(value)
        Next
        _datasetLabel.Text = "02 / TRAINING    " & _session.Samples.Count.ToString("N0") & "/" & TrainingSession.MaximumSamples.ToString("N0") &
                             " WÖRTER · " & _session.Categories.Count.ToString() & "/" & _session.CategoryCapacity.ToString() & " KATEGORIEN"
        ' The help button's parent is the header panel, so this repaints the neuron, weight and
        ' bias counts.
        _help.Parent.Invalidate()
        _epochGoal = _session.CompletedEpochs
        RefreshControls()
        RefreshMetrics(False)
    End Sub

    ''' <summary>
    ''' The sender is the data dialog, whose LastDeletedWord names the removed entry.
    ''' _lastTrainingWord is cleared because it may refer to the deleted word.
    ''' </summary>
    Private Sub TrainingSampleDeleted(sender As Object, e As EventArgs)
        MarkDirty()
        DatasetChanged()
        _lastTrainingWord = String.Empty
        ShowSavedQuery(False, "DATEN GEÄNDERT")
        SetStatus("Datensatz gelöscht: " & CType(sender, TrainingDataForm).LastDeletedWord & ". Die Änderung bei Bedarf mit SPEICHERN sichern.")
    End Sub

    ''' <summary>
    ''' One display name per output slot up to the category capacity, including slots with no
    ''' category yet; callers pass Categories.Count alongside it.
    ''' </summary>
    Private Function Names() As String()
        Return Enumerable.Range(0, _session.CategoryCapacity).Select(Function(i) _session.OutputName(i)).ToArray()
    End Function

    ''' <summary>
    ''' Encodes the word and runs it through the live network and, when it exists, the baseline. It
    ''' then pushes the snapshot and both outputs to the visualizer and results panel. keepBatch
    ''' preserves the batch list while one of its terms is shown.
    ''' </summary>
    Private Sub ShowWord(word As String, animate As Boolean, activity As String, Optional keepBatch As Boolean = False)
        ' Echtzeit never animates, regardless of what the caller asked for.
        animate = animate AndAlso _speed.SelectedIndex <> LabSettings.RealtimeSpeed
        Dim input() As Double = _encoder.Encode(word)
        Dim output() As Double = _session.Network.Forward(input)
        Dim baseline() As Double = If(_baseline Is Nothing, Nothing, _baseline.Forward(input))
        If Not keepBatch Then ClearBatchResults()
        ' GetSnapshot is taken after Forward, so the drawn activations belong to this word.
        _visualizer.ShowSnapshot(_session.Network.GetSnapshot(), Names(), _session.Categories.Count, word.Trim(), animate, activity, _session.ContainsWord(word))
        _results.SetPrediction(word.Trim(), Names(), _session.Categories.Count, output, baseline, animate, _session.ContainsWord(word))
    End Sub

    ''' <summary>
    ''' Clears stored activations before taking the snapshot, so the network is drawn with no signal
    ''' and the results show no prediction.
    ''' </summary>
    Private Sub ShowEmptyView(activity As String)
        ClearBatchResults()
        _session.Network.ClearActivations()
        _visualizer.ShowSnapshot(_session.Network.GetSnapshot(), Names(), _session.Categories.Count, String.Empty, False, activity, False)
        _results.ClearPrediction(Names(), _session.Categories.Count)
    End Sub

    Private Sub QueryClicked(sender As Object, e As EventArgs)
        Try
            ShowQuery(_query.Text, True, "ABFRAGE")
            ' A multi-term query reports the term count; a single term is checked against the
            ' dataset as typed, trimmed, to warn that unknown words still produce activations.
            If _batchPredictions.Count > 1 Then
                SetStatus(_batchPredictions.Count.ToString() & " Begriffe einzeln berechnet. Nicht im Datensatz enthaltene Begriffe sind als unbekannt markiert.")
            ElseIf Not _session.ContainsWord(_query.Text) Then
                SetStatus("Unbekannt: »" & _query.Text.Trim() & "« ist nicht im Datensatz. Das Netz berechnet trotzdem Aktivierungen; sie belegen keine richtige Zuordnung.")
            Else
                SetStatus("Abfrage »" & _query.Text.Trim() & "« berechnet. Der Signalfluss zeigt die tatsächlichen Aktivierungen.")
            End If
        Catch ex As ArgumentException
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Evaluates every term in the query. A single result goes straight to ShowWord, which also
    ''' hides any earlier batch list. Otherwise the list is stored, shown and its first term
    ''' rendered.
    ''' </summary>
    Private Sub ShowQuery(query As String, animate As Boolean, activity As String)
        Dim predictions As List(Of QueryPrediction) = QueryEngine.Evaluate(query, _session)
        If predictions.Count = 1 Then
            ShowWord(predictions(0).Word, animate, activity, False)
            Return
        End If
        _queryActivity = activity
        _batchPredictions = predictions
        _batchResults.SetPredictions(predictions, Names(), _session.Categories.Count)
        ' The batch row shows at most four lines plus 67 px of chrome: 3 terms give 3 × 28 + 67 =
        ' 151 px, and 10 terms are capped at 179 px.
        _networkArea.RowStyles(1).Height = CSng(Math.Min(predictions.Count, 4) * 28 + 67)
        _batchResults.Visible = True
        DisplayBatchTerm(0, animate)
    End Sub

    Private Sub DisplayBatchTerm(index As Integer, animate As Boolean)
        ' The range check ignores a selection index of −1 and any index left over from an earlier
        ' list.
        If index >= 0 AndAlso index < _batchPredictions.Count Then
            ShowWord(_batchPredictions(index).Word, animate,
                     _queryActivity & " " & (index + 1).ToString() & "/" & _batchPredictions.Count.ToString(), True)
        End If
    End Sub

    Private Sub BatchTermSelected(sender As Object, e As EventArgs)
        DisplayBatchTerm(_batchResults.SelectedIndex, True)
    End Sub

    Private Sub ClearBatchResults()
        ' The early return makes this cheap to call from every path that changes what is shown.
        If _batchPredictions.Count = 0 Then Return
        _batchPredictions.Clear()
        _batchResults.ClearPredictions()
        _batchResults.Visible = False
        _networkArea.RowStyles(1).Height = 0.0F
    End Sub

    Private Sub StartTraining(sender As Object, e As EventArgs)
        ' Training needs at least one sample and never starts a second run on top of a running
        ' one.
        If _session.Samples.Count = 0 OrElse _running Then Return
        ClearBatchResults()
        _visualizer.StopAnimation()
        ' The baseline is a separate network of the same shape with the current parameters copied
        ' in, so the training below does not move it.
        _baseline = New NeuralNetwork(_session.Network.Sizes, Nothing)
        _baseline.SetParameters(_session.Network.GetParameters())
        ' Adds the requested epochs to those already completed, so repeated runs keep extending
        ' one epoch count.
        _epochGoal = _session.CompletedEpochs + Convert.ToInt32(_epochs.Value)
        _order = _session.ShuffledSamples()
        _sampleIndex = 0
        ' Relies on the shuffled order being non-empty, which the sample-count guard above is
        ' there for.
        _lastTrainingWord = _order(0).Word
        _running = True
        _paused = False
        _results.ClearHistory()
        ' Loss is evaluated before the first recorded point, so the history starts at the
        ' pre-training value.
        _session.EvaluateLoss()
        RefreshMetrics(True)
        RefreshControls()
        SetStatus("Training läuft · Gewichte und Biases werden mit Backpropagation verändert.")
        _trainingTimer.Start()
    End Sub

    ''' <summary>
    ''' Trains a slice of samples per tick and rolls over epochs, stopping at the epoch goal. Any
    ''' exception stops the run and leaves the network with the updates already applied.
    ''' </summary>
    Private Sub TrainingTick(sender As Object, e As EventArgs)
        If Not _running OrElse _paused Then Return
        Try
            Dim budget As New Stopwatch()
            budget.Start()
            ' Samples per tick by speed: Langsam 1, Normal 64, Schnell and Echtzeit 1024. Echtzeit
            ' trains like Schnell and differs only in skipping the query animation.
            Dim samplesPerTick As Integer = {1, 64, 1024, 1024}(_speed.SelectedIndex)
            For i As Integer = 0 To samplesPerTick - 1
                ' The 12 ms budget caps each tick regardless of speed, so 1024 is an upper bound
                ' that slow machines or large networks never reach.
                If budget.ElapsedMilliseconds >= 12 OrElse Not _running Then Exit For
                Dim sample As TrainingSample = _order(_sampleIndex)
                _session.Network.Train(sample.Input, sample.Target, Convert.ToDouble(_rate.Value))
                MarkDirty()
                _lastTrainingWord = sample.Word
                _sampleIndex += 1
                ' Epoch rollover: with 16 samples at Normal speed one tick can finish up to four
                ' epochs, each reshuffled. When the goal is reached the loop stops mid-tick.
                If _sampleIndex = _order.Length Then
                    _session.FinishEpoch()
                    If _session.CompletedEpochs >= _epochGoal Then
                        FinishTraining()
                        Exit For
                    End If
                    _order = _session.ShuffledSamples()
                    _sampleIndex = 0
                End If
            Next
            ' Redraws at most about every 110 ms of wall time, so fast speeds do not spend their
            ' budget on painting.
            If _running AndAlso _uiClock.ElapsedMilliseconds - _lastRefresh >= 110 Then RefreshTrainingView()
        Catch ex As Exception
            _trainingTimer.Stop()
            _running = False
            _paused = False
            RefreshControls()
            RefreshMetrics(False)
            SetStatus("Training angehalten: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes loss over all samples, renders the last trained word, records a history point and
    ''' stamps the refresh time used by the throttle.
    ''' </summary>
    Private Sub RefreshTrainingView()
        _session.EvaluateLoss()
        ShowWord(_lastTrainingWord, False, If(_paused, "PAUSIERT", "LIVE-TRAINING"))
        RefreshMetrics(True)
        _lastRefresh = _uiClock.ElapsedMilliseconds
    End Sub

    ''' <summary>
    ''' Clears the running state before RefreshControls so the inputs re-enable. It then re-runs the
    ''' query box, or the last trained word when the box is empty. An ArgumentException from parsing
    ''' the query falls back to that word.
    ''' </summary>
    Private Sub FinishTraining()
        _trainingTimer.Stop()
        _running = False
        _paused = False
        _session.EvaluateLoss()
        RefreshControls()
        RefreshMetrics(True)
        Dim queryWord As String = If(String.IsNullOrWhiteSpace(_query.Text), _lastTrainingWord, _query.Text)
        Try
            ShowQuery(queryWord, True, "NACH TRAINING")
        Catch ex As ArgumentException
            ShowWord(_lastTrainingWord, True, "NACH TRAINING")
        End Try
        SetStatus("Training abgeschlossen · " & _session.CompletedEpochs.ToString("N0") &
                  " Epochen · Loss " & _session.LastLoss.GetValueOrDefault().ToString("F4") & ". Die weißen Striche zeigen die Ausgabe vor diesem Trainingslauf.")
    End Sub

    ''' <summary>
    ''' Toggles the pause while a run is active. _order and _sampleIndex are left alone, so resuming
    ''' continues the same epoch at the same sample.
    ''' </summary>
    Private Sub PauseTraining(sender As Object, e As EventArgs)
        If Not _running Then Return
        _paused = Not _paused
        If _paused Then
            _trainingTimer.Stop()
            ' Pausing draws one frame labelled PAUSIERT, since the throttled tick redraw will not
            ' run while the timer is stopped.
            RefreshTrainingView()
            SetStatus("Training pausiert. Abfragen sind möglich; WEITER setzt denselben Durchlauf fort.")
        Else
            ' Resuming drops any batch results and animation left from queries made while paused.
            ClearBatchResults()
            _visualizer.StopAnimation()
            _trainingTimer.Start()
            SetStatus("Training fortgesetzt.")
        End If
        RefreshControls()
        RefreshMetrics(False)
    End Sub

    ''' <summary>
    ''' Grows the category capacity in place when the dialog confirms. It is refused while training
    ''' or when the session is already at the maximum.
    ''' </summary>
    Private Sub ExpandCategories(sender As Object, e As EventArgs)
        If _running OrElse _session.CategoryCapacity >= TrainingSession.MaximumCategories Then Return
        Dim enteredCategory As String
        Using dialog As New NewBrainForm(_session.CategoryCapacity)
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            _session.ExpandCategoryCapacity(dialog.CategoryCapacity)
        End Using
        ' DatasetChanged clears and refills the category list, so the typed text is captured and
        ' restored around it.
        enteredCategory = _category.Text
        MarkDirty()
        DatasetChanged()
        _category.Text = enteredCategory
        ShowSavedQuery(False, "KATEGORIEN ERWEITERT")
        SetStatus("Erweitert auf " & _session.CategoryCapacity.ToString() & " Kategorieplätze. Bisheriger Lernstand erhalten; neue Ausgänge untrainiert. Bei Bedarf weitertrainieren und SPEICHERN.")
    End Sub

    Private Sub ResetBrain(sender As Object, e As EventArgs)
        ' The timer is halted while the modal dialog is open so training does not advance behind
        ' it. Cancelling restarts it only if it had been enabled, which leaves a paused run
        ' paused.
        Dim timerWasRunning As Boolean = _trainingTimer.Enabled
        _trainingTimer.Stop()
        Dim categoryCapacity As Integer
        Using dialog As New NewBrainForm(0)
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                If timerWasRunning Then _trainingTimer.Start()
                Return
            End If
            categoryCapacity = dialog.CategoryCapacity
        End Using
        _trainingTimer.Stop()
        _visualizer.StopAnimation()
        _running = False
        _paused = False
        _order = Nothing
        _sampleIndex = 0
        _epochGoal = 0
        _session.Reset(categoryCapacity)
        ' Forgetting the path makes the next save propose the default file name instead of
        ' overwriting the old brain.
        _manualPath = Nothing
        ' _dirty is cleared first because MarkDirty returns early when already dirty; this forces
        ' the storage label to be rewritten for the new brain.
        _dirty = False
        MarkDirty()
        DatasetChanged()
        _word.Clear()
        _query.Clear()
        _category.Text = String.Empty
        _lastTrainingWord = String.Empty
        _queryActivity = "ABFRAGE"
        ShowEmptyView("LEERES GEHIRN")
        SetStatus("Neues Gehirn · " & categoryCapacity.ToString() &
                  " Kategorieplätze · Trainingsdaten und Eingaben sind leer. Nur manuell speichern.")
    End Sub

    ''' <summary>
    ''' While training only PAUSE stays active, plus query, ask and save once paused. Train needs
    ''' samples, load needs training fully stopped, and expansion needs spare capacity.
    ''' </summary>
    Private Sub RefreshControls()
        _expandCategories.Enabled = Not _running AndAlso _session.CategoryCapacity < TrainingSession.MaximumCategories
        _add.Enabled = Not _running
        _demo.Enabled = Not _running
        _train.Enabled = Not _running AndAlso _session.Samples.Count > 0
        _word.Enabled = Not _running
        _category.Enabled = Not _running
        _ask.Enabled = Not _running OrElse _paused
        _query.Enabled = Not _running OrElse _paused
        _epochs.Enabled = Not _running
        _rate.Enabled = Not _running
        _pause.Enabled = _running
        _pause.Text = If(_paused, "WEITER", "PAUSE")
        _save.Enabled = Not _running OrElse _paused
        _load.Enabled = Not _running
    End Sub

    Private Sub RefreshMetrics(recordPoint As Boolean)
        Dim status As String = If(_running,
                                     If(_paused, "Pausiert · Gewichte bleiben unverändert", "Live · SGD aktualisiert Gewichte und Biases"),
                                     If(_session.CompletedEpochs > 0, "Bereit · Loss über alle aktuellen Trainingsdaten", "Noch nicht trainiert · zufällige Initialisierung"))
        ' A loaded brain flagged as needing retraining overrides the idle status text; a running
        ' or paused run keeps its own text.
        If _session.RequiresRetraining AndAlso Not _running Then status = "Alter Lernstand · erneutes Training empfohlen"
        ' recordPoint decides whether this call adds a point to the loss history or only updates
        ' the displayed figures.
        _results.SetTraining(_session.CompletedEpochs, _epochGoal, _session.LastLoss,
                             _session.Samples.Count, Convert.ToDouble(_rate.Value), status, recordPoint)
    End Sub

    ''' <summary>
    ''' Gathers the settings and text fields persisted with the brain; ApplyLoadedBrain writes the
    ''' same fields back.
    ''' </summary>
    Private Function CurrentSettings() As LabSettings
        Return New LabSettings With {.LearningRate = Convert.ToDouble(_rate.Value),
                                     .EpochsPerRun = Convert.ToInt32(_epochs.Value),
                                     .Speed = _speed.SelectedIndex,
                                     .QueryWord = _query.Text,
                                     .TrainingWord = _word.Text,
                                     .CategoryText = _category.Text}
    End Function

    Private Sub SettingsChanged(sender As Object, e As EventArgs)
        If _ready Then MarkDirty()
    End Sub

    ''' <summary>
    ''' Switching to Echtzeit cuts off a running animation and reveals the prediction at once, so it
    ''' does not wait for AnimationCompleted.
    ''' </summary>
    Private Sub SpeedChanged(sender As Object, e As EventArgs)
        SettingsChanged(sender, e)
        If _speed.SelectedIndex = LabSettings.RealtimeSpeed Then
            _visualizer.StopAnimation()
            _results.RevealPrediction()
        End If
    End Sub

    Private Sub MarkDirty()
        If _dirty Then Return
        _dirty = True
        SetStorageStatus("Ungespeicherte Änderungen · SPEICHERN …", False)
    End Sub

    ''' <summary>
    ''' The tooltip repeats the message and adds the last path and, for errors, the last storage
    ''' error text.
    ''' </summary>
    Private Sub SetStorageStatus(message As String, isError As Boolean)
        _storageStatus.Text = message
        _storageStatus.ForeColor = If(isError, Theme.Orange, Theme.Muted)
        _tooltip.SetToolTip(_storageStatus, message & If(_manualPath Is Nothing, String.Empty, Environment.NewLine & _manualPath) &
                            If(isError, Environment.NewLine & _lastStorageError, String.Empty))
    End Sub

    Private Sub SaveClicked(sender As Object, e As EventArgs)
        Using dialog As New SaveFileDialog With {.Title = "Komplettes Gehirn speichern", .Filter = Theme.AppTitle & " Gehirn (*.json)|*.json",
                                                 .DefaultExt = "json", .AddExtension = True, .OverwritePrompt = True, .RestoreDirectory = True,
                                                 .FileName = If(_manualPath, "Mein Gehirn.json")}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                SaveBrain(dialog.FileName)
                SetStatus("Gehirn gespeichert: " & dialog.FileName)
            Catch ex As Exception When IsStorageError(ex)
                _lastStorageError = ex.Message
                SetStorageStatus("Datei konnte nicht gespeichert werden", True)
                SetStatus("Speichern fehlgeschlagen: " & ex.Message, True)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The state updates below run only after SessionStorage.Save returns, so a failed save leaves
    ''' the path and dirty flag unchanged.
    ''' </summary>
    Private Sub SaveBrain(path As String)
        SessionStorage.Save(path, _session, CurrentSettings())
        _manualPath = path
        _dirty = False
        _lastStorageError = Nothing
        SetStorageStatus("Manuell gespeichert · " & DateTime.Now.ToString("HH:mm:ss"), False)
    End Sub

    Private Sub LoadClicked(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog()
            dialog.Title = "Gespeichertes Gehirn laden"
            ' Accepts .bak files as well as .json, with an all-files fallback.
            dialog.Filter = Theme.AppTitle & " Gehirn (*.json;*.bak)|*.json;*.bak|Alle Dateien (*.*)|*.*"
            dialog.CheckFileExists = True
            dialog.Multiselect = False
            dialog.RestoreDirectory = True
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                LoadBrain(dialog.FileName)
            Catch ex As Exception When IsStorageError(ex)
                SetStatus("Laden fehlgeschlagen; der aktuelle Stand bleibt erhalten: " & ex.Message, True)
            End Try
        End Using
    End Sub

    Private Sub LoadBrain(path As String)
        ' The whole file is read before anything is applied, so a failed read leaves the current
        ' session as it was.
        Dim loaded As LoadedBrain = SessionStorage.Load(path)
        ApplyLoadedBrain(loaded)
        _manualPath = path
        _lastStorageError = Nothing
        ShowSavedQuery(True, "GELADEN")
        SetStorageStatus("Manuell geladen · " & IO.Path.GetFileName(path), False)
        SetStatus(If(_session.RequiresRetraining, "Alter Lernstand geladen. Für unabhängige Kategorien bitte NETZ TRAINIEREN starten; Prozentwerte können sich ändern.", "Gehirn geladen: " & path))
    End Sub

    ''' <summary>
    ''' Swaps in a loaded session and its settings. _ready is held False so the programmatic field
    ''' changes, including the speed change and its handler, do not mark the brain dirty. _dirty is
    ''' cleared at the end, and the previous _ready value is restored.
    ''' </summary>
    Private Sub ApplyLoadedBrain(loaded As LoadedBrain)
        Dim wasReady As Boolean = _ready
        _ready = False
        _trainingTimer.Stop()
        _visualizer.StopAnimation()
        _running = False
        _paused = False
        _order = Nothing
        _sampleIndex = 0
        _session = loaded.Session
        DatasetChanged()
        _rate.Value = CDec(loaded.Settings.LearningRate)
        _epochs.Value = loaded.Settings.EpochsPerRun
        _speed.SelectedIndex = loaded.Settings.Speed
        _word.Text = loaded.Settings.TrainingWord
        _query.Text = loaded.Settings.QueryWord
        _category.Text = loaded.Settings.CategoryText
        RefreshMetrics(False)
        _dirty = False
        _ready = wasReady
    End Sub

    ''' <summary>
    ''' Re-renders the query box after data changes. An empty box or a query that throws
    ''' ArgumentException both fall back to the empty network view.
    ''' </summary>
    Private Sub ShowSavedQuery(animate As Boolean, activity As String)
        If String.IsNullOrWhiteSpace(_query.Text) Then
            ShowEmptyView(activity)
            Return
        End If
        Try
            ShowQuery(_query.Text, animate, activity)
        Catch ex As ArgumentException
            ShowEmptyView(activity)
        End Try
    End Sub

    ''' <summary>
    ''' Used as an exception filter: only these I/O, format and argument-related failures are
    ''' reported as storage errors, and any other exception propagates.
    ''' </summary>
    Private Shared Function IsStorageError(ex As Exception) As Boolean
        Return TypeOf ex Is IO.IOException OrElse TypeOf ex Is IO.InvalidDataException OrElse
               TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is Runtime.Serialization.SerializationException OrElse
               TypeOf ex Is ArgumentException OrElse TypeOf ex Is ArithmeticException OrElse TypeOf ex Is NotSupportedException OrElse
               TypeOf ex Is Security.SecurityException OrElse TypeOf ex Is Xml.XmlException
    End Function

    Private Sub SetStatus(message As String, Optional isError As Boolean = False)
        _status.Text = message
        _status.ForeColor = If(isError, Theme.Orange, Theme.Cyan)
    End Sub

    Private Sub QueryKeyDown(sender As Object, e As KeyEventArgs)
        ' Enter runs the query only when the ask button is enabled; SuppressKeyPress keeps the key
        ' from reaching the text box.
        If e.KeyCode <> Keys.Enter OrElse Not _ask.Enabled Then Return
        e.SuppressKeyPress = True
        QueryClicked(sender, EventArgs.Empty)
    End Sub

    Private Sub TrainingWordKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter OrElse Not _add.Enabled Then Return
        e.SuppressKeyPress = True
        AddSample(sender, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Ctrl+S and Ctrl+O check the buttons' enabled state, so the shortcuts follow the same rules
    ''' as RefreshControls. Esc only leaves full screen and otherwise passes through.
    ''' </summary>
    Private Sub FormKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.F1 Then
            e.SuppressKeyPress = True
            ShowHelp(sender, EventArgs.Empty)
        ElseIf e.Control AndAlso e.KeyCode = Keys.S AndAlso _save.Enabled Then
            e.SuppressKeyPress = True
            SaveClicked(sender, EventArgs.Empty)
        ElseIf e.Control AndAlso e.KeyCode = Keys.O AndAlso _load.Enabled Then
            e.SuppressKeyPress = True
            LoadClicked(sender, EventArgs.Empty)
        ElseIf e.KeyCode = Keys.F11 Then
            ToggleFullScreen()
            e.Handled = True
        ElseIf e.KeyCode = Keys.Escape AndAlso _fullScreen Then
            ToggleFullScreen()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Keeps a single modeless help window: a new one is created when none exists or the last was
    ''' closed, otherwise the existing one is restored and brought forward.
    ''' </summary>
    Private Sub ShowHelp(sender As Object, e As EventArgs)
        If _helpWindow Is Nothing OrElse _helpWindow.IsDisposed Then
            _helpWindow = New HelpForm()
            _helpWindow.Show(Me)
            Return
        End If
        If _helpWindow.WindowState = FormWindowState.Minimized Then _helpWindow.WindowState = FormWindowState.Normal
        _helpWindow.Activate()
    End Sub

    ''' <summary>
    ''' Leaving full screen restores the saved windowed bounds. On the first exit it uses the
    ''' working area inset by 25 px, clamped to MinimumSize: a 1920 × 1040 area gives 1870 × 990 at
    ''' (25, 25). Entering saves the current bounds before maximizing, so they are the windowed
    ''' ones.
    ''' </summary>
    Private Sub ToggleFullScreen()
        If _fullScreen Then
            WindowState = FormWindowState.Normal
            FormBorderStyle = FormBorderStyle.Sizable
            If _windowBounds.IsEmpty Then
                Dim area As Rectangle = Screen.FromControl(Me).WorkingArea
                Bounds = New Rectangle(area.Left + 25, area.Top + 25, Math.Max(MinimumSize.Width, area.Width - 50), Math.Max(MinimumSize.Height, area.Height - 50))
            Else
                Bounds = _windowBounds
            End If
        Else
            _windowBounds = Bounds
            FormBorderStyle = FormBorderStyle.None
            WindowState = FormWindowState.Maximized
        End If
        _fullScreen = Not _fullScreen
    End Sub
End Class
