''' <summary>
''' Holds one named incidence-group counter as bindable Name and Value, plus a shared request that
''' asks the device for error counters. RequestIncidencesGroups sends the same ERRORES command as
''' Incidence.RequestIncidences. It sets both its own shared CurrentAction and Incidence's.
''' </summary>
Public Class IncidenceGroup
    Implements System.ComponentModel.INotifyPropertyChanged


    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Dim _Name As String
    Dim _Value As UInt32

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
            NotifyPropertyChanged("Name")
        End Set
    End Property
    Public Property Value As UInt32
        Get
            Return _Value
        End Get
        Set(value As UInt32)
            _Value = value
            NotifyPropertyChanged("Value")
        End Set
    End Property
    Public Property Index As Integer
    Shared Property CurrentAction As INCIDENCESGROUP_ACTIONS = INCIDENCESGROUP_ACTIONS.READ
    Public Sub New(ByVal Index As Integer)
        Me.Index = Index
    End Sub
    Private Sub NotifyPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
    End Sub
    Enum INCIDENCESGROUP_ACTIONS
        ''' <summary>
        ''' READ is tied to Incidence's READ_ERROR_COUNTERS. The first parameter byte is therefore
        ''' 2, the same request code Incidence.RequestIncidences sends for a counter read.
        ''' </summary>
        [READ] = Incidence.INCIDENCES_ACTIONS.READ_ERROR_COUNTERS
    End Enum
    Shared Sub RequestIncidencesGroups(ByVal Action As INCIDENCESGROUP_ACTIONS)
        Dim cmd As New GenIOCommand
        cmd.Command = GenIOCommand.GENIO_COMMANDS.ERRORES
        cmd.Params = New List(Of Byte)
        cmd.Params.Add(Action)
        CurrentAction = Action
        cmd.Params.Add(Date.Now.Day)
        cmd.Params.Add(Date.Now.Month)
        cmd.Params.Add(Date.Now.Year Mod 2000)
        ' Incidence.CurrentAction is also set, so both classes agree that the pending action is a
        ' counter read. For example, READ on 1 January 2025 sends the bytes 2, 1, 1, 25.
        Incidence.CurrentAction = Incidence.INCIDENCES_ACTIONS.READ_ERROR_COUNTERS
        GenIOCommandsManager.Instance.Add(cmd)
    End Sub
End Class
