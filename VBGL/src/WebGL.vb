'**********************************************************
'
' Draws a demo OGL scene as User Control.
' This OCX has 3 states:
' OGLStatus=0:  OGL not configured (Click to create ctx & demo)
' OGLStatus=1:  OGL ready, not running (Click to run OGL)
' OGLStatus=3:  OGL ready&running
'
'**********************************************************

Imports VBGL.GL, VBGL.GLU

<ComClass("F0BA83D1-48EE-4f91-ACAC-1AB479A55CE0", "B547063C-EEB2-459d-ACF7-C71374EACD99", "961F155A-E890-49cf-8362-FD7806F0222A")>
Partial Public Class WebGL

    '*******************************************************
    ' Constructor
    '*******************************************************

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    '*******************************************************
    ' Methods, External Callable
    '*******************************************************

    ' RunOpenGL:  This routine sets the size and runs the OGL
    Public Sub RunOpenGL()
        ' Test OGL status (abort if not ready)
        If (OGLStatus <> 1) Then Exit Sub
        ' Set the current size
        SizeX = Me.Width
        ' Both sizes are stored before ResetView, which reads them.
        SizeY = Me.Height
        ' Reset the view for current size
        ResetView()
        ' Finally, run OGL
        MainLoop()
    End Sub

    '*******************************************************
    ' Methods, Internal
    '*******************************************************

    Private Sub WebGL_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseClick
        ' States 0, 1 and 3 each respond to a click. Any other state ignores it.
        Select Case OGLStatus
            Case 0
                LoadOpenGL()
                ' A freshly loaded scene starts at 0 degrees.
                Rotation = 0.0
            Case 1
                RunOpenGL()
            Case 3
                UnloadOpenGL()

        End Select
    End Sub

    Private Sub WebGL_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged
        ' Set the current size
        SizeX = Me.Width
        SizeY = Me.Height
        ' Reset the view IF the ctx is configured
        If (OGLStatus = 2) Or (OGLStatus = 3) Then
            ' GL calls need a configured context, so other states only record the size.
            ResetView()
        End If
    End Sub

    '*******************************************************
    ' Routine:  ResetView (called when control is resized)
    '*******************************************************

    Private Sub ResetView()
        glViewport(0, 0, SizeX, SizeY)   ' Reset The Current Viewport

        glMatrixMode(GL_PROJECTION)     ' Select The Projection Matrix
        ' The identity is loaded first because gluPerspective multiplies onto the current matrix.
        ' The field of view is 55 degrees. VB's / always gives a Double, so 400 by 300 gives an
        ' aspect of 1.333. Near is 1 and far is 1000.
        glLoadIdentity()      ' Reset The Projection Matrix

        ' Calculate The Aspect Ratio Of The Window
        gluPerspective(45.0 + 10, SizeX / SizeY, 1.0, 1000.0)
        ' Modelview is left selected, because ReDraw loads its identity into whichever matrix is
        ' current.
        glMatrixMode(GL_MODELVIEW)      ' Select The Modelview Matrix
    End Sub

    '*******************************************************
    ' Routine:  OnOGLLoad (sets the initial OGL states)
    '*******************************************************

    Private Sub OnOGLLoad()
        glClearColor(0.0F, 0.0F, 0.0F, 0.0F)     ' Black background
        glShadeModel(GL_SMOOTH)                  ' Smooth shading

        ' Blending
        glEnable(GL_BLEND)
        ' result = src * alpha + dst * (1 - alpha). With alpha 0.8, the result is 80% new colour
        ' and 20% existing.
        glBlendFunc(GL_SRC_ALPHA, GL_ONE_MINUS_SRC_ALPHA)

        ' Lighting
        glEnable(GL_LIGHTING)
        ' Specular highlights are computed from the eye position rather than from an infinitely
        ' distant viewer.
        glLightModeli(GL_LIGHT_MODEL_LOCAL_VIEWER, GL_TRUE)
        ' One-sided lighting. With back faces culled below, back-face lighting would not be seen
        ' anyway.
        glLightModeli(GL_LIGHT_MODEL_TWO_SIDE, GL_FALSE)

        ' Antialiasing
        glEnable(GL_POINT_SMOOTH)
        glEnable(GL_LINE_SMOOTH)
        glEnable(GL_POLYGON_SMOOTH)
        glHint(GL_PERSPECTIVE_CORRECTION_HINT, GL_NICEST)
        glHint(GL_POINT_SMOOTH_HINT, GL_NICEST)
        glHint(GL_LINE_SMOOTH_HINT, GL_NICEST)

        ' Depth buffer
        glEnable(GL_DEPTH_TEST)
        ' LEQUAL, together with a clear depth of 1.0, lets fragments lying exactly on the far
        ' plane still pass.
        glDepthFunc(GL_LEQUAL)
        glClearDepth(1.0)

        ' Textures
        glEnable(GL_TEXTURE_2D)

        ' Face culling
        glEnable(GL_CULL_FACE)
        ' Front faces are counter-clockwise. The triangle in ReDraw winds counter-clockwise facing
        ' +z, matching its normal.
        glFrontFace(GL_CCW)
        glCullFace(GL_BACK)
    End Sub

    '*******************************************************
    ' Routine:  DisplayInfo (shows the driver information)
    '*******************************************************

    Private Sub DisplayInfo()
        Dim Info As String

        Info = "Vendor: " & glwGetString(GL_VENDOR) & _
               vbCrLf & "Renderer: " & glwGetString(GL_RENDERER) & _
               vbCrLf & "Version: " & glwGetString(GL_VERSION) & _
               vbCrLf & "Extensions: " & glwGetString(GL_EXTENSIONS)
        ' Driver strings come first, and the numeric limits follow in a second box.
        MsgBox(Info)

        Info = "Max. Lights: " & glwGetInteger(GL_MAX_LIGHTS).ToString() & _
               vbCrLf & "Max. Modelview Matrix Stack Depth: " & glwGetInteger(GL_MAX_MODELVIEW_STACK_DEPTH).ToString() & _
               vbCrLf & "Max. Projection Matrix Stack Depth: " & glwGetInteger(GL_MAX_PROJECTION_STACK_DEPTH).ToString() & _
               vbCrLf & "Max. Texture Matrix Stack Depth: " & glwGetInteger(GL_MAX_TEXTURE_STACK_DEPTH).ToString() & _
               vbCrLf & "Max. PixelMap Table: " & glwGetInteger(GL_MAX_PIXEL_MAP_TABLE).ToString()
        MsgBox(Info)
    End Sub

    '*******************************************************
    ' Routine:  PreDraw (sets up the lights)
    '*******************************************************

    Private Sub PreDraw()
        ' Global ambient light
        Dim Ambient() As Single = {0.1F, 0.1F, 0.1F, 1.0F}
        glLightModelfv(GL_LIGHT_MODEL_AMBIENT, Ambient(0))

        ' Light 0
        glEnable(GL_LIGHT0)
        glwLight(GL_LIGHT0, 10.0F, 10.0F, 0.0F, 0.3F, 0.3F, 0.3F, 0.4F, 0.4F, 0.4F, 0.6F, 0.6F, 0.6F, True)

        ' Light 1
        glEnable(GL_LIGHT1)
        glwLight(GL_LIGHT1, -10.0F, -10.0F, 0.0F, 0.1F, 0.1F, 0.1F, 0.6F, 0.6F, 0.6F, 0.8F, 0.8F, 0.8F, True)
    End Sub

    '*******************************************************
    ' Routine:  ReDraw (draws one frame of the scene)
    '*******************************************************

    Private Sub ReDraw()
        glClear(GL_COLOR_BUFFER_BIT Or GL_DEPTH_BUFFER_BIT)
        ' Resetting modelview each frame stops transforms from accumulating.
        glLoadIdentity()

        glPushMatrix()
        ' Ten units back keeps the triangle between the near plane (1) and far plane (1000).
        glTranslated(0.0, 0.0, -10.0)

        ' Advance the rotation
        Rotation += 1
        ' The angle steps one degree per frame and wraps: 361 becomes 1.
        If Rotation > 360.0 Then Rotation -= 360.0
        glRotated(Rotation, 0.0, 1.0, 0.0)

        ' Draw the triangle
        glwMaterial(0.1F, 0.1F, 0.8F, 0.05F, 0.05F, 1.0F, 0.8F, 0.8F, 0.8F, 80.0F, 1.0F)
        ' Once the rotation turns the +z face away from the viewer, back-face culling hides the
        ' triangle for half of each turn.
        glBegin(GL_TRIANGLES)
        glNormal3d(0.0, 0.0, 1.0)
        glVertex3d(1.0, -1.0, 0.0)
        glVertex3d(0.0, 1.0, 0.0)
        glVertex3d(-1.0, -1.0, 0.0)
        glEnd()

        ' This pops the matrix pushed above, keeping the stack depth unchanged across frames.
        glPopMatrix()
    End Sub

End Class
