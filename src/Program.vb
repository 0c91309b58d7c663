''' <summary>
''' Starts the Windows Forms application with visual styles and MainForm.
''' </summary>
Module Program
    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New MainForm())
    End Sub
End Module
