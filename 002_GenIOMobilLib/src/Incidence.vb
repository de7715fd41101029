''' <summary>
''' Holds one incidence record as bindable properties and, through shared members, sends the
''' requests that read, delete or count incidences. RequestIncidences queues an ERRORES command with
''' the action and today's date, and records that action in the shared CurrentAction.
''' RequestExtendedIncidences queues an ERRORES_EXTENDED_DATA command for the packet named by the
''' shared ExtendedPacketIndex. The shared members are common to all instances, so only one current
''' action is held at a time.
''' </summary>
Public Class Incidence
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Dim _Name As String
    Dim _GroupCode As String
    Dim _Value As UInt16
    Dim _Operation As UInt32
    Dim _OperationDate As String
    Dim _OperationTime As String
    ''' <summary>
    ''' Shared and defaulting to READ; each RequestIncidences call overwrites it, and so does
    ''' IncidenceGroup.RequestIncidencesGroups.
    ''' </summary>
    Shared Property CurrentAction As INCIDENCES_ACTIONS = INCIDENCES_ACTIONS.READ
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
            NotifyPropertyChanged("Name")
        End Set
    End Property
    Public Property GroupCode As String
        Get
            Return _GroupCode
        End Get
        Set(value As String)
            _GroupCode = value
            NotifyPropertyChanged("GroupCode")
        End Set
    End Property
    Public Property Value As UInt16
        Get
            Return _Value
        End Get
        Set(value As UInt16)
            _Value = value
            NotifyPropertyChanged("Value")
        End Set
    End Property
    Public Property Operation As UInt32
        Get
            Return _Operation
        End Get
        Set(value As UInt32)
            _Operation = value
            NotifyPropertyChanged("Operation")
        End Set
    End Property
    Public Property OperationDate As String
        Get
            Return _OperationDate
        End Get
        Set(value As String)
            _OperationDate = value
            NotifyPropertyChanged("OperationDate")
        End Set
    End Property
    Public Property OperationTime As String
        Get
            Return _OperationTime
        End Get
        Set(value As String)
            _OperationTime = value
            NotifyPropertyChanged("OperationTime")
        End Set
    End Property
    Public Property Index As Integer

    Public Shared Property ExtendedPacketIndex As Integer
    Public Shared Property ExtendedStackIndex As Integer
    Public Sub New(ByVal Index As Integer)
        Me.Index = Index
    End Sub


    Private Sub NotifyPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
    End Sub
    ''' <summary>
    ''' The values are implicit: READ is 0, DELETE is 1 and READ_ERROR_COUNTERS is 2. The value is
    ''' sent as the first parameter byte.
    ''' </summary>
    Enum INCIDENCES_ACTIONS
        [READ]
        [DELETE]
        [READ_ERROR_COUNTERS]
    End Enum
    Shared Sub RequestIncidences(ByVal Action As INCIDENCES_ACTIONS)
        Dim cmd As New GenIOCommand
        cmd.Command = GenIOCommand.GENIO_COMMANDS.ERRORES
        cmd.Params = New List(Of Byte)
        cmd.Params.Add(Action)
        CurrentAction = Action
        cmd.Params.Add(Date.Now.Day)
        cmd.Params.Add(Date.Now.Month)
        ' The parameters are action, day, month and two-digit year. For example, DELETE on 15
        ' March 2024 sends 1, 15, 3, 24.
        cmd.Params.Add(Date.Now.Year Mod 2000)
        GenIOCommandsManager.Instance.Add(cmd)
    End Sub
    Shared Sub RequestExtendedIncidences()
        Dim cmd As New GenIOCommand
        cmd.Command = GenIOCommand.GENIO_COMMANDS.ERRORES_EXTENDED_DATA
        cmd.Params = New List(Of Byte)
        ' ExtendedPacketIndex is sent as the only byte, so it must be set and fit in a byte before
        ' the call. Nothing here advances it.
        cmd.Params.Add(ExtendedPacketIndex)
        GenIOCommandsManager.Instance.Add(cmd)

    End Sub
End Class
