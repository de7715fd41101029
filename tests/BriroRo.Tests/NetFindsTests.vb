Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports BriroRo
Imports Xunit

''' <summary>
''' The telnet server on a loopback port, and the TCP device and Modbus TCP client against a
''' loopback listener standing in for their peer.
''' </summary>
Public Class NetFindsTests
    Implements IDisposable

    Public Sub New()
        If Common.Log Is Nothing Then Common.Log = NLog.LogManager.GetLogger("tests")
        CardsManager.Managers.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CardsManager.Managers.Clear()
    End Sub

    Private Shared Function FreePort() As Integer
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        FreePort = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
    End Function

    <Fact>
    Public Sub TelnetServer_StartReportsAPortInUse()
        Dim Taken As New TcpListener(IPAddress.Loopback, 0)
        Taken.Start()
        Try
            Dim Server As New TelnetServer With {.EndPoint = "127.0.0.1", .Port = CType(Taken.LocalEndpoint, IPEndPoint).Port}
            Assert.Throws(Of SocketException)(Sub() Server.Start())
        Finally
            Taken.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub TelnetServer_StopEndsItsSessionsAndFreesThePort()
        CardsManager.Managers.Add(New CardsManager())
        Dim Server As New TelnetServer With {.EndPoint = "127.0.0.1", .Port = FreePort()}
        Server.Start()
        Using Session As New TcpClient("127.0.0.1", Server.Port)
            Session.ReceiveTimeout = 5000
            Dim Reader As New StreamReader(Session.GetStream())
            Session.GetStream().Write(Text.Encoding.ASCII.GetBytes("x" & vbCr))
            Do Until Reader.ReadLine().Contains("<Unknown Command>")   ' the session has started: its poll timer is set
            Loop
            Server.Stop()
            Reader.ReadToEnd()                                  ' the session's socket is closed
            Assert.Empty(Server.Clients)
        End Using
        Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", Server.Port))
    End Sub

    <Fact>
    Public Sub TelnetServer_AClientThatFailsToStartLeavesTheServerAccepting()
        ' No card manager at all: starting a session throws
        Dim Server As New TelnetServer With {.EndPoint = "127.0.0.1", .Port = FreePort()}
        Dim Connected As New Concurrent.BlockingCollection(Of TelnetClient)
        AddHandler Server.OnNewClientConnected, Sub(s, c) Connected.Add(c)
        Server.Start()
        Using First As New TcpClient("127.0.0.1", Server.Port), Second As New TcpClient("127.0.0.1", Server.Port)
            Dim Client As TelnetClient = Nothing
            Assert.True(Connected.TryTake(Client, 5000))
            Assert.True(Connected.TryTake(Client, 5000), "the second connection was never accepted")
        End Using
        Server.Stop()
    End Sub

    <Fact>
    Public Sub TCPDevice_WriteWhileDisconnectedConnectsSendsAndReportsTheConnection()
        Dim Peer As New TcpListener(IPAddress.Loopback, 0)
        Peer.Start(1)
        Dim Port = CType(Peer.LocalEndpoint, IPEndPoint).Port
        Dim Device As New TCPDevice With {.Ip = "127.0.0.1", .TCPPort = Port}
        Dim Established As New Threading.ManualResetEventSlim
        AddHandler Device.OnConnectionStablished, Sub(s) Established.Set()
        ' A peer slow to accept (its backlog full for a while), so the device's connect ends on another thread
        Dim Waiting = Enumerable.Range(0, 2).Select(Function(i) New TcpClient("127.0.0.1", Port)).ToList()
        Threading.Tasks.Task.Delay(500).ContinueWith(Sub(t) Waiting.ForEach(Sub(w) Peer.AcceptTcpClient().Close()))
        Try
            Assert.True(Device.Write(New Byte() {1, 2, 3}))
            Using Accepted = Peer.AcceptTcpClient()
                Dim Got(2) As Byte
                Accepted.GetStream().ReadExactly(Got, 0, 3)
                Assert.Equal(New Byte() {1, 2, 3}, Got)
                Assert.True(Established.Wait(5000), "the connect callback never finished")
                Device.Close()
            End Using
        Finally
            Peer.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ModbusTCPClient_WriteMultipleCoilsReportsTheRequestSent()
        Dim Meter As New TcpListener(IPAddress.Loopback, 0)
        Meter.Start()
        Dim Client As New ModbusTCPClient With {.Ip = "127.0.0.1", .Port = CUShort(CType(Meter.LocalEndpoint, IPEndPoint).Port)}
        Try
            Assert.True(Client.Start())
            Using Peer = Meter.AcceptTcpClient()
                Assert.True(Client.WriteMultipleCoils(1, 1, 0, 8, New Byte() {&HFF}))
                Client.StopTimeout()
                Client.Close()
            End Using
        Finally
            Meter.Stop()
        End Try
    End Sub
End Class
