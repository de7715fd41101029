Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports BriroRo
Imports Xunit

''' <summary>
''' Cards, frames and links of the core: what a card or frame reads back, comparisons of the
''' queued command cards, the profile's polling, the serial server's queue under a busy board and
''' the OCPP links.
''' </summary>
Public Class CardsFindsTests

    Shared Sub New()
        Common.Log = NLog.LogManager.GetLogger("tests")
    End Sub

    <Fact>
    Public Sub CommandCards_CompareAsEqualOnlyWithTheSameOwnerAndPayload()
        Dim Same = Sub(a As IComparable, b As IComparable, c As IComparable)
                       Assert.Equal(0, a.CompareTo(b))
                       Assert.NotEqual(0, a.CompareTo(c))
                   End Sub
        Same(New CardCommand With {.Owner = 3, .Payload = New List(Of Byte) From {1, 2}}, New CardCommand With {.Owner = 3, .Payload = New List(Of Byte) From {1, 2}},
             New CardCommand With {.Owner = 3, .Payload = New List(Of Byte) From {1, 3}})
        Same(New CardSTMCommand With {.Owner = 3, .Payload = New List(Of Byte) From {1}}, New CardSTMCommand With {.Owner = 3, .Payload = New List(Of Byte) From {1}},
             New CardSTMCommand With {.Owner = 4, .Payload = New List(Of Byte) From {1}})
        Same(New CardSUICommand With {.Owner = 3, .Payload = New List(Of Byte) From {1}}, New CardSUICommand With {.Owner = 3, .Payload = New List(Of Byte) From {1}},
             New CardSUICommand With {.Owner = 3, .Payload = New List(Of Byte) From {2}})
        Same(New CardUPDCommand With {.Owner = 3, .Payload = New List(Of Byte) From {1}}, New CardUPDCommand With {.Owner = 3, .Payload = New List(Of Byte) From {1}},
             New CardUPDCommand With {.Owner = 3, .Payload = New List(Of Byte) From {1, 1}})
    End Sub

    <Fact>
    Public Sub CardDeviceId_DecodesWhatItEncodes()
        Dim Card As New CardDeviceId With {.TicketId = "T1", .Device = CardDeviceId.DEVICES.IO485, .Id = 7, .Name = "VER[1.00]"}
        Dim Decoded As New CardDeviceId
        Decoded.DecodeBin(Card.EncodeBin())
        Assert.Equal(7, Decoded.Id)
        Assert.Equal("VER[1.00]", Decoded.Name.TrimEnd(ChrW(0)))
    End Sub

    <Fact>
    Public Sub ProtocolDorrerix_ShortFrameOf256BytesRoundTrips()
        Dim Payload = Enumerable.Range(0, 256).Select(Function(i) CByte(i)).ToList()
        Dim Rx As New BriroRo.ProtocolDorrerix
        Assert.True(Rx.Decode(New BriroRo.ProtocolDorrerix().Encode(Payload)))
        Assert.Equal(Payload, Rx.Payload)
    End Sub

    <Fact>
    Public Sub ProtocolModbusRTU_AReplyWithNoRegistersIsReadAndTheNextOneToo()
        Dim Rx As New ProtocolModbusRTU
        Rx.SetAddress(1)
        Assert.True(Rx.Decode(New List(Of Byte) From {1, 3, 0, 32, 240}))
        Assert.Empty(Rx.Payload)
        Assert.True(Rx.Decode(New List(Of Byte) From {1, 3, 2, 0, 7, 249, 134}))
        Assert.Equal(New Byte() {0, 7}, Rx.Payload.ToArray())
    End Sub

    <Fact>
    Public Sub CardProfile_StopInAPollEndsThePolling()
        Dim Profile As New CardProfile With {.PollingTime = 50, .Payload = New List(Of Byte)}
        Dim Polls = 0
        AddHandler Profile.OnPollTime, Sub(s)
                                           Threading.Interlocked.Increment(Polls)
                                           Profile.Stop()
                                       End Sub
        Profile.Start()
        Threading.Thread.Sleep(600)
        Assert.Equal(1, Polls)
    End Sub

    <Fact>
    Public Sub SerialServer_ABusyBoardGetsTheAcknowledgedCardOnce()
        Dim Dir = Directory.CreateTempSubdirectory("em-busy").FullName
        Dim Stubs = AppContext.BaseDirectory
        Do Until Directory.Exists(Path.Combine(Stubs, "stubs", "bin"))
            Stubs = Path.GetDirectoryName(Stubs)
        Loop
        Dim Link = Path.Combine(Dir, "stm")
        Dim BoardLog = Path.Combine(Dir, "board.log")
        Dim Profiles = Function(Owner As Integer) As Integer
                           If Not File.Exists(BoardLog) Then Return 0
                           Using r As New StreamReader(New FileStream(BoardLog, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                               Return r.ReadToEnd().Split(vbLf).Count(Function(l) l.Contains($"RX PROFILE owner={Owner} "))
                           End Using
                       End Function
        ' The board reports a CPU load of 95 in each ACK, so the program waits 3 s before its next card.
        Using Board = Process.Start(New ProcessStartInfo("python3", $"{Path.Combine(Stubs, "stubs", "stm_board.py")} --link {Link} --log {BoardLog} --cpu-load 95") With {.RedirectStandardInput = True, .RedirectStandardOutput = True})
            Try
                BoardLinkFixture.WaitFor(Function() File.Exists(Link), "the board's port")
                Dim Client As New SerialServerClient
                Assert.True(Client.Start(Link))
                Dim Profile = Function(Owner As Byte) New CardProfile With {.Owner = Owner, .DeviceType = CardProfile.DEVICE_TYPES.METER, .Address = Owner, .Payload = New List(Of Byte) From {10}}
                Client.SendCard(Profile(7))
                BoardLinkFixture.WaitFor(Function() Profiles(7) = 1, "the first card", 10)
                Threading.Thread.Sleep(500)
                Client.SendCard(Profile(8))
                BoardLinkFixture.WaitFor(Function() Profiles(8) = 1, "the second card", 10)
                Assert.Equal(1, Profiles(7))
                Client.Close()
            Finally
                Board.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub OCPPStation_MeterValuesWithReactivePowerAreRead()
        Dim Station As New OCPPChargePointClient(Nothing) With {.BoxId = "X"}
        Dim Raised As IOCPPCommand = Nothing
        AddHandler Station.OnOCPPChargePointRequestReceived, Sub(s, b, c) Raised = c
        Assert.True(Station.Decode("[2,""m1"",""MeterValues"",{""connectorId"":1,""meterValue"":[{""timestamp"":""2026-01-01T00:00:00Z"",""sampledValue"":[{""value"":""120"",""measurand"":""Power.Reactive.Import"",""unit"":""var""}]}]}]"))
        Assert.Equal(CPSampledValue.MEASURANDS.Power_Reactive_Import, CType(Raised, CPMeterValues).Request.MeterValue(0).SampledValue(0).Measurand)
    End Sub

    <Fact>
    Public Sub OCPPProvider_CloseDuringTheWaitAfterADropKeepsTheLinkClosed()
        Dim L As New Sockets.TcpListener(IPAddress.Loopback, 0)
        L.Start()
        Dim Port = CType(L.LocalEndpoint, IPEndPoint).Port
        L.Stop()
        Dim Accepted = 0
        Using Server As New HttpListener
            Server.Prefixes.Add($"http://127.0.0.1:{Port}/")
            Server.Start()
            Task.Run(Async Function()
                         Try
                             Do
                                 Dim Ctx = Await Server.GetContextAsync()
                                 Dim Ws = (Await Ctx.AcceptWebSocketAsync("ocpp1.6")).WebSocket
                                 ' The first link is dropped by the server.
                                 If Threading.Interlocked.Increment(Accepted) = 1 Then Await Ws.CloseAsync(WebSockets.WebSocketCloseStatus.NormalClosure, "bye", Nothing)
                             Loop
                         Catch ex As Exception
                         End Try
                     End Function)
            Dim Provider As New OCPPProviderClient With {.Owner = "X"}
            Provider.Connect($"ws://127.0.0.1:{Port}/ocpp/X")
            OCPPLinkFixture.WaitFor(Function() Accepted = 1 AndAlso Provider.WebSocketStatus = WebSocket4Net.WebSocketState.Closed, "the dropped link", 10)
            Provider.Close(False)
            Threading.Thread.Sleep(11000)
            Assert.Equal(1, Accepted)
        End Using
    End Sub
End Class

''' <summary>
''' OCPP-J stations on a fresh link fixture: no point's link to the central system is open yet.
''' </summary>
<Collection("installations")>
Public Class CardsFindsOCPPLinkTests
    Implements IClassFixture(Of OCPPLinkFixture)

    Private ReadOnly Link As OCPPLinkFixture
    Private ReadOnly Site As Installation

    Public Sub New(Fixture As OCPPLinkFixture)
        Link = Fixture
        Site = InstallationsManager.Installations(1)
    End Sub

    <Fact>
    Public Sub AStationsRequestIsRelayedWhenItsDroppedLinkOpensAgain()
        Dim Point = Site.CPManager.ChargePoints("CPD")
        Point.OCPPProviderConnect()
        OCPPLinkFixture.WaitFor(Function() Point.OCPPProvider.IsConnected, "the link")
        Point.OCPPProvider.Close(False)
        OCPPLinkFixture.WaitFor(Function() Point.OCPPProvider.WebSocketStatus = WebSocket4Net.WebSocketState.Closed, "the closed link")
        Point.ProcessHeartbeatNotification(New CPHeartbeat With {.TicketId = "hb-1"})
        OCPPLinkFixture.WaitFor(Function() Link.Central.Output.Contains("""hb-1"",""Heartbeat"""), "the heartbeat at the central system", 10)
    End Sub

    <Fact>
    Public Sub GetConfigurationByKeyNameReachesTheStation()
        Dim Point = Site.CPManager.ChargePoints("CPC")
        Using Station As New StandInProcess(Link, $"station ws://127.0.0.1:{Link.Port}/ocpp/CPC TAGC --idle")
            OCPPLinkFixture.WaitFor(Function() Station.Output.Contains("""Heartbeat"""), "the station's boot")
            Assert.True(Point.CmdGetConfiguration("SetupModel"))
            OCPPLinkFixture.WaitFor(Function() Station.Output.Contains("""GetConfiguration"",{""key"":[""SetupModel""]}"), "the GetConfiguration")
        End Using
    End Sub
End Class
