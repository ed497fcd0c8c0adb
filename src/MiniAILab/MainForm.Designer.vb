Imports MiniAILab.Core

Partial Class MainForm
    Inherits Form

    ReadOnly _visualizer As New NetworkVisualizer()
    ReadOnly _results As New ResultsPanel()
    ReadOnly _batchResults As New BatchResultsPanel()
    ReadOnly _networkArea As New TableLayoutPanel()
    ReadOnly _trainingTimer As New Timer With {.Interval = 30}

    ReadOnly _word As TextBox = Theme.MakeTextBox(String.Empty, "Trainingswort")
    ReadOnly _query As TextBox = Theme.MakeTextBox(String.Empty, "Abfragewort")
    ReadOnly _category As New DarkComboBox()
    ReadOnly _epochs As New NumericUpDown()
    ReadOnly _rate As New NumericUpDown()
    ReadOnly _speed As New DarkComboBox()
    ReadOnly _add As Button = Theme.MakeButton("TRAINIEREN", True)
    ReadOnly _train As Button = Theme.MakeButton("NETZ TRAINIEREN", True)
    ReadOnly _demo As Button = Theme.MakeButton("BEISPIELDATEN", False)
    ReadOnly _ask As Button = Theme.MakeButton("ABFRAGEN", True)
    ReadOnly _pause As Button = Theme.MakeButton("PAUSE", False)
    ReadOnly _reset As Button = Theme.MakeButton("NEUES GEHIRN", False)
    ReadOnly _save As Button = Theme.MakeButton("SPEICHERN …", False)
    ReadOnly _load As Button = Theme.MakeButton("LADEN …", False)
    ReadOnly _help As Button = Theme.MakeButton("?", True)
    ReadOnly _expandCategories As Button = Theme.MakeButton("KATEGORIEN +", False)
    ReadOnly _storageStatus As Label = Theme.MakeLabel("Neues Gehirn · nur manuell speichern", 8.0F, Theme.Muted)

    ReadOnly _status As Label = Theme.MakeLabel("Bereit · Beispieldaten laden oder eigene Wörter hinzufügen.", 9.0F, Theme.Cyan)
    ReadOnly _datasetLabel As Label = Theme.MakeLabel("02 / TRAININGSDATEN", 9.0F, Theme.Ink)
    ReadOnly _tooltip As New ToolTip()

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            If _helpWindow IsNot Nothing Then _helpWindow.Dispose()
            _trainingTimer.Dispose()
            _tooltip.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
