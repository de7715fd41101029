' Provides a base class for a process whose derived class supplies Start, Stop, Run and the
' timeout reaction, and adds a one-shot timeout watcher. StartTimeout launches a background task
' that waits Timeout milliseconds on a fresh cancellation token. If StopTimeout has not cancelled
' that token and Status is still RUNNING, the task counts the expiry and calls IsTimeout. Status
' changes raise PropertyChanged so bound views follow the process state.
Imports System.ComponentModel
Imports System.Threading
Imports System.Threading.Tasks


Public MustInherit Class GenIOProcess
    Implements INotifyPropertyChanged

    Public MustOverride Function Start() As Boolean
    Public MustOverride Function [Stop]() As Boolean
    Public MustOverride Sub IsTimeout(ByVal NTries As Integer)
    Public MustOverride Sub Run()

    Public SpanTime As Integer
    Public TimeOutsCounter As Integer
    Public WithEvents oDevice As GenIODevice

    Public Property Timeout As Integer = 1000

    Public Property Status As PROCESS_STATE
        Get
            Return _Status
        End Get
        Set(value As PROCESS_STATE)
            _Status = value
            NotifyPropertyChanged("Status")
        End Set
    End Property
    Private _Status As PROCESS_STATE

    Public Event OnTimeout(Sender As Object)

    Public Enum PROCESS_STATE
        STOPPED
        STOPPING
        RUNNING
    End Enum

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Event OnProcessFinished(Sender As Object)

    Private ElapsedTimeout As Integer
    Private tsk As Task
    Private TokenSource As CancellationTokenSource
    Private Token As CancellationToken

    Public Sub StartTimeout()
        ' The previous watcher is awaited before its token source is replaced, so two watchers
        ' never share the counter; if it was not cancelled this call can block for up to Timeout
        ' milliseconds.
        If Not tsk Is Nothing Then tsk.Wait()
        TokenSource = New CancellationTokenSource
        Token = TokenSource.Token
        tsk = New Task(Sub()
                           ' WaitOne returns early once the token is cancelled, so StopTimeout
                           ' ends the wait at once instead of after the full Timeout.
                           Token.WaitHandle.WaitOne(Timeout)
                           If Not Token.IsCancellationRequested Then
                               If Status = PROCESS_STATE.RUNNING Then
                                   ' The counter tracks consecutive expiries: two watchers that
                                   ' both expire while RUNNING call IsTimeout(1) and then
                                   ' IsTimeout(2), while any cancelled or non-running wait resets
                                   ' it to 0.
                                   TimeOutsCounter += 1
                                   IsTimeout(TimeOutsCounter)
                               Else
                                   TimeOutsCounter = 0
                               End If
                           Else
                               TimeOutsCounter = 0
                           End If
                       End Sub)
        tsk.Start()


    End Sub

    Public Sub StopTimeout()
        ' Cancels only a watcher that exists and is not already cancelled, so calling this before
        ' StartTimeout or twice does nothing.
        If Not tsk Is Nothing AndAlso Not TokenSource Is Nothing AndAlso Not TokenSource.IsCancellationRequested Then
            TokenSource.Cancel()
        End If
    End Sub


    Public Sub NotifyPropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    Public Sub ProcessEnd()
        RaiseEvent OnProcessFinished(Me)

    End Sub

End Class
