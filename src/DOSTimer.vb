' Turns a Windows Forms timer into blocking waits that keep the window responsive. The Tick
' handler sets clockTick. AwaitTick clears the flag and sleeps in 10 ms steps, pumping messages so
' the tick can arrive, until the flag is set or the timer stops. AwaitSeconds repeats AwaitTick
' until a deadline.
Option Strict On

Friend Class DOSTimer
    Private WithEvents tmrClock As Timer
    Private clockTick As Boolean
    ' Constuctor/Destructor
    Public Sub New(ByVal tmr As Timer)
        tmrClock = tmr
        tmrClock.Stop()
        tmrClock.Interval = 50
    End Sub
    Public Sub SetTick(ByVal msec As Integer)
        tmrClock.Interval = msec
    End Sub
    Public Sub Start()
        tmrClock.Start()
    End Sub
    Public Sub [Stop]()
        tmrClock.Stop()
    End Sub
    Public Function IsRunning() As Boolean
        Return tmrClock.Enabled
    End Function
    Public Sub AwaitTick()
        clockTick = False
        Do
            AwaitInstant()
        Loop Until clockTick Or Not tmrClock.Enabled
    End Sub
    ''' <summary>
    ''' Waits whole ticks, so it can overrun by up to one interval: with 50 ms ticks, a wait of 0.12
    ''' seconds ends at about the third tick, near 150 ms.
    ''' </summary>
    Public Sub AwaitSeconds(ByVal nSecs As Double)
        Dim dt As Date
        dt = Now().AddSeconds(nSecs)
        Do
            AwaitTick()
        Loop Until Now() >= dt Or Not tmrClock.Enabled
    End Sub
    Private Sub AwaitInstant()
        System.Threading.Thread.Sleep(10)
        Application.DoEvents()
    End Sub
    Private Sub tmrTick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrClock.Tick
        clockTick = True
    End Sub
End Class
