Imports System.Reflection

Public Class WebGLTests

    Private Declare Sub glReadPixels Lib "libGL.so.1" (ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal format As UInteger, ByVal type As UInteger, ByRef pixels As Byte)
    Private Declare Sub glGetIntegerv Lib "libGL.so.1" (ByVal pname As UInteger, ByRef params As Integer)
    Private Const GL_RGB As UInteger = &H1907UI
    Private Const GL_VIEWPORT As UInteger = &HBA2UI

    ' Clicks the control as a user does.
    Private Shared Sub Click(Demo As WebGL)
        GetType(Control).GetMethod("OnMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).
            Invoke(Demo, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
    End Sub

    ' Hosts the control, readies it with a click and runs it with the next. While it runs, each
    ' step is taken in turn, at least 100 milliseconds after the last and once a frame has been drawn
    ' since, however slow the frames are (the stand-in never trims a control's window, so no frame
    ' is lost), until one fails; then a click stops it. Returns the last status.
    Private Shared Function RunDemo(ParamArray Steps() As Action(Of WebGL)) As Byte
        Dim Failure As Exception = Nothing
        Dim Index As Integer = 0
        Dim Turned As Double = 0
        Using Host As New Form With {.ClientSize = New Size(200, 150)}, Ticker As New Timer With {.Interval = 100}
            Dim Demo As New WebGL With {.Dock = DockStyle.Fill}
            Host.Controls.Add(Demo)
            Host.Show()
            Click(Demo)
            Assert.Equal(1, Demo.OGLStatus)
            AddHandler Ticker.Tick, Sub()
                                        ' Every frame turns the triangle.
                                        If Demo.Rotation = Turned Then Return
                                        Ticker.Stop()
                                        Try
                                            Steps(Index)(Demo)
                                            Index += 1
                                        Catch e As Exception
                                            Failure = e
                                        End Try
                                        Turned = Demo.Rotation
                                        If Failure Is Nothing And Index < Steps.Length Then
                                            Ticker.Start()
                                        Else
                                            Click(Demo)
                                        End If
                                    End Sub
            Ticker.Start()
            Click(Demo)
            If Failure IsNot Nothing Then Throw New Exception(Failure.Message, Failure)
            Assert.Equal(IntPtr.Zero, Sys.swGetContext())
            Return Demo.OGLStatus
        End Using
    End Function

    <Fact>
    Public Sub ClicksReadyRunAndStopTheTurningTriangle()
        Dim Turns As New List(Of Double)
        Dim Status As Byte = RunDemo(Sub(Demo) Turns.Add(Demo.Rotation),
                                     Sub(Demo)
                                         Dim Pixel(2) As Byte
                                         Assert.Equal(3, Demo.OGLStatus)
                                         Turns.Add(Demo.Rotation)
                                         glReadPixels(100, 75, 1, 1, GL_RGB, GL.GL_UNSIGNED_BYTE, Pixel(0))
                                         ' Lit blue while it faces the viewer, culled while it faces away.
                                         If Math.Cos(Demo.Rotation * Math.PI / 180) > 0.2 Then
                                             Assert.True(Pixel(2) > 100 And Pixel(2) > 2 * Pixel(0), String.Join(",", Pixel))
                                         ElseIf Math.Cos(Demo.Rotation * Math.PI / 180) < -0.2 Then
                                             Assert.Equal(New Byte() {0, 0, 0}, Pixel)
                                         End If
                                     End Sub)
        Assert.Equal(0, Status)
        Assert.NotEqual(Turns(0), Turns(1))
    End Sub

    <Fact>
    Public Sub ResizeResetsTheView()
        Dim Viewport(3) As Integer
        RunDemo(Sub(Demo) Demo.Parent.ClientSize = New Size(120, 90),
                Sub(Demo)
                    glGetIntegerv(GL_VIEWPORT, Viewport(0))
                    Assert.Equal(New Integer() {0, 0, 120, 90}, Viewport)
                End Sub)
    End Sub

End Class
