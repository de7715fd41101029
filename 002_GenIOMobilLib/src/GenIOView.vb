Imports System.ComponentModel
Imports System.Collections.ObjectModel

''' <summary>
''' Class for creating the view of the Signal
''' </summary>
Public Class GenIOView
    Implements INotifyPropertyChanged

    Private _Title As String
    ''' <summary>
    ''' Title of the view
    ''' </summary>
    ''' <returns>Name of the view</returns>
    Public Property Title As String
        Get
            Return _Title
        End Get
        Set(value As String)
            _Title = value
            ' PropertyChanged is raised on every set, even when the value is unchanged.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Title"))
        End Set
    End Property

    ''' <summary>
    ''' ItemsSize is set by hand and is not derived from Signals.Count.
    ''' </summary>
    Private _ItemsSize As Integer
    ''' <summary>
    ''' Size of all items
    ''' </summary>
    ''' <returns>ItemsSize</returns>
    Public Property ItemsSize As Integer
        Get
            Return _ItemsSize
        End Get
        Set(value As Integer)
            _ItemsSize = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ItemsSize"))
        End Set
    End Property

    ''' <summary>
    ''' Signal objects
    ''' </summary>
    ''' <returns>Signals</returns>
    Public Property Signals As ObservableCollection(Of Object)

    ''' <summary>
    ''' PropertyChanged Handler
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()
        ' Changes inside Signals notify through ObservableCollection. Replacing the whole
        ' collection raises no PropertyChanged.
        Signals = New ObservableCollection(Of Object)
    End Sub
End Class
