Module mdlLoader

    'Shared variables.
    Public MainForm As frmMain                                  'Pointer to the form we will use to create out instance.
    Public COPYRIGHT_STRING As String = "Copyright © 2005 BelraLin. All Rights Reserved." 'A copyright message.

    'The first function to be executed when the application starts.
    <STAThread()> _
    Public Sub Main()
        ' Loaded before the form is created, so a bad Data.xml exits before any window opens.
        LoadFiles()               'Load game data.

        MainForm = New OpenGL.frmMain()

        ' Errors escaping the message loop are ignored, and Main returns.
        On Error Resume Next
        Application.Run(MainForm) 'Run the main form.
    End Sub

    'Display a fatal error message, and exit.
    Public Sub DoErrorFatal(ByVal Message As String, Optional ByVal Title As String = "Error")
        MessageBox.Show(Message, Title, MessageBoxButtons.OK, MessageBoxIcon.Error)

        ' The End that follows stops the process at once, so code after a failed load call never
        ' runs.
        Application.Exit()
        End
    End Sub

End Module
