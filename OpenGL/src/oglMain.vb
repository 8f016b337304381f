' Owns the OpenGL context and the frame loop, and tracks them with a status. The form's Load calls
' LoadOpenGL, which creates the context and loads GL state, textures and lists. Shown calls
' RunOpenGL, whose MainLoop runs until UnloadOpenGL, called from FormClosing, sets the status to
' 0. Activation and deactivation switch between 2 and 3 and start or stop the FPS and game timers.
' Most public methods check the status first, so a call made in the wrong state does nothing.
Option Explicit On
Option Strict On

Friend Module oglMain
    'oglStatus = 0   unloaded
    'oglStatus = 1   loaded but not shown
    'oglStatus = 2   running but inactive
    'oglStatus = 3   running and active
    Private oglStatus As Byte = 0
    ''' <summary>
    ''' The status is read-only from outside, so it changes only through this module's methods.
    ''' </summary>
    Public ReadOnly Property OpenGLStatus() As Byte
        Get
            Return oglStatus
        End Get
    End Property

    'Public Constants (mostly replaceable)
    Public Const FRUSTUM_NEAR As Double = 1
    Public Const FRUSTUM_FAR As Double = 500
    ''' <summary>
    ''' Depth range of the orthographic projection, in front of and behind the z = 0 plane that
    ''' everything is drawn on.
    ''' </summary>
    Public Const ORTHO_NEAR As Double = -5
    Public Const ORTHO_FAR As Double = 5
    ''' <summary>
    ''' Passed to the pixel-format choice; MainLoop swaps the buffers after every drawn frame.
    ''' </summary>
    Public oglDoubleBuffered As Boolean = True

    'Private Constants (not replaceable)
    Private hDC As IntPtr
    ''' <summary>
    ''' The rendering context is made current on the window's device handle at load and destroyed at
    ''' unload.
    ''' </summary>
    Private hGLRC As IntPtr
    Private SizeX As Integer
    Private SizeY As Integer


    'Public Sub
    Public Sub LoadOpenGL()
        If oglStatus = 0 Then
            hDC = VBGL.Sys.swGetDevice(mdlLoader.MainForm.Handle)
            VBGL.Sys.swChoosePixelFormat(hDC, oglDoubleBuffered)
            hGLRC = VBGL.Sys.swCreateContext(hDC)
            ' The context must be current before oglOnLoad issues any GL calls.
            VBGL.Sys.swSetContext(hDC, hGLRC)

            oglOnLoad()

            oglStatus = 1
        End If
    End Sub

    Public Sub RunOpenGL()
        If oglStatus = 1 Then
            LoadSizes()
            ResetView()

            mdlLoader.MainForm.Show()
            ' MainLoop returns only after unload, so the Shown handler stays inside it for the
            ' whole run while DoEvents keeps the form responsive.
            MainLoop()
        End If
    End Sub

    Public Sub ContextChanged()
        LoadSizes()
        ' The sizes are updated even before the loop runs; until the status reaches 2, RunOpenGL
        ' sets the viewport instead.
        If oglStatus = 2 Or oglStatus = 3 Then ResetView()
    End Sub

    Public Sub ActivateOpenGL()
        If oglStatus = 2 Then
            oglStatus = 3

            ' Restarting the counters keeps paused time out of the FPS average and out of the
            ' ball's moves.
            SetCounterActive(FPS, True)
            SetCounterActive(Timer, True)
        End If
    End Sub

    Public Sub DeactivateOpenGL()
        If oglStatus = 3 Then
            oglStatus = 2

            SetCounterActive(FPS, False)
            SetCounterActive(Timer, False)
        End If
    End Sub

    Public Sub UnloadOpenGL()
        If oglStatus > 0 Then
            oglStatus = 0

            ' The status drops first because UnloadOpenGL runs inside the loop's DoEvents; on
            ' return the loop finds 0, draws nothing with the destroyed context and exits.
            VBGL.Sys.swDestroyContext(hDC, hGLRC)
        End If
    End Sub

    'Private Sub
    ''' <summary>
    ''' The frame loop. It starts the game at its title screen and ends when UnloadOpenGL drops the
    ''' status to 0. Paused (status 2), it keeps the messages going and moves and draws nothing.
    ''' </summary>
    Private Sub MainLoop()
        ' Entering at status 2 lets ActivateOpenGL make the switch to 3, so the first run takes
        ' the same path as any later activation.
        oglStatus = 2
        ActivateOpenGL()
        GameInit()

        Do While oglStatus > 0
            Application.DoEvents()

            If oglStatus = 3 Then
                ' TimeFrame runs first so GameFrame moves by this frame's elapsed time; the light
                ' is set before drawing, and the buffers are swapped last.
                TimeFrame()
                GameFrame()
                PreDraw()
                ReDraw()
                VBGL.Sys.swSwapBuffers(hDC)
            End If
        Loop
    End Sub

    Private Sub LoadSizes()
        ' A missing or disposed form leaves the last sizes in place.
        If Not (mdlLoader.MainForm Is Nothing OrElse mdlLoader.MainForm.IsDisposed) Then
            SizeX = mdlLoader.MainForm.ClientRectangle.Width
            SizeY = mdlLoader.MainForm.ClientRectangle.Height
        End If
    End Sub

    Private Sub ResetView()
        VBGL.GL.glViewport(0, 0, SizeX, SizeY)
        VBGL.GL.glMatrixMode(VBGL.GL.GL_PROJECTION)

        VBGL.GL.glLoadIdentity()
        ' Maps 0 to 1 on both axes onto the whole viewport, so game positions are fractions of the
        ' window whatever its size in pixels.
        VBGL.GL.glOrtho(0, 1, 0, 1, ORTHO_NEAR, ORTHO_FAR)
        VBGL.GL.glMatrixMode(VBGL.GL.GL_MODELVIEW)
    End Sub

    Private Sub oglOnLoad()
        VBGL.GL.glClearColor(0.0F, 0.0F, 0.0F, 0.0F)
        VBGL.GL.glShadeModel(VBGL.GL.GL_SMOOTH)

        VBGL.GL.glEnable(VBGL.GL.GL_BLEND)
        VBGL.GL.glBlendFunc(VBGL.GL.GL_SRC_ALPHA, VBGL.GL.GL_ONE_MINUS_SRC_ALPHA)

        VBGL.GL.glEnable(VBGL.GL.GL_LIGHTING)
        VBGL.GL.glLightModeli(VBGL.GL.GL_LIGHT_MODEL_LOCAL_VIEWER, VBGL.GL.GL_TRUE)
        VBGL.GL.glLightModeli(VBGL.GL.GL_LIGHT_MODEL_TWO_SIDE, VBGL.GL.GL_FALSE)

        VBGL.GL.glEnable(VBGL.GL.GL_POINT_SMOOTH)
        VBGL.GL.glEnable(VBGL.GL.GL_LINE_SMOOTH)
        VBGL.GL.glEnable(VBGL.GL.GL_POLYGON_SMOOTH)

        VBGL.GL.glHint(VBGL.GL.GL_PERSPECTIVE_CORRECTION_HINT, VBGL.GL.GL_NICEST)
        VBGL.GL.glHint(VBGL.GL.GL_POINT_SMOOTH_HINT, VBGL.GL.GL_NICEST)
        VBGL.GL.glHint(VBGL.GL.GL_LINE_SMOOTH_HINT, VBGL.GL.GL_NICEST)

        VBGL.GL.glEnable(VBGL.GL.GL_DEPTH_TEST)
        VBGL.GL.glDepthFunc(VBGL.GL.GL_LEQUAL)
        VBGL.GL.glClearDepth(1.0)

        VBGL.GL.glEnable(VBGL.GL.GL_TEXTURE_2D)
        ' Culling drops faces that appear clockwise, so every quad must be drawn
        ' counter-clockwise.
        VBGL.GL.glEnable(VBGL.GL.GL_CULL_FACE)
        VBGL.GL.glFrontFace(VBGL.GL.GL_CCW)
        VBGL.GL.glCullFace(VBGL.GL.GL_BACK)

        ' Textures load before the display lists, because the lists bind texture names when they
        ' are compiled.
        LoadTextures()
        LoadDisplayLists()
    End Sub

    ''' <summary>
    ''' Shows the driver's vendor, renderer, version and extensions, then several implementation
    ''' limits, in two message boxes.
    ''' </summary>
    Private Sub DisplayInfo()
        Dim Info As String

        Info = "Vendor: " & VBGL.GL.glwGetString(VBGL.GL.GL_VENDOR) & _
         vbCrLf & "Renderer: " & VBGL.GL.glwGetString(VBGL.GL.GL_RENDERER) & _
         vbCrLf & "Version: " & VBGL.GL.glwGetString(VBGL.GL.GL_VERSION) & _
         vbCrLf & "Extensions: " & VBGL.GL.glwGetString(VBGL.GL.GL_EXTENSIONS)
        MessageBox.Show(Info)

        Info = "Max. Lights: " & VBGL.GL.glwGetInteger(VBGL.GL.GL_MAX_LIGHTS).ToString & _
         vbCrLf & "Max. Modelview Matrix Stack Depth: " & VBGL.GL.glwGetInteger(VBGL.GL.GL_MAX_MODELVIEW_STACK_DEPTH).ToString & _
         vbCrLf & "Max. Projection Matrix Stack Depth: " & VBGL.GL.glwGetInteger(VBGL.GL.GL_MAX_PROJECTION_STACK_DEPTH).ToString & _
         vbCrLf & "Max. Texture Matrix Stack Depth: " & VBGL.GL.glwGetInteger(VBGL.GL.GL_MAX_TEXTURE_STACK_DEPTH).ToString & _
         vbCrLf & "Max. PixelMap Table: " & VBGL.GL.glwGetInteger(VBGL.GL.GL_MAX_PIXEL_MAP_TABLE).ToString
        MessageBox.Show(Info)
    End Sub
End Module
