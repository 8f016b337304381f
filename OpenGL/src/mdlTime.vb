' Keeps three millisecond counters based on Environment.TickCount, advanced once per frame by
' TimeFrame. FPS totals 100 frames and writes the average rate into the window title. Timer keeps
' only the length of the last frame, which GameFrame turns into movement, and Keyboard restarts
' every 100 ms. The counters are structures passed ByRef, so the helpers change the module's own
' fields.
Option Explicit On
Option Strict On

Imports System.Environment

Friend Module mdlTime
    Public Const TIME_UNITS_PER_SECOND As Integer = 1000
    Public Const FRAMES_PER_FPS_CALC As Integer = 100
    Public Const TIME_UNITS_PER_KEYBOARD_POLL As Integer = 100

    Public Structure TimeCounter
        Public Active As Boolean
        Public Last As Integer
        Public Cur As Integer
        Public Diff As Integer
        Public Count As Integer
    End Structure

    Public FPS As TimeCounter
    Public Keyboard As TimeCounter
    Public Timer As TimeCounter

    Private FrameTime As Double

    Public Sub TimeFrame()
        If FPS.Active Then
            UpdateCounter(FPS)

            If FPS.Count = FRAMES_PER_FPS_CALC Then
                ' FPS.Diff holds the total over the 100 frames: 2000 ms gives 20 ms per frame,
                ' shown as 50 FPS and 20 msPF.
                FrameTime = FPS.Diff / FRAMES_PER_FPS_CALC
                mdlLoader.MainForm.Text = "Bullet Pong."
                mdlLoader.MainForm.Text = mdlLoader.MainForm.Text & " " & Math.Round(TIME_UNITS_PER_SECOND / FrameTime).ToString & " FPS " & Math.Round(FrameTime).ToString & " msPF"

                ResetCounter(FPS)
            End If
        End If

        If Keyboard.Active Then
            UpdateCounter(Keyboard)

            If Keyboard.Diff >= TIME_UNITS_PER_KEYBOARD_POLL Then
                ResetCounter(Keyboard)
            End If
        End If

        If Timer.Active Then
            Timer.Cur = TickCount
            ' Unlike the other counters, Timer does not accumulate: Diff is the time since the
            ' previous frame, or since activation on the first frame.
            Timer.Diff = Timer.Cur - Timer.Last
            Timer.Last = Timer.Cur
        End If
    End Sub

    ''' <summary>
    ''' Activation resets the counter first, so the first interval starts now rather than at the
    ''' last tick seen before a pause.
    ''' </summary>
    Public Sub SetCounterActive(ByRef Counter As TimeCounter, ByVal IsActive As Boolean)
        If IsActive Then
            ResetCounter(Counter)
            Counter.Active = True
        Else
            Counter.Active = False
        End If
    End Sub

    Private Sub UpdateCounter(ByRef Counter As TimeCounter)
        Counter.Count += 1
        Counter.Cur = TickCount
        Counter.Diff += (Counter.Cur - Counter.Last)
        Counter.Last = Counter.Cur
    End Sub

    Private Sub ResetCounter(ByRef Counter As TimeCounter)
        Counter.Last = TickCount
        Counter.Cur = Counter.Last
        Counter.Diff = 0
        Counter.Count = 0
    End Sub
End Module
