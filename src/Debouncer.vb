Option Strict On

''' <summary>
''' Restarts a one-shot timer each call, so rapid successive events
''' (per-keystroke search input) coalesce into a single invocation of the action.
''' </summary>
Public Class Debouncer
    Private ReadOnly tmr As New Timer()
    Private ReadOnly act As Action

    Public Sub New(ms As Integer, action As Action)
        act = action
        tmr.Interval = ms
        ' Stopping inside the tick makes the timer one-shot, so the action runs once per quiet
        ' period instead of repeating every interval.
        AddHandler tmr.Tick, Sub(s, e)
                                 tmr.Stop()
                                 act.Invoke()
                             End Sub
    End Sub

    Public Sub Trigger()
        ' Restarting resets the countdown: with ms = 300, calls at 0, 100 and 200 ms produce a
        ' single action call at about 500 ms.
        tmr.Stop()
        tmr.Start()
    End Sub
End Class
