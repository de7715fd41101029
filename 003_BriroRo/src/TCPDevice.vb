' Wraps a TcpClient as a device whose Connect and Write calls start asynchronous operations and
' block the caller on a shared AutoResetEvent until GeneralCallBack signals it. GeneralCallBack
' decides what finished from the AsyncOp field. After a successful connect it starts a read loop
' in ReadCallBack, which raises OnIncommingData for each chunk and treats a zero-byte read as a
' closed connection. A Write while disconnected keeps the bytes, connects, and the connect
' callback sends them. LocalClose lets ReadCallBack tell a Close from here apart from a remote
' disconnect.
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Sockets
Imports System.Collections.Concurrent
Imports System.Text
Imports System.Threading


Public Class TCPDevice
    Inherits DeviceBase
    Implements INotifyPropertyChanged
    Implements IDevice

    ' vars
    Private oTcpClient As TcpClient
    ''' <summary>
    ''' Set before each BeginConnect/BeginWrite and read by GeneralCallBack instead of
    ''' Result.AsyncState, so only one connect or write can be pending at a time.
    ''' </summary>
    Private AsyncOp As ASYNC_OPERATIONS
    ''' <summary>
    ''' Allocated in GeneralCallBack as New Byte(ReceiveBufferSize) {}, which gives 4097 elements
    ''' for a 4096 ReceiveBufferSize, because VB array bounds are inclusive.
    ''' </summary>
    Private SocketBufferIn() As Byte
    ''' <summary>
    ''' Set by Close so that the zero-byte read after a local close does not raise
    ''' OnConnectionClosed with REMOTE.
    ''' </summary>
    Private LocalClose As Boolean = False
    ''' <summary>
    ''' Only the latest disconnected Write is kept, because ReDim replaces any earlier pending
    ''' bytes.
    ''' </summary>
    Private DataOnConnectionStablished() As Byte

    ''' <summary>
    ''' Connect and Write wait on it, and GeneralCallBack sets it in Finally; being auto-reset, each
    ''' Set releases one waiter.
    ''' </summary>
    Private autoEvent As New AutoResetEvent(False)

    'Data
    Protected BufferIn As String

    'Events
    Public Event OnConnectionStablished(ByVal Sender)
    Public Event OnConnectionFail(ByVal Sender)
    Public Event OnIOError(ByVal Sender As Object, ByVal Operation As ASYNC_OPERATIONS)
    Public Event OnConnectionClosed(ByVal Sender As Object, ByVal Origin As CLOSE_ORIGIN)
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event OnIncommingData(Data As List(Of Byte)) Implements IDevice.IncommingData
    Public Event OnConnectionError(Sender) Implements IDevice.ConnectionError


    Public Property Ip As String = "0.0.0.0"
    Public Property TCPPort As Integer = 0
    Public ReadOnly Property IsConnected As Boolean Implements IDevice.IsConnected
        Get
            Return oTcpClient IsNot Nothing AndAlso oTcpClient.Connected
        End Get
    End Property

    ''' <summary>
    ''' TcpClient.GetStream throws when the client is not connected, so this needs a live
    ''' connection.
    ''' </summary>
    Public ReadOnly Property CanWrite
        Get
            Return oTcpClient.GetStream.CanWrite
        End Get
    End Property

    'props
    Private _Name As String
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
            NotifyPropertyChanged("Name")
        End Set
    End Property

    Private _State As STATES = STATES.IDLE
    Public Property State As STATES
        Get
            Return _State
        End Get
        Set(value As STATES)
            _State = value
            NotifyPropertyChanged("State")
        End Set
    End Property

    ' Methods
    Public Function Connect() As Boolean Implements IDevice.Connect
        Return Connect(Ip, TCPPort)
    End Function
    ''' <summary>
    ''' A bad IP string or port 0 raises OnConnectionFail and returns False before any socket is
    ''' created or any wait starts.
    ''' </summary>
    Public Function Connect(ByVal Ip As String, ByVal TCPPort As UShort) As Boolean

        Dim oIp As Net.IPAddress = Nothing

        If Net.IPAddress.TryParse(Ip, oIp) = False Then
            RaiseEvent OnConnectionFail(Me)
            Return False
        End If

        If TCPPort = 0 Then
            RaiseEvent OnConnectionFail(Me)
            Return False
        End If

        'object Params
        Me.Ip = Ip
        Me.TCPPort = TCPPort
        LocalClose = False

        'Create Client
        oTcpClient = New TcpClient
        oTcpClient.ReceiveBufferSize = 4096

        AsyncOp = ASYNC_OPERATIONS.CONNECT
        oTcpClient.BeginConnect(Ip, TCPPort, AddressOf GeneralCallBack, AsyncOp)

        ' Blocks until GeneralCallBack's Finally sets the event; a failed EndConnect has already
        ' raised OnConnectionFail, and Connected then gives False.
        autoEvent.WaitOne()

        'Check
        If oTcpClient.Connected = False Then
            Return False
        Else
            Return True
        End If

    End Function

    Public Enum ASYNC_OPERATIONS
        CONNECT
        READ
        WRITE
    End Enum

    Public Function Write(ByVal Data As String) As Boolean Implements IDevice.Write

        ' Encoding.Default is platform-dependent, so the bytes sent for non-ASCII text vary by
        ' runtime.
        Dim OBytes() As Byte = Text.Encoding.Default.GetBytes(Data)
        Return Write(OBytes)

    End Function

    Public Function Write(ByVal Bytes() As Byte) As Boolean Implements IDevice.Write

        Dim Client As TcpClient = oTcpClient                            'ReadCallBack may set the field to Nothing meanwhile
        If Client IsNot Nothing AndAlso Client.Connected Then
            AsyncOp = ASYNC_OPERATIONS.WRITE
            Client.GetStream.BeginWrite(Bytes, 0, Bytes.Length, AddressOf GeneralCallBack, AsyncOp)
            ' Waits for EndWrite; a write failure surfaces only through OnIOError, and the return
            ' value is still True.
            autoEvent.WaitOne()
            Return True
        Else
            'kepp data until connection stablishs
            ReDim DataOnConnectionStablished(Bytes.Length - 1)
            Array.Copy(Bytes, DataOnConnectionStablished, Bytes.Length)
            ' The pending bytes are sent from GeneralCallBack only if the connect succeeds.
            Return Connect()
        End If

    End Function

    Public Function Close() As Boolean Implements IDevice.Close

        If oTcpClient IsNot Nothing AndAlso oTcpClient.Connected Then

            Me.oTcpClient.Close()
            ' Set after the close; ReadCallBack checks it when its outstanding read ends with zero
            ' bytes.
            LocalClose = True
            RaiseEvent OnConnectionClosed(Me, CLOSE_ORIGIN.LOCAL)

        End If

        ' State goes to IDLE even when there was no open connection.
        State = STATES.IDLE
        Return True


    End Function


    Public Function ShallowCopy() As TCPDevice
        ' MemberwiseClone copies references, so the copy shares the TcpClient, the AutoResetEvent
        ' and the buffers with this instance.
        Return DirectCast(Me.MemberwiseClone(), TCPDevice)
    End Function

    Public Sub Flush()

        oTcpClient.GetStream().Flush()
    End Sub


    Public Sub NotifyPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
    End Sub

    ' Callback de Conexión a la estación + Callbacks de lecturas y escrituras.
    Public Sub GeneralCallBack(ByVal Result As IAsyncResult)

        Try


            Select Case AsyncOp
                Case ASYNC_OPERATIONS.CONNECT
                    oTcpClient.EndConnect(Result)
                    State = STATES.ONLINE
                    Me.SocketBufferIn = New Byte(oTcpClient.ReceiveBufferSize) {}
                    'Start Read
                    oTcpClient.GetStream.BeginRead(SocketBufferIn, 0, SocketBufferIn.Length, AddressOf ReadCallBack, SocketBufferIn)

                    'write Pending Data (here, not through Write, whose wait on autoEvent would compete with Connect's)
                    If DataOnConnectionStablished IsNot Nothing Then
                        ' Sent after BeginRead so that replies are already being read; the field
                        ' is cleared so the bytes go out once.
                        oTcpClient.GetStream.Write(DataOnConnectionStablished, 0, DataOnConnectionStablished.Length)
                        DataOnConnectionStablished = Nothing
                    End If
                    RaiseEvent OnConnectionStablished(Me)
                Case ASYNC_OPERATIONS.WRITE
                    oTcpClient.GetStream.EndWrite(Result)
            End Select

        Catch ex As Exception
            ' A failed connect also sets State to ERROR; a failed write raises OnIOError with
            ' WRITE.
            Select Case AsyncOp
                Case ASYNC_OPERATIONS.CONNECT
                    State = STATES.ERROR
                    RaiseEvent OnConnectionFail(Me)
                Case ASYNC_OPERATIONS.WRITE
                    RaiseEvent OnIOError(Me, AsyncOp)
            End Select
        Finally
            ' Runs on success and failure alike, so a caller waiting in Connect or Write is always
            ' released.
            autoEvent.Set()
        End Try

    End Sub


    Public Sub ReadCallBack(ByVal Result As IAsyncResult)

        ' Abortada por escritura + cierre del socket ó por cierre de la conexión. Para averiguarlo hay que mirar
        ' si el socket sigue funcionando. 
        ' No debería de entrar nunca el Shutdown


        'Check Connection here after closing
        Dim ReadBytes As Integer
        Try

            ' EndRead returns 0 on a graceful remote close; if it throws, ReadBytes stays 0 and
            ' the close path below runs.
            ReadBytes = oTcpClient.GetStream.EndRead(Result)

        Catch oex As Exception
            RaiseEvent OnIOError(Me, ASYNC_OPERATIONS.READ)
        End Try

        ' Clearing oTcpClient makes IsConnected False, and a later Write then reconnects; the loop
        ' stops here without a new BeginRead.
        If ReadBytes = 0 Then

            'local Closing or error
            If LocalClose = False Then
                State = STATES.IDLE
                RaiseEvent OnConnectionClosed(Me, CLOSE_ORIGIN.REMOTE)

            End If

            'Close
            oTcpClient = Nothing
            Exit Sub

        End If

        'Read frame
        Try

            ' AsyncState is the same buffer that was passed to BeginRead.
            SocketBufferIn = Result.AsyncState
            ' Take(ReadBytes) passes only the bytes received; for example, 10 bytes read into the
            ' 4097-byte buffer give a 10-element list.
            RaiseEvent OnIncommingData(SocketBufferIn.Take(ReadBytes).ToList)
            ' Issues the next read on the same buffer, keeping the loop running until a zero-byte
            ' read or an exception.
            If oTcpClient.Connected = True Then
                oTcpClient.GetStream.BeginRead(SocketBufferIn, 0, SocketBufferIn.Length, AddressOf ReadCallBack, SocketBufferIn)
            End If
        Catch ex As Exception
            RaiseEvent OnIOError(Me, ASYNC_OPERATIONS.READ)
        End Try


    End Sub

End Class
