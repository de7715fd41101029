' Wraps a serial port as an IDevice. Connect checks the port name against the ports the system
' reports and rejects a zero baud rate, then opens a new SerialPort. Write sends text or bytes
' only while the port is open. Each DataReceived event reads the bytes waiting at that moment and
' passes them on as IncommingData. Close closes the port, reports a local closure and resets State
' and StateText. Property setters raise PropertyChanged for binding.
Imports System.ComponentModel
Imports System.IO.Ports

Public Class USBDevice
    Inherits DeviceBase
    Implements IDevice, INotifyPropertyChanged

#Region "'Private Members'"
    Private WithEvents oUSBClient As SerialPort
    Dim LocalClose As Boolean = False
    Protected BufferIn As String
#End Region

#Region "'Events'"
    Public Event OnConnectionStablished(ByVal Sender As Object)
    Public Event OnConnectionFail(ByVal Sender As Object)
    Public Event OnConnectionClosed(ByVal Sender As Object, ByVal Origin As CLOSE_ORIGIN)
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Event IncommingData As IDevice.IncommingDataEventHandler Implements IDevice.IncommingData
    Public Event ConnectionError As IDevice.ConnectionErrorEventHandler Implements IDevice.ConnectionError
#End Region

#Region "'Public Properties'"
    Public Property Comm As String = "0.0.0.0"
    Public Property Bauds As UInteger = 0
    Public ReadOnly Property IsConnected As Boolean Implements IDevice.IsConnected
        Get

            Return Not oUSBClient Is Nothing AndAlso oUSBClient.IsOpen

        End Get
    End Property
    Public ReadOnly Property CanWrite As Object
        Get
            Return Not oUSBClient Is Nothing AndAlso oUSBClient.IsOpen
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
    Private _Name As String

    Public Property State As DeviceBase.STATES
        Get
            Return _State
        End Get
        Set(value As DeviceBase.STATES)
            _State = value
            NotifyPropertyChanged("State")
        End Set
    End Property
    Private _State As STATES = DeviceBase.STATES.IDLE

    Public Property StateText As String
        Get
            Return _StateText
        End Get
        Set(value As String)
            _StateText = value
            NotifyPropertyChanged("StateText")
        End Set
    End Property
    Private _StateText As String = My.Resources.GenIOMsg.DevConnectionClosed
#End Region

#Region "'Public Methods'"

    Public Function Connect() As Boolean Implements IDevice.Connect
        Return Connect(Comm, Bauds)
    End Function

    Public Function Connect(ComPort As String, Bauds As UInteger) As Boolean
        ' The name must match one of the system's port names exactly, such as "COM3".
        If Not SerialPort.GetPortNames.Contains(ComPort) Then
            RaiseEvent OnConnectionFail(Me)
            Return False
        End If

        If Bauds = 0 Then
            RaiseEvent OnConnectionFail(Me)
            Return False
        End If


        ' The values are stored before opening, so a later parameterless Connect retries the same
        ' port even if this open fails.
        Comm = ComPort
        Me.Bauds = Bauds
        ' A port still open from an earlier Connect is closed first, so it can be opened again.
        If IsConnected Then Close()
        oUSBClient = New SerialPort

        oUSBClient.PortName = ComPort

        oUSBClient.BaudRate = Bauds

        oUSBClient.ReadBufferSize = 4096


        Log.Info(My.Resources.GenIOMsg.LogOpeningConnection, Name, ComPort, Bauds)
        Try
            ' Open errors such as a busy or missing port are logged and reported through
            ' OnConnectionFail with a False result instead of being thrown.
            oUSBClient.Open()
        Catch ex As Exception
            Log.Error(My.Resources.GenIOMsg.LogOpenPortFail, ComPort, ex.Message)
            RaiseEvent OnConnectionFail(Me)
            Return False
        End Try
        Return True
    End Function

    Public Function Write(Data As String) As Boolean Implements IDevice.Write
        ' Text is converted with Encoding.Default, so bytes sent for non-ASCII characters depend
        ' on that encoding.
        Dim Bytes() As Byte = System.Text.Encoding.Default.GetBytes(Data)
        Return Write(Bytes)
    End Function

    Public Function Write(Bytes() As Byte) As Boolean Implements IDevice.Write
        Try
            ' A port that is not open gives False without any event; only an exception during the
            ' write raises ConnectionError.
            If Not oUSBClient Is Nothing AndAlso oUSBClient.IsOpen Then
                oUSBClient.Write(Bytes, 0, Bytes.Length)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            If SerialPort.GetPortNames.Contains(oUSBClient.PortName) Then
            End If
            RaiseEvent ConnectionError(Me)
            Return False
        End Try
    End Function


    Public Function Close() As Boolean Implements IDevice.Close
        ' A port that was never opened or is already closed raises no OnConnectionClosed, but
        ' State and StateText are still reset and the result is always True.
        If Not oUSBClient Is Nothing AndAlso oUSBClient.IsOpen Then
            Try
                oUSBClient.Close()
            Catch ex As Exception

            End Try
            LocalClose = True
            RaiseEvent OnConnectionClosed(Me, DeviceBase.CLOSE_ORIGIN.LOCAL)
        End If

        State = STATES.IDLE
        StateText = My.Resources.GenIOMsg.DevConnectionClosed
        Return True
    End Function

    Public Sub Flush()

        If Not oUSBClient Is Nothing AndAlso oUSBClient.IsOpen Then
            ' Reading and discarding the existing input empties the receive buffer so earlier data
            ' is not mixed with later replies.
            oUSBClient.ReadExisting()
        End If

    End Sub

    Public Sub NotifyPropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
    End Sub


#End Region

#Region "'Private Methods'"


    Private Sub oUSBClient_DataReceived(sender As Object, e As SerialDataReceivedEventArgs) Handles oUSBClient.DataReceived

        ' BytesToRead is a snapshot: bytes that arrive after it are handled by a later event, and
        ' a count of 0 gives an empty array and an empty list.
        Dim Lon As Integer = oUSBClient.BytesToRead
        Dim ByteBuffer(Lon - 1) As Byte

        oUSBClient.Read(ByteBuffer, 0, Lon)
        ' SerialPort raises DataReceived on a secondary thread, so IncommingData handlers also run
        ' off the caller's thread.
        RaiseEvent IncommingData(ByteBuffer.ToList)

    End Sub


#End Region

#Region "'Public Methods'"
    ''' <summary>
    ''' The port must already have been created by Connect; it is closed and reopened at the new
    ''' rate, while the Bauds property keeps its old value for later Connect calls.
    ''' </summary>
    Public Function ChangeSpeed(BaudRate As Integer) As Boolean
        oUSBClient.Close()
        oUSBClient.BaudRate = BaudRate
        oUSBClient.Open()
        Return True
    End Function
#End Region

End Class
