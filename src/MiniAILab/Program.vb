''' <summary>
''' Starts the Windows Forms app with visual styles enabled and runs MainForm as its main window
''' until it closes.
''' </summary>
Module Program
    <STAThread()>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New MainForm())
    End Sub
End Module
