Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.WebSockets
Imports System.Text
Imports BriroRo
Imports DataStore.Models
Imports Xunit

''' <summary>
''' OCPP 1.6-J stations (Points with Address 0) joined as the program joins them: a websocket on
''' 127.0.0.1 whose accepted sockets go to OCPPChargePointClient and ChargePoint.SetOCPPChannel as
''' SocketWare hands them. CPA and CPC are answered by the program itself; CPB and CPD have a
''' ServerUri at the central system stand-in. Stations and the central system are stubs/ocpp's stand-ins.
''' </summary>
Public Class OCPPLinkFixture
    Implements IDisposable

    Public ReadOnly Dir As String = Directory.CreateTempSubdirectory("em-ocpp").FullName
    Public ReadOnly StandIn As String
    Public ReadOnly Port As Integer = FreePort()
    Public ReadOnly CentralPort As Integer = FreePort()
    Public ReadOnly Central As StandInProcess
    Private ReadOnly Listener As New HttpListener

    Public Sub New()
        Dim Root = AppContext.BaseDirectory
        Do Until Directory.Exists(Path.Combine(Root, "stubs", "ocpp"))
            Root = Path.GetDirectoryName(Root)
        Loop
        StandIn = Path.Combine(Root, "stubs", "ocpp", "bin", "Debug", "net10.0", "OcppStandIn.dll")
        If Not File.Exists(StandIn) Then
            Using Build = Process.Start("dotnet", $"build ""{Path.Combine(Root, "stubs", "ocpp")}"" -v q")
                Build.WaitForExit()
            End Using
        End If
        LoggerManager.Start(Path.Combine(Dir, "${shortdate}.log"), "info", "", "")
        TicketManager.Init()
        CPTunning.AwaitCarReponse = 3600
        CPTunning.MeterValueSampleInterval = 60
        BalancerTunning.ResetCycleMinutes = 1
        BalancerTunning.PollingCycleMinutes = 1
        BalancerTunning.ResyncroCycleMinutes = 10
        TestDatabase.Create(Dir, $"
INSERT INTO Installations VALUES (1, 'OCPP site', 63, 50, 0, 'TRIPHASIC', 100, 10);
INSERT INTO Points (Id, BoxId, InstallationId, Address, Channel, Protocol, ServerUri, PollingInterval, MaxBoxCurrent) VALUES
 (1, 'CPA', 1, 0, 1, 'DORRERIX', NULL, 2500, 16), (2, 'CPB', 1, 0, 1, 'DORRERIX', 'ws://127.0.0.1:{CentralPort}/ocpp/', 2500, 16),
 (3, 'CPC', 1, 0, 1, 'DORRERIX', NULL, 2500, 16), (4, 'CPD', 1, 0, 1, 'DORRERIX', 'ws://127.0.0.1:{CentralPort}/ocpp/', 2500, 16);
INSERT INTO Connectors VALUES ('CPA', 1, 'CPA-1', 'R', 6, 16, 0), ('CPB', 1, 'CPB-1', 'S', 6, 16, 0), ('CPC', 1, 'CPC-1', 'T', 6, 16, 0), ('CPD', 1, 'CPD-1', 'R', 6, 16, 0);")
        CardsManager.Managers.Clear()
        CardsManager.Managers.Add(New CardsManager())
        TestDatabase.ForgetInstallations()
        InstallationsManager.Load(1)

        Listener.Prefixes.Add($"http://127.0.0.1:{Port}/")
        Listener.Start()
        Task.Run(Function() AcceptAsync())
        Central = New StandInProcess(Me, $"central {CentralPort} --no-stdin")
        WaitFor(Function() Central.Output.Contains("listening"), "the central system")
    End Sub

    ''' <summary>What SocketWare does with a station's websocket.</summary>
    Private Async Function AcceptAsync() As Task
        Do
            Dim Ctx As HttpListenerContext
            Try
                Ctx = Await Listener.GetContextAsync()
            Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
                Return
            End Try
            Dim Unused = Task.Run(Async Function()
                                      Dim BoxId = Ctx.Request.Url.AbsolutePath.TrimEnd("/"c).Split("/"c).Last()
                                      Dim Ws = Await Ctx.AcceptWebSocketAsync("ocpp1.6")
                                      Dim Client = New OCPPChargePointClient(Ws.WebSocket)
                                      InstallationsManager.Installations(1).CPManager.ChargePoints(BoxId).SetOCPPChannel(Client)
                                      Await Client.Receive()
                                      Ws.WebSocket.Dispose()
                                  End Function)
        Loop
    End Function

    Private Shared Function FreePort() As Integer
        Dim L As New Sockets.TcpListener(IPAddress.Loopback, 0)
        L.Start()
        FreePort = CType(L.LocalEndpoint, IPEndPoint).Port
        L.Stop()
    End Function

    Public Shared Sub WaitFor(Condition As Func(Of Boolean), What As String, Optional Seconds As Integer = 30)
        Dim Until = Date.Now.AddSeconds(Seconds)
        Do Until Condition()
            If Date.Now > Until Then Throw New TimeoutException("waiting for " & What)
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Cp In InstallationsManager.Installations(1).CPManager.ChargePoints.Values
            Cp.OCPPProvider.Close(False)
        Next
        Central.Dispose()
        Listener.Stop()
        CardsManager.Managers.Clear()
        ' UpdateFirmware leaves a location pending for the program's firmware check.
        Installation.UpdStart = Nothing
        GetType(LinuxManager).GetField("FTPLocation", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub
End Class

''' <summary>A stand-in of stubs/ocpp (station or central) with its stdout kept.</summary>
Public Class StandInProcess
    Implements IDisposable

    Private ReadOnly Lines As New StringBuilder
    Public ReadOnly Proc As Process

    Public Sub New(Fixture As OCPPLinkFixture, Args As String)
        Proc = New Process With {.StartInfo = New ProcessStartInfo("dotnet", $"""{Fixture.StandIn}"" {Args}") With {.RedirectStandardOutput = True}}
        AddHandler Proc.OutputDataReceived, Sub(s, e)
                                                SyncLock Lines
                                                    Lines.AppendLine(e.Data)
                                                End SyncLock
                                            End Sub
        Proc.Start()
        Proc.BeginOutputReadLine()
    End Sub

    Public ReadOnly Property Output As String
        Get
            SyncLock Lines
                Return Lines.ToString()
            End SyncLock
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Proc.HasExited Then Proc.Kill()
    End Sub
End Class

<Collection("installations")>
Public Class OCPPLinkTests
    Implements IClassFixture(Of OCPPLinkFixture)

    Private ReadOnly Link As OCPPLinkFixture
    Private ReadOnly Site As Installation

    Public Sub New(Fixture As OCPPLinkFixture)
        Link = Fixture
        Site = InstallationsManager.Installations(1)
    End Sub

    <Fact>
    Public Sub AStationIsAnsweredStoredAndBalanced()
        Dim Connector = Site.CPManager.ChargePoints("CPA").Connectors(0)
        ' Decimal meter values, a register above 65535 Wh and transactionData are all normal input.
        Using Station As New StandInProcess(Link, $"station ws://127.0.0.1:{Link.Port}/ocpp/CPA TAGA --delay 300 --meters 20 --decimals --meter-start 70000 --transaction-data")
            OCPPLinkFixture.WaitFor(Function() Connector.IsCharging AndAlso Connector.TransactionId <> 0, "the charge")
            Dim Id = Connector.TransactionId
            Site.Balancers(IInstallation.PHASES.TRIPHASIC).ForceCanBalance(True)
            OCPPLinkFixture.WaitFor(Function() Station.Output.Contains("(TxProfile) on connector 1"), "the balancer's charging profile")
            Assert.True(Station.Proc.WaitForExit(60000))
            Assert.Equal(0, Station.Proc.ExitCode)

            Dim Stored = New DbStore().GetTransactionInfo(CUInt(Id), "CPA")
            Assert.Equal("TAGA", Stored.Tag)
            Assert.NotNull(Stored.To)
            Assert.InRange(Stored.Energy, 70001, 80000)
            Using Db As New puntsContext
                Dim Events = Db.Events.Where(Function(e) e.BoxId = "CPA").Select(Function(e) e.Event).ToList()
                Assert.Equal({"STATUS_NOTIFICATION", "START_TRANSACTION", "METER_VALUES", "STOP_TRANSACTION"}, Events.Distinct())
                Assert.Contains(Db.MeterValues.Where(Function(m) m.BoxId = "CPA" AndAlso m.TransactionId = Id).ToList(), Function(m) m.Power = 3680 AndAlso m.Energy > 70000)
                Dim States = Db.ConnectorsState.Where(Function(s) s.BoxId = "CPA").OrderBy(Function(s) s.EventId).Select(Function(s) s.Status).ToList()
                Assert.Equal({"Available", "Preparing", "Charging", "Available"}, States.Where(Function(x, i) i = 0 OrElse States(i - 1) <> x))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ANewChargeKeepsTheMeterValuesOfAFinishedOneAndDropsThoseOfOneLeftWithoutAStop()
        ' A charge's transaction is found by its tag once its meter values are stored.
        Dim Charge = Function(Tag As String, Finish As Boolean) As Integer
                         Using Station As New StandInProcess(Link, $"station ws://127.0.0.1:{Link.Port}/ocpp/CPC {Tag} --delay 300 --meters {If(Finish, 2, 50)}")
                             If Finish Then Assert.True(Station.Proc.WaitForExit(30000))
                             Dim Id = 0
                             OCPPLinkFixture.WaitFor(Function()
                                                         Using Db As New puntsContext
                                                             Id = Db.Transactions.Where(Function(t) t.BoxId = "CPC" AndAlso t.Tag = Tag).Select(Function(t) t.TransactionId).FirstOrDefault()
                                                         End Using
                                                         Return New DbStatistics().GetTransactionMeterValues(Id).Count > 0
                                                     End Function, "the meter values of " & Tag)
                             Return Id
                         End Using
                     End Function
        Dim Finished = Charge("TAGF", True)
        Dim Unfinished = Charge("TAGU", False)
        Charge("TAGN", True)
        Assert.NotEmpty(New DbStatistics().GetTransactionMeterValues(Finished))
        Assert.Empty(New DbStatistics().GetTransactionMeterValues(Unfinished))
    End Sub

    <Fact>
    Public Sub AFrameOver4KBWithOneDecimalSampleIsAnswered()
        Dim Connector = Site.CPManager.ChargePoints("CPC").Connectors(0)
        Using Ws As New ClientWebSocket
            Ws.Options.AddSubProtocol("ocpp1.6")
            Ws.ConnectAsync(New Uri($"ws://127.0.0.1:{Link.Port}/ocpp/CPC"), Nothing).Wait()
            Dim Padding = String.Join(",", Enumerable.Repeat("{""timestamp"":""2026-01-01T00:00:00Z"",""sampledValue"":[{""value"":""1.5""}]}", 80))
            Dim Frame = $"[2,""m1"",""MeterValues"",{{""connectorId"":1,""transactionId"":77,""meterValue"":[{{""timestamp"":""2026-01-01T00:00:00Z"",""sampledValue"":[{{""value"":""71234.6"",""measurand"":""Energy.Active.Import.Register"",""unit"":""Wh""}}]}},{Padding}]}}]"
            Assert.True(Frame.Length > 4096)
            Ws.SendAsync(New ArraySegment(Of Byte)(Encoding.UTF8.GetBytes(Frame)), WebSocketMessageType.Text, True, Nothing).Wait()
            Dim Buffer(4095) As Byte
            Dim Reply = ""
            Do Until Reply.StartsWith("[3,")
                Dim Got = Ws.ReceiveAsync(New ArraySegment(Of Byte)(Buffer), Nothing)
                Assert.True(Got.Wait(10000), "no reply to the MeterValues")
                Reply = Encoding.UTF8.GetString(Buffer, 0, Got.Result.Count)
            Loop
            Assert.Equal("[3,""m1"",{}]", Reply)
            OCPPLinkFixture.WaitFor(Function() Connector.Energy = 71235, "the energy register")
            Assert.Equal(77, Connector.TransactionId)
        End Using
    End Sub

    <Fact>
    Public Sub ACentralSystemIsRelayedBothWays()
        Dim Point = Site.CPManager.ChargePoints("CPB")
        Dim Connector = Point.Connectors(0)
        ' Each link opens when its station joins, as in the program; CPD's stays open all along.
        Using Other As New StandInProcess(Link, $"station ws://127.0.0.1:{Link.Port}/ocpp/CPD TAGD --idle")
            OCPPLinkFixture.WaitFor(Function() Site.CPManager.ChargePoints("CPD").OCPPProvider.IsConnected, "the first link")
            Using Station As New StandInProcess(Link, $"station ws://127.0.0.1:{Link.Port}/ocpp/CPB TAGB --stay --delay 300 --meters 2 --meter-start 70000 --transaction-data")
                ' The central system counts its transaction ids from 1 and checks the transactionData.
                OCPPLinkFixture.WaitFor(Function() Link.Central.Output.Contains("transaction 1 stopped (Local)"), "the station's charge")
                Assert.Equal("TAGB", New DbStore().GetTransactionInfo(1, "CPB").Tag)

                Dim Send = Function(Command As String) As String
                               Using Http As New Net.Http.HttpClient With {.Timeout = TimeSpan.FromSeconds(30)}
                                   Dim Answer = Http.PostAsync($"http://127.0.0.1:{Link.CentralPort}/send/CPB", New Net.Http.StringContent(Command)).Result
                                   Dim Body = Answer.Content.ReadAsStringAsync().Result
                                   Assert.True(Answer.IsSuccessStatusCode, $"{Command}: {Body}")
                                   Return Body.Substring(Body.IndexOf("{"c)).TrimEnd("]"c)
                               End Using
                           End Function
                Const Accepted = "{""status"":""Accepted""}"
                Assert.Equal(Accepted, Send("[""RemoteStartTransaction"",{""connectorId"":1,""idTag"":""REM1""}]"))
                OCPPLinkFixture.WaitFor(Function() Connector.TransactionId = 2, "the remote start's transaction id")
                Assert.Equal(Accepted, Send("[""SetChargingProfile"",{""connectorId"":1,""csChargingProfiles"":{""chargingProfileId"":7,""transactionId"":2,""stackLevel"":0,""chargingProfilePurpose"":""TxProfile"",""chargingProfileKind"":""Relative"",""chargingSchedule"":{""chargingRateUnit"":""A"",""chargingSchedulePeriod"":[{""startPeriod"":0,""limit"":10}]}}}]"))
                Assert.Equal(Accepted, Send("[""TriggerMessage"",{""requestedMessage"":""MeterValues"",""connectorId"":1}]"))
                Assert.Equal(Accepted, Send("[""RemoteStopTransaction"",{""transactionId"":2}]"))
                OCPPLinkFixture.WaitFor(Function() Connector.TransactionId = 0, "the remote stop")
                Assert.Equal(Accepted, Send("[""SetChargingProfile"",{""connectorId"":1,""csChargingProfiles"":{""chargingProfileId"":8,""stackLevel"":1,""chargingProfilePurpose"":""TxDefaultProfile"",""chargingProfileKind"":""Relative"",""chargingSchedule"":{""chargingRateUnit"":""A"",""chargingSchedulePeriod"":[{""startPeriod"":0,""limit"":12}]}}}]"))
                Assert.Equal(Accepted, Send("[""ClearChargingProfile"",{""chargingProfilePurpose"":""TxDefaultProfile""}]"))
                Assert.Equal("{""status"":""Unlocked""}", Send("[""UnlockConnector"",{""connectorId"":1}]"))
                Assert.Equal(Accepted, Send("[""ChangeAvailability"",{""connectorId"":1,""type"":""Inoperative""}]"))
                Assert.Equal(Accepted, Send("[""ChangeAvailability"",{""connectorId"":1,""type"":""Operative""}]"))
                Assert.Equal(Accepted, Send("[""ReserveNow"",{""connectorId"":1,""expiryDate"":""2030-01-01T00:00:00Z"",""idTag"":""RES1"",""reservationId"":42}]"))
                Assert.Equal(Accepted, Send("[""CancelReservation"",{""reservationId"":42}]"))
                Assert.Equal(Accepted, Send("[""SendLocalList"",{""listVersion"":3,""updateType"":""Full"",""localAuthorizationList"":[{""idTag"":""L1"",""idTagInfo"":{""status"":""Accepted""}}]}]"))
                Assert.Equal("{""listVersion"":3}", Send("[""GetLocalListVersion"",{}]"))
                ' A station without a local list answers -1.
                Assert.Equal(Accepted, Send("[""ChangeConfiguration"",{""key"":""LocalAuthListEnabled"",""value"":""false""}]"))
                Assert.Equal("{""listVersion"":-1}", Send("[""GetLocalListVersion"",{}]"))
                Assert.Equal("{""configurationKey"":[{""key"":""LocalAuthListEnabled"",""readonly"":false,""value"":""false""}]}", Send("[""GetConfiguration"",{""key"":[""LocalAuthListEnabled""]}]"))

                Assert.Equal("{}", Send("[""UpdateFirmware"",{""location"":""ftp://emftp:emftp@127.0.0.1:2121/fw/galroro_f.bin"",""retrieveDate"":""2030-01-01T00:00:00Z""}]"))
                Assert.Equal(New Date(2030, 1, 1, 0, 0, 0, DateTimeKind.Utc).ToLocalTime(), Installation.UpdStart.Value)
                ' Needs stubs/ftp_server.sh's server.
                Assert.StartsWith("{""fileName"":""diagnostics_", Send("[""GetDiagnostics"",{""location"":""ftp://emftp:emftp@127.0.0.1:2121/""}]"))
                OCPPLinkFixture.WaitFor(Function() Link.Central.Output.Contains("""DiagnosticsStatusNotification"",{""status"":""Uploaded""}"), "the diagnostics status")

                Assert.Equal(Accepted, Send("[""Reset"",{""type"":""Soft""}]"))
                OCPPLinkFixture.WaitFor(Function() Link.Central.Output.Split(vbLf).Count(Function(l) l.Contains("CPB IN") AndAlso l.Contains("""BootNotification""")) = 2, "the boot after the reset")
                Assert.DoesNotContain("no reply", Station.Output)
                Assert.DoesNotContain(" OUT [4,", Link.Central.Output)
                Assert.True(Site.CPManager.ChargePoints("CPD").OCPPProvider.IsConnected, "the first link")
            End Using
        End Using
    End Sub
End Class
