''' <summary>
''' Models one numbered digital output as a bindable item. Name, State and TestState raise
''' PropertyChanged on each change, and Value mirrors State for binding. The OutputOn and OutputOff
''' commands are built on first access and wrap DoOn and DoOff. Those queue an OUTPUT_ON or
''' OUTPUT_OFF GenIOCommand, carrying the output's 1-based number, on the shared
''' GenIOCommandsManager instance. Queuing a command does not change State here; State changes only
''' when something assigns it.
''' </summary>
Public Class DigitalOutput
    Implements System.ComponentModel.INotifyPropertyChanged


    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Dim _OutputOn As RelayCommand(Of Object)
    Dim _OutputOff As RelayCommand(Of Object)

    Dim _Name As String
    Dim _State As STATES

    Public ReadOnly Property OutputOn As RelayCommand(Of Object)
        Get
            ' The command is created once and cached, so every caller binds to the same object.
            ' CanOn always returns True, so the command is never disabled.
            If _OutputOn Is Nothing Then _OutputOn = New RelayCommand(Of Object)(AddressOf DoOn, AddressOf CanOn)
            Return _OutputOn
        End Get
    End Property
    Public ReadOnly Property OutputOff As RelayCommand(Of Object)
        Get
            If _OutputOff Is Nothing Then _OutputOff = New RelayCommand(Of Object)(AddressOf DoOff, AddressOf CanOff)
            Return _OutputOff
        End Get
    End Property
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
            NotifyPropertyChanged("Name")
        End Set
    End Property
    Public Property State As STATES
        Get
            Return _State
        End Get
        Set(value As STATES)
            _State = value
            NotifyPropertyChanged("State")
            ' Value is computed from State and has no setter, so it must be announced here too, or
            ' bindings to Value would keep showing the old state.
            NotifyPropertyChanged("Value")
        End Set
    End Property
    Public ReadOnly Property Value As Object
        Get
            Return State
        End Get
    End Property
    Public Property Index As Integer
    Public Sub New(ByVal Index As Integer)
        Me.Index = Index
    End Sub
    Dim _TestState As Autotest.AUTOTEST_STATES
    Public Property TestState As Autotest.AUTOTEST_STATES
        Get
            Return _TestState
        End Get
        Set(value As Autotest.AUTOTEST_STATES)
            _TestState = value
            NotifyPropertyChanged("TestState")
        End Set
    End Property
    Public Sub DoOn()
        Dim cmd As New GenIOCommand
        cmd.Command = GenIOCommand.GENIO_COMMANDS.OUTPUT_ON
        cmd.Params = New List(Of Byte)
        ' The number sent is 1-based: Index 0 sends byte 1 and Index 3 sends byte 4. Index + 1 is
        ' converted to Byte, so Index must lie between 0 and 254.
        cmd.Params.Add(Index + 1)

        GenIOCommandsManager.Instance.Add(cmd)
    End Sub
    Public Function CanOn() As Boolean
        Return True
    End Function
    Public Sub DoOff()
        Dim cmd As New GenIOCommand
        cmd.Command = GenIOCommand.GENIO_COMMANDS.OUTPUT_OFF
        cmd.Params = New List(Of Byte)
        cmd.Params.Add(Index + 1)

        GenIOCommandsManager.Instance.Add(cmd)
    End Sub
    Public Function CanOff() As Boolean
        Return True
    End Function

    Private Sub NotifyPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
    End Sub

    Public Enum STATES
        OFF
        [ON]
        [ERROR]
        [UNKNOWN]
    End Enum
End Class
