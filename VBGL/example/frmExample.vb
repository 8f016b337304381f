''' <summary>
''' Hosts the WebGL control: click it to ready the context, again to run the demo, again to stop.
''' </summary>
Public Class frmExample
    Inherits Form

    Private Demo As New VBGL.WebGL With {.Dock = DockStyle.Fill}

    Public Shared Sub Main()
        Application.Run(New frmExample())
    End Sub

    Public Sub New()
        Me.Text = "WebGL"
        Me.ClientSize = New Drawing.Size(400, 300)
        Me.Controls.Add(Demo)
    End Sub

    ' The context goes before the window does, which also ends a running demo's loop.
    Private Sub frmExample_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        Demo.UnloadOpenGL()
    End Sub

    ' Mono's DoEvents, which the demo's loop runs, takes the quit that closing posts; end here.
    Private Sub frmExample_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Application.ExitThread()
    End Sub
End Class
