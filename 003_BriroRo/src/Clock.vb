' Keeps one process-wide elapsed-time count of hours, minutes and seconds, driven by a one-shot
' System.Timers.Timer. Start creates the timer, and each Elapsed callback goes to Run. Run raises
' the per-second event, advances the seconds and carries into minutes and hours at 60, then
' re-arms the timer. The timer and counters are shared, so every caller sees the same clock.
Imports System.Timers

Public Class Clock
    Protected Shared thTimer As Timers.Timer
    ''' <summary>
    ''' Used as the timer interval, which is in milliseconds, so one tick is one second.
    ''' </summary>
    Public Const TICK As Integer = 1000

    Private Shared _ElapsedSeconds As UInteger
    Public Shared Property ElapsedSeconds As UInteger
        Get
            Return _ElapsedSeconds
        End Get
        Set(ByVal value As UInteger)
            _ElapsedSeconds = value
        End Set
    End Property

    Private Shared _ElapsedMinutes As UInteger
    Public Shared Property ElapsedMinutes As UInteger
        Get
            Return _ElapsedMinutes
        End Get
        Set(ByVal value As UInteger)
            _ElapsedMinutes = value
        End Set
    End Property

    Private Shared _ElapsedHours As UInteger
    Public Shared Property ElapsedHours As UInteger
        Get
            Return _ElapsedHours
        End Get
        Set(ByVal value As UInteger)
            _ElapsedHours = value
        End Set
    End Property

    Public Shared Event OnSecondElapsed As OnSecondElapsedEventHandler
    Public Shared Event OnMinuteElapsed As OnMinuteElapsedEventHandler
    Public Shared Event OnHourElapsed As OnHourElapsedEventHandler
    Public Shared Event OnDateChanged As OnDateChangedEventHandler
    Public Shared Event OnMinuteChanged As OnMinuteChangedEventHandler
    Public Shared Event OnHourChanged As OnHourChangedEventHandler

    Public Delegate Sub OnSecondElapsedEventHandler()
    Public Delegate Sub OnMinuteElapsedEventHandler()
    Public Delegate Sub OnHourElapsedEventHandler()
    Public Delegate Sub OnDateChangedEventHandler()
    Public Delegate Sub OnMinuteChangedEventHandler()
    Public Delegate Sub OnHourChangedEventHandler()

    Public Shared Sub Start()
        thTimer = New Timers.Timer
        thTimer.Interval = TICK
        ' With AutoReset off the timer fires once per Start, and Run re-arms it each time.
        thTimer.AutoReset = False
        thTimer.Start()
        AddHandler thTimer.Elapsed, New ElapsedEventHandler(AddressOf Run)
    End Sub

    Public Shared Sub Restart()
        If thTimer IsNot Nothing AndAlso thTimer.Enabled = False Then thTimer.Start()
    End Sub

    ''' <summary>
    ''' When no timer exists yet, Start runs and Interval is ignored, so the tick is TICK.
    ''' </summary>
    Public Shared Sub Restart(ByVal Interval As Integer)
        If thTimer Is Nothing Then
            Start()
        ElseIf thTimer IsNot Nothing AndAlso thTimer.Enabled = False Then
            thTimer.Interval = Interval
            thTimer.Start()
        End If
    End Sub

    Public Shared Sub [Stop]()
        If thTimer IsNot Nothing AndAlso thTimer.Enabled Then thTimer.Stop()
    End Sub

    Public Shared Sub Run(ByVal source As Object, ByVal e As ElapsedEventArgs)
        ' Raised before the increment, so handlers read the count as it stood before this second.
        RaiseEvent OnSecondElapsed()
        ElapsedSeconds += 1
        ' Example: at 0:59:59 the tick gives 60 seconds, which resets to 0 and makes 60 minutes,
        ' which reset to 0 and give one hour. Hours have no cap.
        If ElapsedSeconds = 60 Then
            ElapsedSeconds = 0
            ElapsedMinutes += 1
            RaiseEvent OnMinuteElapsed()
            If ElapsedMinutes = 60 Then
                ElapsedMinutes = 0
                ElapsedHours += 1
                RaiseEvent OnHourElapsed()
            End If
        End If
        ' Re-arming after the work means each interval starts when Run ends, so handler time adds
        ' to every tick.
        Restart(TICK)
    End Sub

End Class
