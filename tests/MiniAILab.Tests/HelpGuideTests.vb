Imports Xunit

Public Class HelpGuideTests
    <Fact>
    Public Sub TheProgramCarriesTheGuideWithItsStartAnchor()
        Dim resources As New Resources.ResourceManager("MiniAILab.Resources", GetType(MiniAILab.MainForm).Assembly)
        Dim guide = resources.GetString("LabGuideHtml")
        Assert.Contains("id=""anfang""", guide)
        Assert.Contains("Hilfe für Einsteiger", guide)
        Assert.DoesNotContain("<script", guide)
    End Sub
End Class
