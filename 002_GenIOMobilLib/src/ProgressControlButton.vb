Imports System.Timers

''' <summary>
''' Class for creating a Progress Control Button (PCB)
''' </summary>
Public Class ProgressControlButton

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so both events reach handlers
    ''' off the caller's thread.
    ''' </summary>
    Private WithEvents ProgressTimer As Timer

    ''' <summary>
    ''' Maximum progress value
    ''' </summary>
    ''' <returns>MaxProgress</returns>
    Public Property MaxProgress As Integer = 100

    Private _TickInterval As Integer = 100

    ''' <summary>
    ''' Tick Interval of the progress control button
    ''' </summary>
    ''' <returns>TickInterval in msec (Default = 100 msec)</returns>
    Public Property TickInterval As Integer
        Get
            Return _TickInterval
        End Get
        Set(value As Integer)
            _TickInterval = value
            ' System.Timers.Timer rejects an Interval of zero or less, so TickInterval must stay
            ' positive.
            ProgressTimer.Interval = TickInterval
        End Set
    End Property

    ''' <summary>
    ''' Actual Progress value from 0 to MaxProgress
    ''' </summary>
    ''' <returns>Value of progress</returns>
    Public Property Progress As Integer = MaxProgress

    Private _IsBusy As Boolean = False

    ''' <summary>
    ''' Instance if the Progress Control Button is busy. This function is actual in use.
    ''' </summary>
    Public Property IsBusy As Boolean
        Get
            Return _IsBusy
        End Get
        Set(value As Boolean)
            _IsBusy = value
            ' Setting True always restarts from MaxProgress, even when already running.
            If _IsBusy = True Then
                Start()
            Else
                [Stop]()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Event if the progress has change a tick
    ''' </summary>
    ''' <param name="Sender">Instance of the Sender</param>
    ''' <param name="Value">Current progress value</param>
    Public Event OnProgressChange(ByVal Sender As Object, ByVal Value As Integer)

    ''' <summary>
    ''' Event if the progress has reach 0. If this event raise, the progress is stopped.
    ''' </summary>
    ''' <param name="Sender">Instance of the Sender</param>
    Public Event OnProgressTimeout(ByVal Sender As Object)

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()
        ProgressTimer = New Timer
        ' Defaults give MaxProgress 100 ticks of 100 ms each, so the timeout comes after about 10
        ' seconds.
        ProgressTimer.Interval = TickInterval
        ProgressTimer.AutoReset = True

    End Sub

    Private Sub ProgressTimer_Elapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs) Handles ProgressTimer.Elapsed
        If Progress > 0 Then
            Progress -= 1
            RaiseEvent OnProgressChange(Me, Progress)
        End If
        ' At zero, IsBusy = False calls Stop, which raises OnProgressChange with 0 a second time
        ' before OnProgressTimeout. If MaxProgress is 0, the first tick already times out.
        If Progress = 0 Then
            IsBusy = False
            RaiseEvent OnProgressTimeout(Me)
        End If
    End Sub

    ''' <summary>
    ''' Start the progress control button by setting the progress to MaxProgress
    ''' </summary>
    Public Sub Start()
        ' Progress is reset before the timer starts, so the first tick counts down from
        ' MaxProgress.
        Progress = MaxProgress
        ProgressTimer.Start()
        RaiseEvent OnProgressChange(Me, Progress)
    End Sub

    ''' <summary>
    ''' Stops the progress control button by setting the progress to 0
    ''' </summary>
    Public Sub [Stop]()
        ProgressTimer.Stop()
        Progress = 0
        RaiseEvent OnProgressChange(Me, Progress)
    End Sub

End Class
