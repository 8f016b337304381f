' Runs the game's rules. GameStatus 1 is the title screen, 2 is play and 3 is game over, and
' InputButton moves between them on each press of the space key. While playing, GameFrame runs
' once per frame after TimeFrame: it turns Timer.Diff into seconds, moves the ball and bouncer,
' and resolves wall, brick and bouncer contacts. Every contact ends in CollisionOccured, which
' rebuilds the ball's velocity from BallVelAng and steps the ball once more. Positions are
' fractions of the unit square that ResetView maps onto the window, and angles are in degrees.
Option Explicit On
Option Strict On

Friend Module mdlGame
    ''' <summary>
    ''' Stays 0 until GameInit runs; ReDraw picks the screen to draw from this value.
    ''' </summary>
    Public GameStatus As Byte = 0


    Public Sub GameInit()
        GameStatus = 1
    End Sub

    Public Sub GameFrame()
        If GameStatus = 2 Then
            ' Until the second press of the button, the level is drawn with the ball and bouncer
            ' at rest.
            If GameStarted Then
                ' Timer.Diff is the milliseconds since the previous frame, so a 20 ms frame gives
                ' 0.02 seconds, and both the ball's and the bouncer's moves scale with it.
                SecondsPassed = mdlTime.Timer.Diff / mdlTime.TIME_UNITS_PER_SECOND


                MoveBall()

                CollisionBallWall()
                CollisionBallBrick()

                BouncerPosX += BouncerVelX * SecondsPassed

                ' A bouncer that passes either border is put back on it and stopped, so it waits
                ' there for the next press.
                If BouncerPosX < mdlFiles.FieldBordersSize Then
                    BouncerPosX = mdlFiles.FieldBordersSize
                    BouncerVelX = 0
                End If

                If BouncerPosX > 1 - mdlFiles.FieldBordersSize Then
                    BouncerPosX = 1 - mdlFiles.FieldBordersSize
                    BouncerVelX = 0
                End If

                ' This runs after the bouncer moves, so the contact test uses this frame's bouncer
                ' position.
                CollisionBallBouncer()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The bouncer is treated as a circle of BouncerSize at height FieldOffsetsBouncer. On contact
    ''' the ball leaves along the line from the bouncer's centre to the ball: a ball straight above
    ''' gives 90°, and one level to the right gives 0°, which is then raised to 5° so the ball still
    ''' climbs. The bouncer then jumps to the nearer side border and stops.
    ''' </summary>
    Private Sub CollisionBallBouncer()
        Dist = Math.Sqrt((BallPosX - BouncerPosX) ^ 2 + (BallPosY - mdlFiles.FieldOffsetsBouncer) ^ 2)

        If Dist < mdlFiles.BallSize + mdlFiles.BouncerSize Then
            PlaneAng = Math.Atan2(BallPosY - mdlFiles.FieldOffsetsBouncer, BallPosX - BouncerPosX) / DEG_2_RAD

            If PlaneAng < 0 Then PlaneAng += 360

            BallVelAng = PlaneAng

            ' Only the upper half circle is clamped; angles above 180°, from a ball below the
            ' bouncer's centre, are kept as they are.
            If BallVelAng < 5 And BallVelAng >= 0 Then BallVelAng = 5
            If BallVelAng > 175 And BallVelAng <= 180 Then BallVelAng = 175

            CollisionOccured()

            If BouncerPosX < 0.5 Then
                BouncerPosX = mdlFiles.FieldBordersSize
            Else
                BouncerPosX = 1 - mdlFiles.FieldBordersSize
            End If

            BouncerVelX = 0
        End If
    End Sub

    ''' <summary>
    ''' Only one wall counts per frame, tested in the order right, left, top, bottom. Side walls
    ''' mirror the angle about the vertical, so 30° becomes 150°, and the top mirrors it about the
    ''' horizontal, so 60° becomes 300°. The bottom edge ends the game as a loss. A hit that leaves
    ''' the angle unchanged, such as 90° against a side, skips the recalculation.
    ''' </summary>
    Private Sub CollisionBallWall()
        Dim OldVelAng As Double

        OldVelAng = BallVelAng

        If BallPosX + mdlFiles.BallSize >= 1 - mdlFiles.FieldBordersSize Then
            BallVelAng = 180 - BallVelAng
        ElseIf BallPosX - mdlFiles.BallSize <= mdlFiles.FieldBordersSize Then
            BallVelAng = 180 - BallVelAng
        ElseIf BallPosY + mdlFiles.BallSize >= 1 Then
            BallVelAng = 360 - BallVelAng
        ElseIf BallPosY - mdlFiles.BallSize <= 0 Then
            GameLost = True
            GameStatus = 3
        End If

        ' Results such as 180 - 250 = -70 are brought back into range inside ReCalcBall.
        If OldVelAng <> BallVelAng Then CollisionOccured()
    End Sub

    ''' <summary>
    ''' Bricks stand where DrawGamePlay draws them. The first standing brick that the ball reaches
    ''' is hit, so one frame bounces off one brick only. A type with no hits to destroy is empty.
    ''' </summary>
    Private Sub CollisionBallBrick()
        Dim CentreX, CentreY As Double

        For Row As Integer = 0 To mdlFiles.LevelRowsCount - 1
            For Col As Integer = 0 To mdlFiles.LevelBricksInRow - 1
                If mdlFiles.Level(Row, Col).HitsToDestroy > 0 Then
                    CentreX = mdlFiles.FieldOffsetsSide + mdlFiles.FieldBordersSize + (Col + 0.5) * mdlFiles.LevelBricksWidth
                    CentreY = 1 - mdlFiles.FieldOffsetsTop - (Row + 0.5) * mdlFiles.LevelBricksHeight

                    ' Each brick is measured from its centre: the ball overlaps it when this
                    ' distance is under BallSize plus the brick's extent toward the ball.
                    Dist = Math.Sqrt((BallPosX - CentreX) ^ 2 + (BallPosY - CentreY) ^ 2)
                    PlaneAng = Math.Atan2(BallPosY - CentreY, BallPosX - CentreX) / DEG_2_RAD
                    If PlaneAng < 0 Then PlaneAng += 360

                    If Dist < mdlFiles.BallSize + BrickRadius(PlaneAng) Then
                        BrickHit(Row, Col)
                        CollisionOccured()
                        Exit Sub
                    End If
                End If
            Next
        Next
    End Sub

    Private Sub CollisionOccured()
        ReCalcBall()
        MoveBall()
    End Sub

    ''' <summary>
    ''' Treats the brick as a rectangle and returns the distance from its centre to its edge along
    ''' an angle. Within LevelBricksDiagAng of 0° or 180°, the ray leaves through a vertical side,
    ''' at half the width over |cos|; otherwise it leaves through the top or bottom, at half the
    ''' height over |sin|. At 0° this is half the width, and at 90° half the height. The range test
    ''' reads the shared PlaneAng, which the caller has set to the same value as Ang.
    ''' </summary>
    Private Function BrickRadius(ByVal Ang As Double) As Double
        ' And binds tighter than Or, so the middle pair of tests forms the band around 180°.
        If PlaneAng < mdlFiles.LevelBricksDiagAng Or PlaneAng > 180 - mdlFiles.LevelBricksDiagAng And PlaneAng < 180 + mdlFiles.LevelBricksDiagAng Or _
         PlaneAng > 360 - mdlFiles.LevelBricksDiagAng Then
            Return Math.Abs(mdlFiles.LevelBricksWidth / 2 / Math.Cos(Ang * DEG_2_RAD))
        Else
            Return Math.Abs(mdlFiles.LevelBricksHeight / 2 / Math.Sin(Ang * DEG_2_RAD))
        End If
    End Function

    ''' <summary>
    ''' Scores OnHitPoints for each hit and OnDestroyPoints when the hits run out; the cell then
    ''' takes the brick type numbered OnDestroyChangeTo, counted from 1.
    ''' </summary>
    Private Sub BrickHit(ByVal Row As Integer, ByVal Col As Integer)
        GamePoints += mdlFiles.Level(Row, Col).OnHitPoints
        mdlFiles.Level(Row, Col).HitsToDestroy -= 1
        If mdlFiles.Level(Row, Col).HitsToDestroy = 0 Then
            GamePoints += mdlFiles.Level(Row, Col).OnDestroyPoints
            mdlFiles.Level(Row, Col) = mdlFiles.LevelBricks(mdlFiles.Level(Row, Col).OnDestroyChangeTo - 1)
        End If

        ' The count drops only when the new type is empty, so a brick that turns into another
        ' standing brick is not counted yet.
        If mdlFiles.Level(Row, Col).HitsToDestroy = 0 Then BricksLeft -= 1

        ' Clearing every brick ends the game with GameLost still False, which DrawGameOver shows
        ' as a win.
        If BricksLeft = 0 Then GameStatus = 3


        ' Contacts in the side bands mirror the ball horizontally, and those in the top and bottom
        ' bands mirror it vertically; these are the same bands BrickRadius uses.
        If PlaneAng >= 360 - mdlFiles.LevelBricksDiagAng Or PlaneAng < mdlFiles.LevelBricksDiagAng Then
            BallVelAng = 180 - BallVelAng
        ElseIf PlaneAng >= 180 - mdlFiles.LevelBricksDiagAng And PlaneAng < 180 + mdlFiles.LevelBricksDiagAng Then
            BallVelAng = 180 - BallVelAng
        ElseIf PlaneAng >= mdlFiles.LevelBricksDiagAng And PlaneAng < 180 - mdlFiles.LevelBricksDiagAng Then
            BallVelAng = 360 - BallVelAng
        ElseIf PlaneAng >= 180 + mdlFiles.LevelBricksDiagAng And PlaneAng < 360 - mdlFiles.LevelBricksDiagAng Then
            BallVelAng = 360 - BallVelAng
        End If
    End Sub

    ''' <summary>
    ''' Brings an angle into the range 0° to below 360°, using integer division, which truncates
    ''' toward zero. For 370, 370 \ 360 = 1, so it becomes 10. For -70, the quotient is 0, so one
    ''' 360 is added and it becomes 290. The reflections feed it values from above -180 up to 360,
    ''' and 360 itself becomes 0.
    ''' </summary>
    Private Function NormalizeAngle(ByVal Ang As Double) As Double
        If Ang >= 0 Then
            Return (Ang - (Convert.ToInt32(Math.Truncate(Ang)) \ 360) * 360)
        Else
            Return (Ang + ((Convert.ToInt32(Math.Truncate(Ang)) \ 360) + 1) * 360)
        End If
    End Function

    Private Sub ReCalcBall()
        BallVelAng = NormalizeAngle(BallVelAng)
        ' The velocity is a unit vector, and the speed is applied in MoveBall; 90° gives (0, 1),
        ' straight up.
        BallVelX = Math.Cos(BallVelAng * DEG_2_RAD)
        BallVelY = Math.Sin(BallVelAng * DEG_2_RAD)
    End Sub

    Private Sub MoveBall()
        ' With a BallSpeed of 0.5 and a 0.02-second frame, the ball moves 0.01 of the field per
        ' frame.
        BallPosX += BallVelX * mdlFiles.BallSpeed * SecondsPassed
        BallPosY += BallVelY * mdlFiles.BallSpeed * SecondsPassed
    End Sub


    'Vars In Game
    Public BallPosX As Double
    Public BallPosY As Double
    Public BallVelX As Double
    Public BallVelY As Double
    Public BallVelAng As Double
    Public BouncerPosX As Double
    Public BouncerVelX As Double
    Public GamePoints As Integer
    Public BricksLeft As Integer
    ''' <summary>
    ''' Set to False when a level loads and to True on the next press; until then GameFrame moves
    ''' nothing.
    ''' </summary>
    Dim GameStarted As Boolean
    Public GameLost As Boolean
    'Temp Vars
    Dim SecondsPassed As Double
    Dim Dist As Double
    ''' <summary>
    ''' Angle in degrees from the centre of the bouncer or brick just touched to the ball;
    ''' BrickRadius and BrickHit read it after CollisionBallBrick sets it.
    ''' </summary>
    Dim PlaneAng As Double

    ''' <summary>
    ''' On the title screen, loads the level with its textures and brick lists, puts the ball at the
    ''' middle of the bottom offset line, and puts the bouncer on the side the ball heads toward. In
    ''' play, the first press releases the ball; later presses send a resting bouncer toward the
    ''' middle (from 0.9 it moves left) or reverse a moving one. On game over, returns to the title
    ''' screen.
    ''' </summary>
    Public Sub InputButton()
        Select Case GameStatus
            Case 1
                ' This must come before status 2 is drawn, since DrawGamePlay reads the level and
                ' the brick lists built here.
                mdlFiles.LoadLevel("Level.xml")
                oglTextures.LoadLevelTextures()
                oglDisplayLists.LoadLevelLists()

                BallPosX = 0.5
                BallPosY = mdlFiles.FieldOffsetsBottom
                BallVelAng = mdlFiles.LevelBallStartAngle
                ' Sets BallVelX, whose sign decides which side the bouncer starts on.
                ReCalcBall()

                If BallVelX > 0 Then
                    BouncerPosX = 1 - mdlFiles.FieldBordersSize
                Else
                    BouncerPosX = mdlFiles.FieldBordersSize
                End If
                BouncerVelX = 0

                GameStarted = False
                GameLost = False
                GamePoints = 0
                GameStatus = 2
            Case 2
                If Not GameStarted Then
                    GameStarted = True
                Else
                    If BouncerVelX = 0 Then
                        If BouncerPosX > 0.5 Then
                            BouncerVelX = -mdlFiles.BouncerSpeed
                        Else
                            BouncerVelX = mdlFiles.BouncerSpeed
                        End If
                    Else
                        BouncerVelX = -BouncerVelX
                    End If
                End If
            Case 3
                GameStatus = 1
        End Select
    End Sub
End Module
