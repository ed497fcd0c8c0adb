' Provides two windows: a help window that shows the embedded HTML guide in a locked-down browser,
' and a modal dialog that asks for the number of category slots. The help window lets only its own
' loaded page through, and it closes by button or Escape. The dialog serves two cases: creating a
' new brain (existing capacity 0) and enlarging one (a positive existing capacity). After the
' dialog closes with OK, the caller reads CategoryCapacity.
Imports System.ComponentModel

' ---------------------------------------------------------------------------
' DisplayForms.vb  —  Hilfefenster und Eingabedialoge
' ---------------------------------------------------------------------------

Friend NotInheritable Class HelpForm
    Inherits Form

    Private ReadOnly _browser As WebBrowser

    Public Sub New()
        Me.Text = "ASPI MINI AI LAB · Hilfetext"
        BackColor = Theme.Background
        ForeColor = Theme.Ink
        Font = Theme.UiFont(10)
        ClientSize = New Size(760, 760)
        MinimumSize = New Size(560, 560)
        StartPosition = FormStartPosition.CenterScreen
        ShowIcon = True

        ' The context menu and browser shortcuts are turned off and script errors stay silent, so
        ' the guide behaves as a plain read-only page.
        _browser = New WebBrowser With {
            .Dock = DockStyle.Fill,
            .IsWebBrowserContextMenuEnabled = False,
            .WebBrowserShortcutsEnabled = False,
            .ScriptErrorsSuppressed = True
            }
        ' Every navigation goes through GuideNavigating, which blocks link targets outside the
        ' loaded guide.
        AddHandler _browser.Navigating, AddressOf GuideNavigating
        ' Cancelling NewWindow stops links from opening a separate browser window.
        AddHandler _browser.NewWindow,
            Sub(sender As Object, e As CancelEventArgs)
                e.Cancel = True
            End Sub
        AddHandler _browser.DocumentCompleted,
            Sub(sender As Object, e As EventArgs)
                ' After loading, the view scrolls to the element with id "anfang". If the guide
                ' has no such element, nothing happens.
                If _browser.Document IsNot Nothing Then
                    Dim anchor = _browser.Document.GetElementById("anfang")
                    If anchor IsNot Nothing Then anchor.ScrollIntoView(True)
                End If
            End Sub

        ' Setting DocumentText loads the page as about:blank, the one address GuideNavigating lets
        ' through.
        _browser.DocumentText = My.Resources.LabGuideHtml
        Controls.Add(_browser)

        ' The button sits 20 px above the bottom of the 760 px client area (706 + 34 = 740). Its
        ' anchor keeps it at the bottom and stretches it sideways when the window is resized.
        Dim closeButton As New Button With {
            .Dock = DockStyle.None,
            .Text = "SCHLIESSEN",
            .Font = Theme.UiFont(10, True),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Theme.Ink,
            .ForeColor = Theme.Background,
            .Height = 34,
            .Width = 150,
            .Location = New Point(292, 706),
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
            .DialogResult = DialogResult.Cancel
            }
        closeButton.FlatAppearance.BorderColor = Theme.Ink
        AddHandler closeButton.Click, Sub(sender As Object, e As EventArgs) Me.Close()
        Controls.Add(closeButton)
        ' Added after the filling browser, the button would lie beneath it.
        closeButton.BringToFront()
    End Sub

    Private Sub GuideNavigating(sender As Object, e As WebBrowserNavigatingEventArgs)
        ' Only about:blank passes. For example, an http link has the scheme "http", so it is
        ' cancelled and the guide stays shown.
        e.Cancel = e.Url.Scheme <> "about" OrElse e.Url.AbsolutePath <> "blank"
    End Sub

    ''' <summary>
    ''' The form sets no CancelButton, so Escape is caught here. Returning True marks the key as
    ''' handled.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If keyData = Keys.Escape Then
            Close()
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
End Class
Friend NotInheritable Class NewBrainForm
    Inherits Form

    Private ReadOnly _capacity As New NumericUpDown()

    Public ReadOnly Property CategoryCapacity As Integer
        Get
            ' The spinner's Decimal value is turned into an Integer for the caller.
            Return Convert.ToInt32(_capacity.Value)
        End Get
    End Property

    Public Sub New(Optional ByVal existingCapacity As Integer = 0)
        ' The check keeps existing + 1 within Maximum. If existingCapacity were equal to
        ' MaximumCategories, Minimum would exceed Maximum.
        If existingCapacity < 0 OrElse existingCapacity >= Core.TrainingSession.MaximumCategories Then Throw New ArgumentOutOfRangeException(NameOf(existingCapacity))

        Dim expanding As Boolean = existingCapacity > 0
        Me.Text = "ASPI MINI AI LAB" & If(expanding, " · Kategorien erweitern", " · Neues Gehirn")
        Me.BackColor = Theme.Background : Me.ForeColor = Theme.Ink : Me.Font = Theme.UiFont(10, False)
        Me.AutoScaleMode = AutoScaleMode.None
        Me.ClientSize = New Size(510, 278)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog : Me.MaximizeBox = False : Me.MinimizeBox = False
        Me.ShowInTaskbar = False : Me.StartPosition = FormStartPosition.CenterParent

        Dim question As Label = Theme.MakeLabel(If(expanding, "Mehr Kategorieplätze für dieses Gehirn", "Wie viele Kategorien soll das neue Gehirn haben?"), 13, Theme.Ink)
        question.Dock = DockStyle.None : question.SetBounds(22, 16, 466, 42)
        Me.Controls.Add(question)
        Dim capacityLabel As Label = Theme.MakeLabel(If(expanding, $"Bisher {existingCapacity} · neue Gesamtzahl", "Kategorieplätze (1–99)"), 10, Nothing)
        capacityLabel.Dock = DockStyle.None : capacityLabel.SetBounds(22, 72, 235, 34) : Me.Controls.Add(capacityLabel)
        With _capacity
            ' Minimum is existing + 1, so expanding always adds at least one slot, and a new brain
            ' starts at 1.
            .Minimum = existingCapacity + 1 : .Maximum = Core.TrainingSession.MaximumCategories
            ' Value is set after the range, so it stays inside it. For example, existing 0 gives
            ' the default capacity, while existing 20 with a default of 16 gives 21.
            .Value = Math.Max(Core.TrainingSession.DefaultCategoryCapacity, existingCapacity + 1)
            .Font = Theme.UiFont(14, False) : .BackColor = Theme.Field : .ForeColor = Theme.Ink
            .AccessibleName = "Anzahl der Kategorieplätze"
            .SetBounds(310, 72, 178, 34)
        End With
        Me.Controls.Add(_capacity)

        Dim note As Label = Theme.MakeLabel("Ein Ausgang pro Kategorie. Vorgabe: 16 Plätze." & Environment.NewLine &
                                            "Die Beispieldaten benötigen mindestens 4 passende Plätze." & Environment.NewLine &
                                            "Das aktuelle Gehirn wird ersetzt. Gewünschten Stand vorher speichern.", 10, Nothing)
        ' When expanding, the warning about replacing the brain is swapped for a note that the
        ' existing data is kept.
        If expanding Then note.Text = "Wörter, Zuordnungen und bisherige Gewichte bleiben erhalten." & Environment.NewLine &
                                      "Zusätzliche Ausgänge sind zunächst untrainiert." & Environment.NewLine &
                                      "Anschließend bei Bedarf weitertrainieren und SPEICHERN."
        note.Dock = DockStyle.None : note.AutoEllipsis = False : note.SetBounds(22, 122, 466, 84) : Me.Controls.Add(note)

        Dim ok As Button = Theme.MakeButton(If(expanding, "ERWEITERN", "ANLEGEN"), True)
        ok.Dock = DockStyle.None : ok.SetBounds(278, 225, 210, 34) : ok.DialogResult = DialogResult.OK
        Dim abort As Button = Theme.MakeButton("ABBRECHEN", False)
        abort.Dock = DockStyle.None : abort.SetBounds(22, 225, 210, 34) : abort.DialogResult = DialogResult.Cancel
        ' The buttons' DialogResult values close the modal dialog, so Enter confirms and Escape
        ' cancels.
        Me.Controls.Add(ok) : Me.Controls.Add(abort) : Me.AcceptButton = ok : Me.CancelButton = abort
        AddHandler Me.Shown,
            Sub(sender As Object, e As EventArgs)
                ' Focusing the spinner and selecting its text lets typing replace the number at
                ' once.
                _capacity.Focus()
                _capacity.Select(0, _capacity.Text.Length)
            End Sub
    End Sub
End Class
