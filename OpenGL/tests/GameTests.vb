Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class GameTests

    Private Declare Sub glGetIntegerv Lib "libGL.so.1" (ByVal pname As UInteger, ByRef params As Integer)
    Private Declare Sub glReadPixels Lib "libGL.so.1" (ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal format As UInteger, ByVal type As UInteger, ByRef pixels As Byte)
    Private Const GL_VIEWPORT As UInteger = &HBA2UI

    ' Starts the game as a user does, through mdlLoader.Main. Between frames, each step is taken in
    ' turn once Interval milliseconds have passed since the last and, unless the game is paused, two
    ' frames have been drawn since: however slow they are, the second is drawn after the step and
    ' after the stand-in's trim of the window, which loses the first frame the window shows. Once a
    ' step fails or all are taken, the window is closed, and Main returns once the game has ended.
    ' The game runs under a culture that writes decimals with a comma, as many users' machines do.
    Private Shared Sub Play(Interval As Integer, ParamArray Steps() As Action)
        Dim Culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Dim Failure As Exception = Nothing
        Dim Index, Frames, Seen As Integer
        Dim Running As Boolean
        Dim Due As Integer = Environment.TickCount + Interval
        Using Ticker As New Timer With {.Interval = 10}
            AddHandler Ticker.Tick, Sub()
                                        ' While running, FPS.Count goes up by one a frame and back to 0
                                        ' at 100; a resume, which a step or the loop's start makes, sets it
                                        ' to 0 too.
                                        If Running And oglMain.OpenGLStatus = 3 Then Frames += (mdlTime.FPS.Count - Seen + 100) Mod 100
                                        Running = oglMain.OpenGLStatus = 3
                                        Seen = mdlTime.FPS.Count
                                        If Environment.TickCount < Due Or (Frames < 2 And oglMain.OpenGLStatus <> 2) Then Return
                                        Ticker.Stop()
                                        Try
                                            If Index < Steps.Length Then Steps(Index)()
                                            Index += 1
                                        Catch e As Exception
                                            Failure = e
                                        End Try
                                        Frames = 0
                                        Seen = mdlTime.FPS.Count
                                        Due = Environment.TickCount + Interval
                                        If Failure Is Nothing And Index <= Steps.Length Then
                                            Ticker.Start()
                                        Else
                                            mdlLoader.MainForm.Close()
                                        End If
                                    End Sub
            Ticker.Start()
            mdlLoader.Main()
        End Using
        Threading.Thread.CurrentThread.CurrentCulture = Culture
        If Failure IsNot Nothing Then Throw New Exception(Failure.Message, Failure)
    End Sub

    ' Presses a key in the game's window.
    Private Shared Sub Key(Typed As Char)
        GetType(Control).GetMethod("OnKeyPress", BindingFlags.NonPublic Or BindingFlags.Instance).
            Invoke(mdlLoader.MainForm, {New KeyPressEventArgs(Typed)})
    End Sub

    ' The colour of the last frame at a point of the field, which runs from 0 to 1 across the window.
    Private Shared Function Pixel(X As Double, Y As Double) As Byte()
        Dim Colour(2) As Byte
        glReadPixels(CInt(X * mdlLoader.MainForm.ClientSize.Width), CInt(Y * mdlLoader.MainForm.ClientSize.Height), 1, 1, &H1907UI, &H1401UI, Colour(0))
        Return Colour
    End Function

    ' Puts the ball at X, Y heading at Angle degrees, and plays one frame of the given length.
    Private Shared Sub Frame(X As Double, Y As Double, Angle As Double, Optional Milliseconds As Integer = 1)
        mdlGame.BallPosX = X
        mdlGame.BallPosY = Y
        mdlGame.BallVelAng = Angle
        mdlGame.BallVelX = Math.Cos(Angle * Math.PI / 180)
        mdlGame.BallVelY = Math.Sin(Angle * Math.PI / 180)
        mdlTime.Timer.Diff = Milliseconds
        mdlGame.GameFrame()
    End Sub

    ' The centre of the brick at Row and Col, as the level places it.
    Private Shared Function Centre(Row As Integer, Col As Integer) As Double()
        Return {mdlFiles.FieldOffsetsSide + mdlFiles.FieldBordersSize + (Col + 0.5) * mdlFiles.LevelBricksWidth,
                1 - mdlFiles.FieldOffsetsTop - (Row + 0.5) * mdlFiles.LevelBricksHeight}
    End Function

    <Fact>
    Public Sub StartShowsTheTitle()
        Play(100, Sub()
                 Assert.Equal(3, oglMain.OpenGLStatus)
                 Assert.Equal(1, mdlGame.GameStatus)
                 Assert.Equal(0.05, mdlFiles.FieldBordersSize)
                 Assert.Equal(New Byte() {255, 255, 255}, Pixel(0.5, 0.7))
                 Assert.Equal(New Byte() {0, 0, 0}, Pixel(0.05, 0.45))
             End Sub)
    End Sub

    <Fact>
    Public Sub SpaceLoadsTheLevelIntoPlay()
        Play(100, Sub() Key(" "c),
             Sub()
                 Assert.Equal(2, mdlGame.GameStatus)
                 Assert.Equal(4, mdlFiles.LevelRowsCount)
                 Assert.Equal(New Integer() {3, 2, 1, 1, 2}, {mdlFiles.Level(0, 0).TypeIndex, mdlFiles.Level(1, 0).TypeIndex,
                              mdlFiles.Level(2, 2).TypeIndex, mdlFiles.Level(3, 7).TypeIndex, mdlFiles.Level(3, 6).TypeIndex})
                 Assert.Equal(28, mdlGame.BricksLeft)
                 Assert.Equal(10, oglTextures.MyTextures.Length)
                 Assert.Equal(7, oglDisplayLists.MyLists.Length)
                 Assert.Equal(1 - mdlFiles.FieldBordersSize, mdlGame.BouncerPosX)
                 ' A green brick, a gap in its row, and a border.
                 Dim Brick As Byte() = Pixel(Centre(1, 0)(0), Centre(1, 0)(1))
                 Assert.True(Brick(1) > 2 * Brick(0) And Brick(1) > 2 * Brick(2), String.Join(",", Brick))
                 Assert.Equal(New Byte() {0, 0, 0}, Pixel(Centre(2, 2)(0), Centre(2, 2)(1)))
                 Assert.True(Pixel(0.045, 0.5)(2) > 100)
             End Sub)
    End Sub

    <Fact>
    Public Sub SpacesReleaseTheBallAndMoveTheBouncer()
        Play(100, Sub() Key(" "c), Sub() Key(" "c),
             Sub()
                 Assert.True(mdlGame.BallPosX > 0.5 And mdlGame.BallPosY > mdlFiles.FieldOffsetsBottom)
                 Key(" "c)
                 Assert.Equal(-mdlFiles.BouncerSpeed, mdlGame.BouncerVelX)
             End Sub,
             Sub()
                 Assert.True(mdlGame.BouncerPosX < 1 - mdlFiles.FieldBordersSize)
                 Key(" "c)
                 Assert.Equal(mdlFiles.BouncerSpeed, mdlGame.BouncerVelX)
             End Sub)
    End Sub

    <Fact>
    Public Sub BallBouncesOffWallsTopAndBouncer()
        Play(100, Sub() Key(" "c), Sub() Key(" "c),
             Sub()
                 Frame(1 - mdlFiles.FieldBordersSize - mdlFiles.BallSize, 0.5, 30)
                 Assert.Equal(150, mdlGame.BallVelAng, 6)
                 ' -120 is normalised to 240.
                 Frame(1 - mdlFiles.FieldBordersSize - mdlFiles.BallSize, 0.5, 300)
                 Assert.Equal(240, mdlGame.BallVelAng, 6)
                 Frame(0.5, 1 - mdlFiles.BallSize, 60)
                 Assert.Equal(300, mdlGame.BallVelAng, 6)
                 ' Straight onto the bouncer sends the ball straight up; the bouncer snaps to a border.
                 mdlGame.BouncerPosX = 0.6
                 Frame(0.6, mdlFiles.FieldOffsetsBouncer + mdlFiles.BouncerSize + mdlFiles.BallSize - 0.001, 270)
                 Assert.Equal(90, mdlGame.BallVelAng, 6)
                 Assert.Equal(1 - mdlFiles.FieldBordersSize, mdlGame.BouncerPosX)
                 ' Level with it, the ball leaves no flatter than 5 degrees.
                 mdlGame.BouncerPosX = 0.3
                 Frame(0.3 + mdlFiles.BouncerSize + mdlFiles.BallSize - 0.001, mdlFiles.FieldOffsetsBouncer, 180)
                 Assert.Equal(5, mdlGame.BallVelAng, 6)
                 Assert.Equal(mdlFiles.FieldBordersSize, mdlGame.BouncerPosX)
                 ' A moving bouncer stops at the border.
                 mdlGame.BouncerPosX = 0.1
                 mdlGame.BouncerVelX = -mdlFiles.BouncerSpeed
                 Frame(0.5, 0.5, 90, 100)
                 Assert.Equal(mdlFiles.FieldBordersSize, mdlGame.BouncerPosX)
                 Assert.Equal(0, mdlGame.BouncerVelX)
             End Sub)
    End Sub

    <Fact>
    Public Sub BricksCountHitsGivePointsAndChange()
        Play(100, Sub() Key(" "c), Sub() Key(" "c),
             Sub()
                 ' A one-hit brick hit from below: the ball turns back down.
                 Frame(Centre(3, 1)(0), Centre(3, 1)(1) - mdlFiles.LevelBricksHeight / 2 - mdlFiles.BallSize + 0.001, 90)
                 Assert.Equal(270, mdlGame.BallVelAng, 6)
                 Assert.Equal(11, mdlGame.GamePoints)
                 Assert.Equal(1, mdlFiles.Level(3, 1).TypeIndex)
                 Assert.Equal(27, mdlGame.BricksLeft)
                 ' An empty cell is not hit.
                 Frame(Centre(3, 0)(0), Centre(3, 0)(1) - mdlFiles.LevelBricksHeight / 2, 90)
                 Assert.Equal(90, mdlGame.BallVelAng, 6)
                 ' A two-hit brick hit from its side: the ball turns back, and the second hit breaks it.
                 Frame(Centre(0, 7)(0) + mdlFiles.LevelBricksWidth / 2 + mdlFiles.BallSize - 0.001, Centre(0, 7)(1), 180)
                 Assert.Equal(0, mdlGame.BallVelAng, 6)
                 Assert.Equal(New Integer() {16, 3, 1}, {mdlGame.GamePoints, mdlFiles.Level(0, 7).TypeIndex, mdlFiles.Level(0, 7).HitsToDestroy})
                 Frame(Centre(0, 7)(0) + mdlFiles.LevelBricksWidth / 2 + mdlFiles.BallSize - 0.001, Centre(0, 7)(1), 180)
                 Assert.Equal(New Integer() {41, 1, 26}, {mdlGame.GamePoints, mdlFiles.Level(0, 7).TypeIndex, mdlGame.BricksLeft})
             End Sub)
    End Sub

    <Fact>
    Public Sub GameEndsInLoseOrWinAndSpaceStartsAgain()
        Play(100, Sub() Key(" "c), Sub() Key(" "c),
             Sub()
                 Frame(0.5, mdlFiles.BallSize / 2, 270)
                 Assert.True(mdlGame.GameLost)
                 Assert.Equal(3, mdlGame.GameStatus)
             End Sub,
             Sub()
                 Key(" "c)
                 Assert.Equal(1, mdlGame.GameStatus)
                 Key(" "c)
                 Key(" "c)
                 Assert.Equal(New Integer() {2, 0, 28}, {mdlGame.GameStatus, mdlGame.GamePoints, mdlGame.BricksLeft})
                 mdlGame.BricksLeft = 1
                 Frame(Centre(3, 1)(0), Centre(3, 1)(1) - mdlFiles.LevelBricksHeight / 2 - mdlFiles.BallSize + 0.001, 90)
                 Assert.False(mdlGame.GameLost)
                 Assert.Equal(3, mdlGame.GameStatus)
             End Sub)
    End Sub

    <Fact>
    Public Sub TitleShowsTheFrameRate()
        Play(3000, Sub() Assert.Matches("\. \d+ FPS \d+ msPF$", mdlLoader.MainForm.Text))
    End Sub

    <Fact>
    Public Sub PauseByKeyOrFocusStopsTheBall()
        Dim X As Double
        Play(100, Sub() Key(" "c), Sub() Key(" "c),
             Sub()
                 Key("a"c)
                 X = mdlGame.BallPosX
                 Assert.Equal(2, oglMain.OpenGLStatus)
             End Sub,
             Sub()
                 Assert.Equal(X, mdlGame.BallPosX)
                 Key("a"c)
                 Assert.Equal(3, oglMain.OpenGLStatus)
                 ' Paused time is left out of the next frame's move.
                 Assert.True(mdlTime.Timer.Active)
                 Assert.Equal(0, mdlTime.Timer.Diff)
                 GetType(Form).GetMethod("OnDeactivate", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(mdlLoader.MainForm, {EventArgs.Empty})
                 Assert.Equal(2, oglMain.OpenGLStatus)
                 GetType(Form).GetMethod("OnActivated", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(mdlLoader.MainForm, {EventArgs.Empty})
                 Assert.Equal(3, oglMain.OpenGLStatus)
             End Sub)
    End Sub

    <Fact>
    Public Sub ResizeResetsTheView()
        Dim Viewport(3) As Integer
        Play(100, Sub() mdlLoader.MainForm.ClientSize = New Size(200, 150),
             Sub()
                 glGetIntegerv(GL_VIEWPORT, Viewport(0))
                 Assert.Equal(New Integer() {0, 0, 200, 150}, Viewport)
             End Sub)
    End Sub

    <Fact>
    Public Sub ClosingReleasesTheContextAndEnds()
        Play(100)
        Assert.Equal(0, oglMain.OpenGLStatus)
        Assert.Equal(IntPtr.Zero, VBGL.Sys.swGetContext())
        Assert.True(mdlLoader.MainForm.IsDisposed)
    End Sub

End Class
