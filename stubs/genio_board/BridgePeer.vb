' Stand-in for the remote end of the library's TCP bridge (BridgeDevice): a listener on 127.0.0.1
' that, once the bridge connects, sends "BOARDID=" and a 5-character board id, then passes the bytes
' it is given to the board through the bridge and collects what comes back.
Imports System.Net
Imports System.Net.Sockets
Imports GenIOMobilLib

Public Class BridgePeer
    Implements IDisposable

    Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly Received As New List(Of Byte)
    Private Client As TcpClient

    Public Sub New(BoardId As String)
        Listener.Start()
        Task.Run(Async Function()
                     Client = Await Listener.AcceptTcpClientAsync()
                     Dim stream = Client.GetStream()
                     Dim hello = Text.Encoding.ASCII.GetBytes("BOARDID=" & BoardId)
                     Await stream.WriteAsync(hello, 0, hello.Length)
                     Dim buffer(4095) As Byte
                     Try
                         Do
                             Dim n = Await stream.ReadAsync(buffer, 0, buffer.Length)
                             If n = 0 Then Exit Do
                             SyncLock Received
                                 Received.AddRange(buffer.Take(n))
                             End SyncLock
                         Loop
                     Catch ex As Exception
                         ' The bridge closed the connection.
                     End Try
                 End Function)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Send(Bytes As List(Of Byte))
        Client.GetStream().Write(Bytes.ToArray(), 0, Bytes.Count)
    End Sub

    ''' <summary>Waits for the next whole frame from the board and gives its payload, or Nothing.</summary>
    Public Function ReadFrame(TimeoutMs As Integer) As List(Of Byte)
        Dim parser As New ProtocolDorrerixExtended
        Dim until = Date.Now.AddMilliseconds(TimeoutMs)
        Do
            SyncLock Received
                If parser.Decode(Received) Then Return parser.Payload
            End SyncLock
            Threading.Thread.Sleep(20)
        Loop While Date.Now < until
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Client?.Close()
        Listener.Stop()
    End Sub
End Class
