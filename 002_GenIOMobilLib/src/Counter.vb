''' <summary>
''' Model for one board counter, with a total and a partial reading. The shared members track the
''' counters request for all counters at once, as Incidence does for fault records.
''' </summary>
Public Class Counter
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Dim _Name As String
    Dim _Total As UInt32
    Dim _Partial As UInt32
    ''' <summary>
    ''' The last action requested; the counters reply is read according to it.
    ''' </summary>
    Shared Property CurrentAction As COUNTERS_ACTIONS = COUNTERS_ACTIONS.READ
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
            NotifyPropertyChanged("Name")
        End Set
    End Property
    Public Property Total As UInt32
        Get
            Return _Total
        End Get
        Set(value As UInt32)
            _Total = value
            NotifyPropertyChanged("Total")
        End Set
    End Property
    Public Property [Partial] As UInt32
        Get
            Return _Partial
        End Get
        Set(value As UInt32)
            _Partial = value
            NotifyPropertyChanged("Partial")
        End Set
    End Property
    Public Property Index As Integer
    Public Sub New(ByVal Index As Integer)
        Me.Index = Index
    End Sub

    Private Sub NotifyPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
    End Sub
    Enum COUNTERS_ACTIONS
        [READ]
        [DELETE_PARTIALS]
        [DELETE_TOTALS]
    End Enum
    ''' <summary>
    ''' Queues the counters command: the action byte, then today's day, month and year Mod 2000,
    ''' the same layout as a fault request.
    ''' </summary>
    Shared Sub RequestCounters(ByVal Action As COUNTERS_ACTIONS)
        Dim cmd As New GenIOCommand
        cmd.Command = GenIOCommand.GENIO_COMMANDS.CONTADORES
        cmd.Params = New List(Of Byte)
        cmd.Params.Add(Action)
        CurrentAction = Action
        cmd.Params.Add(Date.Now.Day)
        cmd.Params.Add(Date.Now.Month)
        cmd.Params.Add(Date.Now.Year Mod 2000)
        GenIOCommandsManager.Instance.Add(cmd)
    End Sub
End Class
