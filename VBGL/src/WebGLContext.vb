'**********************************************************
'
' The OGL context of the WebGL control: its status, the
' stored sizes and rotation, and the routines that load,
' run and unload it. Kept alike with the game's oglMain.
'
'**********************************************************

Partial Public Class WebGL

    ' OGLStatus: 0 not configured, 1 ready, 3 running
    Friend OGLStatus As Byte = 0

    ' The stored sizes, set before ResetView reads them
    Friend SizeX As Integer
    Friend SizeY As Integer

    ' The rotation of the triangle, in degrees
    Friend Rotation As Double

    ' The device and the context
    Private hDC As IntPtr
    Private hGLRC As IntPtr

    '*******************************************************
    ' Methods, External Callable
    '*******************************************************

    ' LoadOpenGL:  This routine creates the ctx on the control
    Public Sub LoadOpenGL()
        If OGLStatus = 0 Then
            ' Device, pixel format, context, then make it current
            hDC = Sys.swGetDevice(Me.Handle)
            Sys.swChoosePixelFormat(hDC, True)
            hGLRC = Sys.swCreateContext(hDC)
            Sys.swSetContext(hDC, hGLRC)

            ' The initial states need the current ctx
            OnOGLLoad()

            OGLStatus = 1
        End If
    End Sub

    ' UnloadOpenGL:  This routine stops OGL and releases the ctx
    Public Sub UnloadOpenGL()
        If OGLStatus > 0 Then
            ' The status drops first, so the running MainLoop ends
            OGLStatus = 0

            Sys.swDestroyContext(hDC, hGLRC)
        End If
    End Sub

    '*******************************************************
    ' Routine:  MainLoop (draws frames until unloaded)
    '*******************************************************

    Private Sub MainLoop()
        OGLStatus = 3

        Do While OGLStatus > 0
            ' Messages, including the click that unloads, are kept going
            Application.DoEvents()

            If OGLStatus = 3 Then
                PreDraw()
                ReDraw()
                Sys.swSwapBuffers(hDC)
            End If
        Loop
    End Sub

End Class
