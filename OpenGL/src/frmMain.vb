Option Explicit On
Option Strict On

Public Class frmMain

    ''' <summary>
    ''' Rendering resumes only from status 2 and pauses only from status 3. Other states are left
    ''' alone.
    ''' </summary>
    Private Sub frmMain_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        If oglMain.OpenGLStatus = 2 Then
            oglMain.ActivateOpenGL()
        End If
    End Sub

    Private Sub frmMain_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        If oglMain.OpenGLStatus = 3 Then
            oglMain.DeactivateOpenGL()
        End If
    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        oglMain.UnloadOpenGL()
    End Sub

    ''' <summary>
    ''' Mono's DoEvents, which the frame loop runs, takes the quit that closing posts, so the
    ''' message loop is ended here.
    ''' </summary>
    Private Sub frmMain_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        Application.ExitThread()
    End Sub

    Private Sub frmMain_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        Dim ErrorCode As UInteger

        ' "a" toggles pause by hand. "e" shows one pending OpenGL error code, which glGetError
        ' also clears. Space is the only game key.
        Select Case e.KeyChar.ToString
            Case "a"
                If oglMain.OpenGLStatus = 2 Then
                    oglMain.ActivateOpenGL()
                ElseIf oglMain.OpenGLStatus = 3 Then
                    oglMain.DeactivateOpenGL()
                End If
            Case "e"
                ErrorCode = VBGL.GL.glGetError()
                MessageBox.Show(ErrorCode.ToString & ": " & VBGL.GLU.gluwErrorString(ErrorCode))
            Case " "
                mdlGame.InputButton()
        End Select
    End Sub

    ''' <summary>
    ''' The context must exist before RunOpenGL, which acts only at status 1.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        oglMain.LoadOpenGL()
    End Sub

    ''' <summary>
    ''' The frame loop starts once the window is shown: under Mono a window is not mapped until Load
    ''' returns, so a loop entered from Load never shows a frame.
    ''' </summary>
    Private Sub frmMain_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        oglMain.RunOpenGL()
    End Sub

    ''' <summary>
    ''' Sizes are stored in every state, but the view is reset only once running.
    ''' </summary>
    Private Sub frmMain_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged
        oglMain.ContextChanged()
    End Sub
End Class
