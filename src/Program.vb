''' <summary>
''' Starts the WinForms message loop on an STA thread, with MainForm as the main window.
''' </summary>
Friend Module Program
    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New MainForm())
    End Sub
End Module
