Imports VBGL
Imports System.Drawing
Imports System.Drawing.Imaging
Module oglTextures
    Private MyImg       As Bitmap               'The image we're working with.
    Private MyBMP       As Imaging.BitmapData   'The bitmap we're working with.
    Private MyRect      As Rectangle            'An area we lock the bitmap to.

    ''' <summary>
    ''' Fixed textures occupy slots 0 to 7; level textures follow them.
    ''' </summary>
    Public oglTexturesCount     As Integer = 8  'The total maximum number of textures we handle.
    Public MyTextures(oglTexturesCount - 1) As UInteger

    ''' <summary>
    ''' Must equal oglTexturesCount. LoadLevelTextures sizes the array to oglTexturesCount +
    ''' TextureBricksCount and loads level textures starting at this index.
    ''' </summary>
    Public TexturesBricksStart As Integer = 8   'A point where the level textures start. (Everything before it is treated as menu textures)
    Public TextureBricksCount As Integer = 4    'A number of level textures.

    'Load game textures.
    Public Sub LoadTextures()
        LoadTexture(DataPath & "Ball.bmp", 0, True)
        LoadTexture(DataPath & "Bouncer.bmp", 1, True)
        LoadTexture(DataPath & "Title.bmp", 2, True)
        LoadTexture(DataPath & "Credits.bmp", 3, True)
        LoadTexture(DataPath & "Win.bmp", 4, True)
        LoadTexture(DataPath & "Lose.bmp", 5, True)
        LoadTexture(DataPath & "Points.bmp", 6, True)
        LoadTexture(DataPath & "Digits.bmp", 7, True)
    End Sub

    'Load the textures required by the new level.
    Public Sub LoadLevelTextures()
        Dim i As Integer

        ' Frees all of the previous level's textures before the array is resized and their slots
        ' are refilled.
        ClearTextures(UBound(MyTextures), TexturesBricksStart)
        ' Preserve keeps the fixed textures in slots 0 to 7. Call this after LoadLevel, which sets
        ' TextureBricksCount from the level file.
        ReDim Preserve MyTextures(oglTexturesCount - 1 + TextureBricksCount)
        For i = 1 To TextureBricksCount
            LoadTexture(DataPath & "Tex" & i.ToString.Trim & ".bmp", TexturesBricksStart + i - 1, True)
        Next
    End Sub

    'Load the given bitmap texture from TexurePath to TextureIndex index in mytextures array. If Repeat is TRUE, repeating textures are used.
    Private Sub LoadTexture(ByVal TexturePath As String, _
                           ByVal TextureIndex As Integer, _
                           Optional ByVal Repeat As Boolean = True)
        Try
            MyImg = New Bitmap(TexturePath)                  'Load the bitmap from TexturePath.
            ' Bitmap rows run top to bottom, while GL texture rows start at the bottom.
            MyImg.RotateFlip(RotateFlipType.RotateNoneFlipY)    'Flip the image vertically.

            'Lock the portion of the bitmap we've loaded.
            MyRect = New Rectangle(0, 0, MyImg.Width, MyImg.Height)

            'Get bitmap data.
            MyBMP = MyImg.LockBits(MyRect, ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)

            'Start texturing.

            GL.glGenTextures(1, MyTextures(TextureIndex))            'Generate one texture. 
            GL.glBindTexture(GL.GL_TEXTURE_2D, MyTextures(TextureIndex))

            ' Format24bppRgb stores each pixel as blue, green, red bytes, which is why the upload
            ' uses GL_BGR_EXT.
            GL.glPixelStorei(GL.GL_UNPACK_ALIGNMENT, 4) 'Locked rows are padded to 4 bytes.

            GL.glTexParameteri(GL.GL_TEXTURE_2D, GL.GL_TEXTURE_MIN_FILTER, GL.GL_LINEAR)    'Interpolate textures. 
            GL.glTexParameteri(GL.GL_TEXTURE_2D, GL.GL_TEXTURE_MAG_FILTER, GL.GL_LINEAR)

            GL.glTexParameteri(GL.GL_TEXTURE_2D, GL.GL_TEXTURE_WRAP_S, If(Repeat, GL.GL_REPEAT, GL.GL_CLAMP)) 'Repeat
            GL.glTexParameteri(GL.GL_TEXTURE_2D, GL.GL_TEXTURE_WRAP_T, If(Repeat, GL.GL_REPEAT, GL.GL_CLAMP))

            ' GL_MODULATE multiplies each texel by the lit material colour, so a brick's colour
            ' tints its texture.
            GL.glTexEnvi(GL.GL_TEXTURE_ENV, GL.GL_TEXTURE_ENV_MODE, GL.GL_MODULATE)

            'Load a texture.
            GL.glTexImage2D(GL.GL_TEXTURE_2D, 0, GL.GL_RGB8, _
                            MyImg.Width, MyImg.Height, 0, GL.GL_BGR_EXT, GL.GL_UNSIGNED_BYTE, _
                            MyBMP.Scan0)

            ' Unlocked only after glTexImage2D has copied the pixels. On an exception it is
            ' skipped, but DoErrorFatal then ends the process.
            MyImg.UnlockBits(MyBMP) 'Unlock the bitmap data.
            MyImg.Dispose()

        Catch e As Exception
            ' Any failure, including a missing or unreadable file, ends the game here.
            DoErrorFatal("Couldn't load texture from file: " & TexturePath & ". The file might not exist, or be corrupt.", "Error loading texture")
        End Try
    End Sub

    'Delete the textures.
    Private Sub ClearTextures(ByVal GoUntil As Integer, Optional ByVal StartFrom As Integer = 0)
        Dim i As Integer

        For i = StartFrom To GoUntil
            GL.glDeleteTextures(1, MyTextures(i))
        Next
    End Sub

End Module
