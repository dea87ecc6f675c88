Module Program

    ''' <summary>
    ''' The main entry point for the application.
    ''' </summary>
    <STAThread()> _
    Public Sub Main()
        ' Both calls must come before the first window is created, or
        ' SetCompatibleTextRenderingDefault throws.
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        Application.Run(New QueryDesignerForm())
    End Sub

End Module
