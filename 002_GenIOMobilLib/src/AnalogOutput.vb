''' <summary>
''' Model for one analog output: a 16-bit value from each status reply.
''' </summary>
Public Class AnalogOutput
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Dim _Name As String
    Dim _Value As UInt16

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
            NotifyPropertyChanged("Name")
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
    Public Property Index As Integer
    Public Sub New(ByVal Index As Integer)
        Me.Index = Index
    End Sub

    Private Sub NotifyPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
    End Sub
End Class
