''' <summary>
''' Model for one board action (an operation the board runs on request). StatusProcess tracks the
''' started action and asks for its state after each status reply.
''' </summary>
Public Class BoardAction
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Event OnStartAction(ByVal Sender As BoardAction)

    Dim _Name As String
    Dim _Message As String
    Dim _State As STATES
    Dim _TestState As Autotest.AUTOTEST_STATES

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
            NotifyPropertyChanged("Name")
        End Set
    End Property
    Public Property Message As String
        Get
            Return _Message
        End Get
        Set(value As String)
            _Message = value
            NotifyPropertyChanged("Message")
        End Set
    End Property
    Public Property State As STATES
        Get
            Return _State
        End Get
        Set(value As STATES)
            _State = value
            NotifyPropertyChanged("State")
        End Set
    End Property
    Public Property TestState As Autotest.AUTOTEST_STATES
        Get
            Return _TestState
        End Get
        Set(value As Autotest.AUTOTEST_STATES)
            _TestState = value
            NotifyPropertyChanged("TestState")
        End Set
    End Property
    Public Property Index As Integer
    Public Sub New(ByVal Index As Integer)
        Me.Index = Index
    End Sub

    ''' <summary>
    ''' Queues the action command with the action number (numbered from one, as outputs are) and
    ''' reports the start, so StatusProcess follows this action.
    ''' </summary>
    Public Sub DoStart()
        Dim cmd As New GenIOCommand
        cmd.Command = GenIOCommand.GENIO_COMMANDS.ACTION
        cmd.Params = New List(Of Byte)
        cmd.Params.Add(Index + 1)
        GenIOCommandsManager.Instance.Add(cmd)
        RaiseEvent OnStartAction(Me)
    End Sub

    ''' <summary>
    ''' Queues the action command with action number 0, asking the state of the running action.
    ''' </summary>
    Public Sub RequestActionStatus()
        Dim cmd As New GenIOCommand
        cmd.Command = GenIOCommand.GENIO_COMMANDS.ACTION
        cmd.Params = New List(Of Byte)
        cmd.Params.Add(0)
        GenIOCommandsManager.Instance.Add(cmd)
    End Sub

    Private Sub NotifyPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
    End Sub

    Public Enum STATES
        IDLE
        RUNNING
        COMPLETED_SUCCESSFULL
        COMPLETED_ERRORS
    End Enum
End Class
