Imports VBGL
Module oglShapes

    'Trigonometric constants
    Public Const Sin30 As Double = 0.5
    Public Const Sin45 As Double = 0.7071067811865476
    Public Const Sin60 As Double = 0.8660254037844386
    Public Const Cos30 As Double = 0.8660254037844386
    Public Const Cos45 As Double = 0.7071067811865476
    Public Const Cos60 As Double = 0.5
    ''' <summary>
    ''' Multiply degrees by this to get radians; divide radians by it to get degrees.
    ''' </summary>
    Public Const DEG_2_RAD As Double = Math.PI / 180

    'Quadrics
    Public QuadObj As IntPtr = IntPtr.Zero  'Pointer to a quadric object.
    ''' <summary>
    ''' Shared by every quadric call, so changing it alters the tessellation of every sphere,
    ''' cylinder and disk drawn afterwards.
    ''' </summary>
    Public QuadricSlices As Integer = 15    'The number of subdivisions around the z axis
    Public QuadricStacks As Integer = 15    'The number of subdivisions along the z axis


    'Draw a cylinder with the given base and top radii, and height.
    Public Sub DrawCylinder(ByVal BaseRadius As Double, ByVal TopRadius As Double, ByVal Height As Double)
        ' QuadObj starts as IntPtr.Zero and must hold a quadric from gluNewQuadric before any of
        ' these draw routines run.
        GLU.gluCylinder(QuadObj, BaseRadius, TopRadius, Height, QuadricSlices, QuadricStacks)
    End Sub

    'Draw a disk with the given inner and outer radii.
    Public Sub DrawDisk(ByVal InnerRadius As Double, ByVal OuterRadius As Double)
        GLU.gluDisk(QuadObj, InnerRadius, OuterRadius, QuadricSlices, QuadricStacks)
    End Sub

    'Draw a partial disc from StartAngle going counter-clockwise SweepAngle degrees.
    Public Sub DrawPartialDisk(ByVal InnerRadius As Double, ByVal OuterRadius As Double, _
            ByVal StartAngle As Double, ByVal SweepAngle As Double)
        GLU.gluPartialDisk(QuadObj, InnerRadius, OuterRadius, QuadricSlices, QuadricStacks, StartAngle, SweepAngle)
    End Sub

    'Draw a sphere with the given radius.
    Public Sub DrawSphere(ByVal Radius As Double)
        GLU.gluSphere(QuadObj, Radius, QuadricSlices, QuadricStacks)
    End Sub

    'Draw the field.
    Public Sub DrawField()
        GL.glPushAttrib(GL.GL_ALL_ATTRIB_BITS)

        ' glPushAttrib does not save the modelview matrix, so the translation below needs its own
        ' push and pop.
        GL.glPushMatrix()
        GL.glDisable(GL.GL_LIGHTING)    'Disable lighting. The field is unlit.
        GL.glDisable(GL.GL_TEXTURE_2D)  'Disable texturing. The field has no texture applied.
        GL.glTranslated(0, 0, -1)       'Move the field slightly away from the camera.

        'Draw the field borders.
        GL.glBegin(GL.GL_QUADS)
        ' Each border quad fades from transparent black at the outer edge (x = 0 or 1) to the
        ' border colour at the inner edge, FieldBordersSize in from it. The field spans 0 to 1 on
        ' both axes.
        GL.glColor4d(0, 0, 0, 0)
        GL.glVertex2d(0, 1)
        GL.glVertex2d(0, 0)

        GL.glColor4d(FieldBordersColorR, FieldBordersColorG, FieldBordersColorB, 1)
        GL.glVertex2d(FieldBordersSize, 0)
        GL.glVertex2d(FieldBordersSize, 1)

        GL.glVertex2d(1 - FieldBordersSize, 1)
        GL.glVertex2d(1 - FieldBordersSize, 0)

        GL.glColor4d(0, 0, 0, 0)
        GL.glVertex2d(1, 0)
        GL.glVertex2d(1, 1)
        GL.glEnd()

        GL.glPopMatrix()
        GL.glPopAttrib()
    End Sub

    'Draw a specified brick.
    Public Sub DrawBrick(ByVal Brick As BrickType)
        ' Both the inset of the front face and its height above the base. The bevel rises
        ' BrickDiag over a run of BrickDiag, so the side faces sit at exactly 45 degrees, which is
        ' why their normals use Cos45. Example: height 0.05 and depth 0.1 give 0.005.
        Dim BrickDiag As Double = LevelBricksHeight * LevelBricksDepth
        ' Texture inset of the front face as a fraction of the brick height, used on both axes.
        ' With the numbers above: 0.005 / 0.7071 / 0.05 is about 0.141.
        Dim TexCoord As Double = (BrickDiag / Cos45) / LevelBricksHeight

        ' No texture is bound here; the texture the caller bound is applied with the brick
        ' material.
        GL.glPushAttrib(GL.GL_ALL_ATTRIB_BITS)

        'Apply the brick color, and desired lighting.
        GL.glwMaterial(Brick.ColorR, Brick.ColorG, Brick.ColorB, Brick.ColorR, Brick.ColorG, Brick.ColorB, _
                        1, 1, 1, LevelBricksShininess, Brick.ColorA)

        'Draw the front of the brick.
        GL.glBegin(GL.GL_QUADS)
        GL.glNormal3d(0, 0, 1)
        GL.glTexCoord2d(TexCoord, TexCoord)
        ' The front face keeps a positive size only while 2 * BrickDiag stays below both
        ' LevelBricksHeight and LevelBricksWidth.
        GL.glVertex3d(BrickDiag, BrickDiag, BrickDiag)

        GL.glTexCoord2d(1 - TexCoord, TexCoord)
        GL.glVertex3d(LevelBricksWidth - BrickDiag, BrickDiag, BrickDiag)

        GL.glTexCoord2d(1 - TexCoord, 1 - TexCoord)
        GL.glVertex3d(LevelBricksWidth - BrickDiag, LevelBricksHeight - BrickDiag, BrickDiag)

        GL.glTexCoord2d(TexCoord, 1 - TexCoord)
        GL.glVertex3d(BrickDiag, LevelBricksHeight - BrickDiag, BrickDiag)


        'Draw the top part of the brick.
        GL.glNormal3d(0, Cos45, Cos45)
        GL.glTexCoord2d(TexCoord, 1 - TexCoord)
        GL.glVertex3d(BrickDiag, LevelBricksHeight - BrickDiag, BrickDiag)

        GL.glTexCoord2d(1 - TexCoord, 1 - TexCoord)
        GL.glVertex3d(LevelBricksWidth - BrickDiag, LevelBricksHeight - BrickDiag, BrickDiag)

        GL.glTexCoord2d(1, 1)
        GL.glVertex3d(LevelBricksWidth, LevelBricksHeight, 0)

        GL.glTexCoord2d(0, 1)
        GL.glVertex3d(0, LevelBricksHeight, 0)


        'Draw the left part of the brick.
        GL.glNormal3d(-Cos45, 0, Cos45)
        GL.glTexCoord2d(0, 0)
        GL.glVertex3d(0, 0, 0)

        GL.glTexCoord2d(TexCoord, TexCoord)
        GL.glVertex3d(BrickDiag, BrickDiag, BrickDiag)

        GL.glTexCoord2d(TexCoord, 1 - TexCoord)
        GL.glVertex3d(BrickDiag, LevelBricksHeight - BrickDiag, BrickDiag)

        GL.glTexCoord2d(0, 1)
        GL.glVertex3d(0, LevelBricksHeight, 0)


        'Draw the bottom part of the brick.
        GL.glNormal3d(0, -Cos45, Cos45)
        GL.glTexCoord2d(0, 0)
        GL.glVertex3d(0, 0, 0)

        GL.glTexCoord2d(1, 0)
        GL.glVertex3d(LevelBricksWidth, 0, 0)

        GL.glTexCoord2d(1 - TexCoord, TexCoord)
        GL.glVertex3d(LevelBricksWidth - BrickDiag, BrickDiag, BrickDiag)

        GL.glTexCoord2d(TexCoord, TexCoord)
        GL.glVertex3d(BrickDiag, BrickDiag, BrickDiag)


        'Draw the right part of the brick.
        GL.glNormal3d(Cos45, 0, Cos45)
        GL.glTexCoord2d(1 - TexCoord, TexCoord)
        GL.glVertex3d(LevelBricksWidth - BrickDiag, BrickDiag, BrickDiag)

        GL.glTexCoord2d(1, 0)
        GL.glVertex3d(LevelBricksWidth, 0, 0)

        GL.glTexCoord2d(1, 1)
        GL.glVertex3d(LevelBricksWidth, LevelBricksHeight, 0)

        GL.glTexCoord2d(1 - TexCoord, 1 - TexCoord)
        GL.glVertex3d(LevelBricksWidth - BrickDiag, LevelBricksHeight - BrickDiag, BrickDiag)

        GL.glEnd()


        GL.glPopAttrib()
    End Sub

    'Draw the ball of the game.
    Public Sub DrawBall()
        GL.glPushAttrib(GL.GL_ALL_ATTRIB_BITS)

        'Apply lighting and coloring.
        GL.glwMaterial(BallColorR, BallColorG, BallColorB, BallColorR, BallColorG, BallColorB, _
                        1, 1, 1, BallShininess, BallColorA)

        ' Raises the ball above the field at z = -1 and above the brick fronts, which sit no
        ' higher than z = BrickDiag.
        GL.glTranslated(0, 0, 1.5)

        ' BallSize is used as the sphere radius.
        DrawSphere(BallSize)    'Draw a simple sphere.

        GL.glPopAttrib()
    End Sub

    'Draw the bouncer.
    Public Sub DrawBouncer()
        GL.glPushAttrib(GL.GL_ALL_ATTRIB_BITS)

        'Apply lighting and coloring.
        GL.glwMaterial(BouncerColorR, BouncerColorG, BouncerColorB, BouncerColorR, BouncerColorG, BouncerColorB, _
                        1, 1, 1, BouncerShininess, BouncerColorA)

        'Move the bouncer towards the camera.
        GL.glTranslated(0, 0, 1.5)

        DrawSphere(BouncerSize) 'Draw a simple sphere

        GL.glPopAttrib()
    End Sub

End Module
