' Draws one frame in the unit square set up by ResetView, choosing a screen from GameStatus. The
' title screen uses textures 2 and 3. Play draws the field, standing bricks, ball and bouncer from
' display lists. Game over shows a win or loss banner, the score and texture 6. Flat screens go
' through DrawInfoQuad and DrawNumber, which turn lighting off for their quads and restore it
' afterwards.
Option Explicit On
Option Strict On

Friend Module oglDraw

    Public Sub PreDraw()
        Dim LightAmbient() As Single = New Single(3) {}

        ' A dim grey ambient light at full alpha, set again every frame before ReDraw.
        LightAmbient(0) = 0.1F
        LightAmbient(1) = 0.1F
        LightAmbient(2) = 0.1F
        LightAmbient(3) = 1.0F

        VBGL.GL.glLightModelfv(VBGL.GL.GL_LIGHT_MODEL_AMBIENT, LightAmbient(0))

        VBGL.GL.glwLight(VBGL.GL.GL_LIGHT0, 0.5F, -0.5F, 1.0F, 0.3F, 0.3F, 0.3F, 0.4F, 0.4F, 0.4F, 0.6F, 0.6F, 0.6F, False)
        VBGL.GL.glEnable(VBGL.GL.GL_LIGHT0)
    End Sub


    Public Sub ReDraw()
        ' Any other status, such as 0, leaves just the cleared buffers.
        VBGL.GL.glClear(VBGL.GL.GL_COLOR_BUFFER_BIT Or VBGL.GL.GL_DEPTH_BUFFER_BIT)

        Select Case GameStatus
            Case 1
                DrawMainScreen()
            Case 2
                DrawGamePlay()
            Case 3
                DrawGameOver()
        End Select
    End Sub

    Private Sub DrawMainScreen()
        ' Flat screens reset the modelview matrix themselves; the play screen does it through
        ' display list 0.
        VBGL.GL.glLoadIdentity()

        VBGL.GL.glBindTexture(VBGL.GL.GL_TEXTURE_2D, MyTextures(2))
        DrawInfoQuad(0.1, 0.5, 0.8, 0.4)


        VBGL.GL.glBindTexture(VBGL.GL.GL_TEXTURE_2D, MyTextures(3))
        DrawInfoQuad(0.2, 0.1, 0.6, 0.3)
    End Sub

    ''' <summary>
    ''' Bricks fill the width between the side offsets and the borders and rows run down from the
    ''' top offset, as CollisionBallBrick places them. A brick's type list and texture are 1-based.
    ''' </summary>
    Private Sub DrawGamePlay()
        ' List 0 loads the identity, clearing the previous frame's translations before anything is
        ' placed.
        VBGL.GL.glCallList(MyLists(0))
        VBGL.GL.glCallList(MyLists(1))

        For Row As Integer = 0 To mdlFiles.LevelRowsCount - 1
            For Col As Integer = 0 To mdlFiles.LevelBricksInRow - 1
                ' A type with no hits to destroy is an empty cell.
                If mdlFiles.Level(Row, Col).HitsToDestroy > 0 Then
                    ' Each push and pop pair keeps one brick's translation from carrying over to
                    ' the next brick.
                    VBGL.GL.glPushMatrix()
                    ' Moves to the brick's lower-left corner. With a top offset of 0.1 and a
                    ' height of 0.05, row 0 starts at 0.85, half a brick below the centre of 0.875
                    ' that CollisionBallBrick uses.
                    VBGL.GL.glTranslated(mdlFiles.FieldOffsetsSide + mdlFiles.FieldBordersSize + Col * mdlFiles.LevelBricksWidth, _
                     1 - mdlFiles.FieldOffsetsTop - (Row + 1) * mdlFiles.LevelBricksHeight, 0)
                    VBGL.GL.glBindTexture(VBGL.GL.GL_TEXTURE_2D, MyTextures(TexturesBricksStart + mdlFiles.Level(Row, Col).Texture - 1))
                    VBGL.GL.glCallList(MyLists(ListsBricksStart + mdlFiles.Level(Row, Col).TypeIndex - 1))
                    VBGL.GL.glPopMatrix()
                End If
            Next
        Next

        VBGL.GL.glPushMatrix()
        VBGL.GL.glTranslated(BallPosX, BallPosY, 0)
        VBGL.GL.glCallList(MyLists(2))
        VBGL.GL.glPopMatrix()

        VBGL.GL.glPushMatrix()
        VBGL.GL.glTranslated(BouncerPosX, mdlFiles.FieldOffsetsBouncer, 0)
        VBGL.GL.glCallList(MyLists(3))
        VBGL.GL.glPopMatrix()
    End Sub

    Private Sub DrawGameOver()
        Dim Digits As Integer

        VBGL.GL.glLoadIdentity()

        If GameLost Then
            ' Texture 5 is shown for a loss and texture 4 for a win.
            VBGL.GL.glBindTexture(VBGL.GL.GL_TEXTURE_2D, MyTextures(5))
        Else
            VBGL.GL.glBindTexture(VBGL.GL.GL_TEXTURE_2D, MyTextures(4))
        End If
        DrawInfoQuad(0.1, 0.6, 0.8, 0.3)


        VBGL.GL.glBindTexture(VBGL.GL.GL_TEXTURE_2D, MyTextures(7))
        ' Each digit gets 0.1 of the width and the group is centred on 0.5, so a four-digit score
        ' spans 0.3 to 0.7.
        Digits = Len(GamePoints.ToString.Trim)
        DrawNumber(GamePoints, 0.5 - Digits * 0.1 / 2, 0.35, Digits * 0.1, 0.2)


        VBGL.GL.glBindTexture(VBGL.GL.GL_TEXTURE_2D, MyTextures(6))
        DrawInfoQuad(0.3, 0.1, 0.4, 0.2)
    End Sub

    ''' <summary>
    ''' Pushing all attributes lets lighting be switched off for a flat, unshaded quad and then
    ''' restored. The corners go counter-clockwise, the front-face order set in oglOnLoad, so
    ''' back-face culling keeps the quad.
    ''' </summary>
    Private Sub DrawInfoQuad(ByVal PosX As Double, ByVal PosY As Double, ByVal QuadWidth As Double, ByVal QuadHeigth As Double)
        VBGL.GL.glPushAttrib(VBGL.GL.GL_ALL_ATTRIB_BITS)

        VBGL.GL.glDisable(VBGL.GL.GL_LIGHTING)

        VBGL.GL.glBegin(VBGL.GL.GL_QUADS)
            VBGL.GL.glTexCoord2d(0, 0)
            VBGL.GL.glVertex3d(PosX, PosY, 0)

            VBGL.GL.glTexCoord2d(1, 0)
            VBGL.GL.glVertex3d(PosX + QuadWidth, PosY, 0)

            VBGL.GL.glTexCoord2d(1, 1)
            VBGL.GL.glVertex3d(PosX + QuadWidth, PosY + QuadHeigth, 0)

            VBGL.GL.glTexCoord2d(0, 1)
            VBGL.GL.glVertex3d(PosX, PosY + QuadHeigth, 0)
        VBGL.GL.glEnd()

        VBGL.GL.glPopAttrib()
    End Sub

    ''' <summary>
    ''' Draws one quad per decimal digit, each QuadWidth / Digits wide, from a texture holding the
    ''' ten digits side by side. Digit d takes u from d/10 to (d+1)/10, so the digit 3 uses 0.3 to
    ''' 0.4. All the quads share one glBegin block.
    ''' </summary>
    Private Sub DrawNumber(ByVal Number As Integer, ByVal PosX As Double, ByVal PosY As Double, ByVal QuadWidth As Double, ByVal QuadHeigth As Double)
        Dim Digit As Integer

        Dim Digits As Integer = Len(Number.ToString.Trim)

        VBGL.GL.glPushAttrib(VBGL.GL.GL_ALL_ATTRIB_BITS)

        VBGL.GL.glDisable(VBGL.GL.GL_LIGHTING)

        VBGL.GL.glBegin(VBGL.GL.GL_QUADS)
        For I As Integer = 1 To Digits
            Digit = Convert.ToInt32(Number.ToString.Trim.Substring(I - 1, 1))
            VBGL.GL.glTexCoord2d(Digit / 10, 0)
            VBGL.GL.glVertex2d(PosX + (I - 1) / Digits * QuadWidth, PosY)

            VBGL.GL.glTexCoord2d((Digit + 1) / 10, 0)
            VBGL.GL.glVertex2d(PosX + I / Digits * QuadWidth, PosY)

            VBGL.GL.glTexCoord2d((Digit + 1) / 10, 1)
            VBGL.GL.glVertex2d(PosX + I / Digits * QuadWidth, PosY + QuadHeigth)

            VBGL.GL.glTexCoord2d(Digit / 10, 1)
            VBGL.GL.glVertex2d(PosX + (I - 1) / Digits * QuadWidth, PosY + QuadHeigth)
        Next I
        VBGL.GL.glEnd()

        VBGL.GL.glPopAttrib()
    End Sub
End Module
