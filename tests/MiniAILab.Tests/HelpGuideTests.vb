Imports Xunit

Public Class HelpGuideTests
    <Fact>
    Public Sub TheProgramCarriesTheGuideWithItsStartAnchor()
        ' The guide is looked up by resource name in the assembly that holds MainForm, so it ships
        ' with the program rather than as a separate file.
        Dim resources As New Resources.ResourceManager("MiniAILab.Resources", GetType(MiniAILab.MainForm).Assembly)
        Dim guide = resources.GetString("LabGuideHtml")
        Assert.Contains("id=""anfang""", guide)
        Assert.Contains("Hilfe für Einsteiger", guide)
        ' The guide must carry no script element.
        Assert.DoesNotContain("<script", guide)
    End Sub

    <Fact>
    Public Sub SchliessenLiesAboveTheGuideBrowser()
        ' HelpForm is reached by its full type name through reflection; the True argument makes
        ' Assembly.GetType throw instead of returning Nothing when the name is not found.
        Using help = DirectCast(Activator.CreateInstance(GetType(MiniAILab.MainForm).Assembly.GetType("MiniAILab.HelpForm", True)), Windows.Forms.Form)
            Dim browser = help.Controls.OfType(Of Windows.Forms.WebBrowser)().Single()
            Dim close = help.Controls.OfType(Of Windows.Forms.Button)().Single()
            Assert.Equal("SCHLIESSEN", close.Text)
            ' A lower child index is higher in the WinForms z-order, so the button is drawn above
            ' the browser where the two overlap.
            Assert.True(help.Controls.GetChildIndex(close) < help.Controls.GetChildIndex(browser))
        End Using
    End Sub
End Class
