Imports System.IO.Ports

''' <summary>
''' Serial port transport of the serial server link. It opens the port name it is given (Comm),
''' also one the system does not list, such as a pseudo-terminal.
''' </summary>
Public Class SerialDevice
    Inherits DeviceBase
    Implements IDevice

    Private WithEvents oPort As SerialPort

    Public Event IncommingData As IDevice.IncommingDataEventHandler Implements IDevice.IncommingData
    Public Event ConnectionError As IDevice.ConnectionErrorEventHandler Implements IDevice.ConnectionError

    Public Property Comm As String
    Public Property Bauds As UInt32
    ''' <summary>The port drives an RS485 line</summary>
    Public Property Is485 As Boolean

    Public ReadOnly Property IsConnected As Boolean Implements IDevice.IsConnected
        Get
            Return oPort IsNot Nothing AndAlso oPort.IsOpen
        End Get
    End Property

    Public Function Connect() As Boolean Implements IDevice.Connect
        Try
            oPort = New SerialPort(Comm, CInt(Bauds)) With {.ReadBufferSize = 4096}
            oPort.Open()
            Return True
        Catch ex As Exception
            Log.Error($"Serial port {Comm} cannot be opened: {ex.Message}")
            RaiseEvent ConnectionError(Me)
            Return False
        End Try
    End Function

    Public Function Write(Data As String) As Boolean Implements IDevice.Write
        Return Write(System.Text.Encoding.Default.GetBytes(Data))
    End Function

    Public Function Write(Bytes() As Byte) As Boolean Implements IDevice.Write
        If Not IsConnected Then Return False
        Try
            oPort.Write(Bytes, 0, Bytes.Length)
            Return True
        Catch ex As Exception
            RaiseEvent ConnectionError(Me)
            Return False
        End Try
    End Function

    Public Function Close() As Boolean Implements IDevice.Close
        If oPort IsNot Nothing Then oPort.Close()
        Return True
    End Function

    Private Sub oPort_DataReceived(sender As Object, e As SerialDataReceivedEventArgs) Handles oPort.DataReceived
        Dim Port = CType(sender, SerialPort), Count As Integer, Buffer() As Byte
        Try
            Count = Port.BytesToRead
            ReDim Buffer(Count - 1)
            Count = Port.Read(Buffer, 0, Count)
        Catch ex As Exception When Not Port.IsOpen OrElse TypeOf ex Is InvalidOperationException  'Closed while this event was on its way (IsOpen may still read True during Close)
            Return
        End Try
        RaiseEvent IncommingData(Buffer.Take(Count).ToList())
    End Sub
End Class
