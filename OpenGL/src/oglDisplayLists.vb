' Compiles the OpenGL display lists that the drawing code calls and keeps their names in MyLists.
' Slot 0 resets the modelview matrix, 1 draws the field, 2 draws the ball with texture 0 and 3
' draws the bouncer with texture 1; brick types follow from ListsBricksStart. LoadDisplayLists
' runs once at load, after the textures, and LoadLevelLists runs on each level load.
Option Explicit On
Option Strict On

Friend Module oglDisplayLists
    Public oglDisplayListsCount As Integer = 4
    Public MyLists(oglDisplayListsCount - 1) As UInteger
    Public ListsBricksStart As Integer = 4

    Public Sub LoadDisplayLists()
        ' Deletes slots 0 to 3 first, so calling this again replaces those lists.
        ClearLists(ListsBricksStart - 1)

        oglShapes.QuadObj = VBGL.GLU.gluNewQuadric()


        MyLists(0) = VBGL.GL.glGenLists(1)
        VBGL.GL.glNewList(MyLists(0), VBGL.GL.GL_COMPILE)
        VBGL.GL.glLoadIdentity()
        VBGL.GL.glTranslated(0, 0, 0)

        VBGL.GL.glEndList()


        MyLists(1) = VBGL.GL.glGenLists(1)
        VBGL.GL.glNewList(MyLists(1), VBGL.GL.GL_COMPILE)

        oglShapes.DrawField()

        VBGL.GL.glEndList()


        VBGL.GLU.gluwSetQuadric(oglShapes.QuadObj, VBGL.GLU.GLU_SMOOTH, True, _
         VBGL.GLU.GLU_OUTSIDE, VBGL.GLU.GLU_FILL)


        MyLists(2) = VBGL.GL.glGenLists(1)
        VBGL.GL.glNewList(MyLists(2), VBGL.GL.GL_COMPILE)

        ' The bind is compiled into the list, so calling the list also selects the ball's texture;
        ' that texture must already exist when this runs.
        VBGL.GL.glBindTexture(VBGL.GL.GL_TEXTURE_2D, oglTextures.MyTextures(0))

        oglShapes.DrawBall()

        VBGL.GL.glEndList()


        MyLists(3) = VBGL.GL.glGenLists(1)
        VBGL.GL.glNewList(MyLists(3), VBGL.GL.GL_COMPILE)

        VBGL.GL.glBindTexture(VBGL.GL.GL_TEXTURE_2D, oglTextures.MyTextures(1))

        oglShapes.DrawBouncer()

        VBGL.GL.glEndList()


        ' The lists keep the commands the quadric issued while they were compiled, so the quadric
        ' can be freed here.
        VBGL.GLU.gluDeleteQuadric(oglShapes.QuadObj)
    End Sub

    Public Sub LoadLevelLists()
        ' Deletes the brick slots from ListsBricksStart to the old upper bound before they are
        ' regenerated.
        ClearLists(UBound(MyLists), ListsBricksStart)

        ' Resizes the array to one slot per brick type while keeping slots 0 to 3; with 3 types it
        ' runs from 0 to 6.
        ReDim Preserve MyLists(oglDisplayListsCount - 1 + mdlFiles.LevelBrickTypesCount)

        oglShapes.QuadObj = VBGL.GLU.gluNewQuadric()


        For i As Integer = 1 To mdlFiles.LevelBrickTypesCount
            ' Brick type i, counted from 1, goes to slot ListsBricksStart - 1 + i, which is where
            ' DrawGamePlay looks for it as ListsBricksStart + TypeIndex - 1.
            MyLists(ListsBricksStart - 1 + i) = VBGL.GL.glGenLists(1)
            VBGL.GL.glNewList(MyLists(ListsBricksStart - 1 + i), VBGL.GL.GL_COMPILE)

            VBGL.GLU.gluwSetQuadric(oglShapes.QuadObj, VBGL.GLU.GLU_SMOOTH, True, _
             VBGL.GLU.GLU_OUTSIDE, VBGL.GLU.GLU_FILL)

            oglShapes.DrawBrick(mdlFiles.LevelBricks(i - 1))

            VBGL.GL.glEndList()
        Next


        VBGL.GLU.gluDeleteQuadric(oglShapes.QuadObj)
    End Sub

    ''' <summary>
    ''' Both bounds are inclusive; a start past the end deletes nothing, as happens on the first
    ''' level load.
    ''' </summary>
    Private Sub ClearLists(ByVal GoUntil As Integer, Optional ByVal StartFrom As Integer = 0)
        For i As Integer = StartFrom To GoUntil
            VBGL.GL.glDeleteLists(MyLists(i), 1)
        Next i
    End Sub
End Module
