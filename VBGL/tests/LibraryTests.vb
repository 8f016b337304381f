<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class LibraryTests

    ''' <summary>
    ''' Passed the first element of a four-float array by reference, so GL writes the whole light
    ''' position into that array.
    ''' </summary>
    Private Declare Sub glGetLightfv Lib "libGL.so.1" (ByVal light As UInteger, ByVal pname As UInteger, ByRef params As Single)
    Private Const GL_POSITION As UInteger = &H1203UI

    ' Runs Test with a context current on a shown window, and destroys it afterwards.
    Private Shared Sub WithContext(Test As Action)
        Using Window As New Form
            Window.Show()
            Dim hDC As IntPtr = Sys.swGetDevice(Window.Handle)
            Sys.swChoosePixelFormat(hDC, True)
            Dim hGLRC As IntPtr = Sys.swCreateContext(hDC)
            Sys.swSetContext(hDC, hGLRC)
            Try
                Test()
            Finally
                ' This runs even when an assertion throws, so no context stays current into the
                ' next test; tests run one after another since parallel runs are disabled.
                Sys.swDestroyContext(hDC, hGLRC)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ContextCycleOnAWindow()
        Using Window As New Form
            Window.Show()
            Dim hDC As IntPtr = Sys.swGetDevice(Window.Handle)
            Assert.NotEqual(IntPtr.Zero, hDC)
            Assert.True(Sys.swChoosePixelFormat(hDC, True))
            Dim hGLRC As IntPtr = Sys.swCreateContext(hDC)
            Assert.NotEqual(IntPtr.Zero, hGLRC)
            Assert.True(Sys.swSetContext(hDC, hGLRC))
            Assert.Equal(hGLRC, Sys.swGetContext())
            Assert.True(Sys.swSwapBuffers(hDC))
            Assert.True(Sys.swDestroyContext(hDC, hGLRC))
            ' Destroying the current context also leaves no context current.
            Assert.Equal(IntPtr.Zero, Sys.swGetContext())
        End Using
    End Sub

    <Fact>
    Public Sub NoContextWithoutAPixelFormat()
        Using Window As New Form
            Window.Show()
            ' A null device gets no pixel format.
            Assert.False(Sys.swChoosePixelFormat(IntPtr.Zero, True))
            ' This window's device never had a pixel format chosen, so no context can be made on
            ' it.
            Assert.Equal(IntPtr.Zero, Sys.swCreateContext(Sys.swGetDevice(Window.Handle)))
        End Using
    End Sub

    <Fact>
    Public Sub CallsAndHelpersReachMesa()
        WithContext(Sub()
                        Assert.Contains("Mesa", GL.glwGetString(GL.GL_VERSION))
                        Assert.InRange(GL.glwGetInteger(GL.GL_MAX_LIGHTS), 8, 1024)
                        ' GL_TRUE is no capability, so glEnable records GL_INVALID_ENUM, the code
                        ' 0x500 checked next.
                        GL.glEnable(GL.GL_TRUE)
                        Dim Code As UInteger = GL.glGetError()
                        Assert.Equal(&H500UI, Code)
                        Assert.Equal("invalid enumerant", GLU.gluwErrorString(Code))
                        ' Reading the error cleared it, so the next read gives GL_NO_ERROR, which
                        ' is zero.
                        Assert.Equal(0UI, GL.glGetError())
                    End Sub)
    End Sub

    <Fact>
    Public Sub LightIsPositionalOrDirectional()
        Dim Position(3) As Single
        WithContext(Sub()
                        ' GL stores a light's position after transforming it by the modelview
                        ' matrix; the identity keeps it as given.
                        GL.glLoadIdentity()
                        ' The last argument picks w: True stores 1, a positional light, and False
                        ' stores 0, a directional one, as the two reads show.
                        GL.glwLight(GL.GL_LIGHT0, 1, 2, 3, 0, 0, 0, 0, 0, 0, 0, 0, 0, True)
                        glGetLightfv(GL.GL_LIGHT0, GL_POSITION, Position(0))
                        Assert.Equal(New Single() {1, 2, 3, 1}, Position)
                        GL.glwLight(GL.GL_LIGHT0, 1, 2, 3, 0, 0, 0, 0, 0, 0, 0, 0, 0, False)
                        glGetLightfv(GL.GL_LIGHT0, GL_POSITION, Position(0))
                        Assert.Equal(New Single() {1, 2, 3, 0}, Position)
                    End Sub)
    End Sub

End Class
