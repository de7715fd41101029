''' <summary>
''' Model for one digital input, the read-only twin of DigitalOutput. StatusProcess sets State from
''' each status reply.
''' </summary>
Public Class DigitalInput
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Dim _Name As String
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

    Private Sub NotifyPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
    End Sub

    ''' <summary>
    ''' The board packs each input in two bits, so all four values can arrive.
    ''' </summary>
    Public Enum STATES
        OFF
        [ON]
        [ERROR]
        [UNKNOWN]
    End Enum
End Class
