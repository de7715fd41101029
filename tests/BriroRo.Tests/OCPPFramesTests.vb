Imports System.Net
Imports System.Net.WebSockets
Imports System.Text
Imports BriroRo
Imports Newtonsoft.Json
Imports Xunit
Imports COMMANDS = BriroRo.IOCPPCommand.COMMANDS

''' <summary>
''' The OCPP-J rules the station and central system links rest on: action names to COMMANDS and
''' back, CALL and CALLRESULT frames, and the MeterValues names on the wire. The station side is an
''' OCPPChargePointClient on one end of a websocket pair over loopback TCP.
''' </summary>
<Collection("installations")>
Public Class OCPPFramesTests

    Shared Sub New()
        Common.Log = NLog.LogManager.GetLogger("tests")
    End Sub

    Private Shared Function SocketPair() As (Program As WebSocket, Station As WebSocket)
        Dim L As New Sockets.TcpListener(IPAddress.Loopback, 0)
        L.Start()
        Dim C As New Sockets.TcpClient()
        C.Connect(CType(L.LocalEndpoint, IPEndPoint))
        Dim S = L.AcceptTcpClient()
        L.Stop()
        Return (WebSocket.CreateFromStream(S.GetStream(), True, "ocpp1.6", TimeSpan.Zero), WebSocket.CreateFromStream(C.GetStream(), False, "ocpp1.6", TimeSpan.Zero))
    End Function

    Private Shared Function Read(Ws As WebSocket) As String
        Dim Buffer(65535) As Byte
        Dim Got = Ws.ReceiveAsync(New ArraySegment(Of Byte)(Buffer), Nothing)
        Assert.True(Got.Wait(5000), "no frame")
        Return Encoding.UTF8.GetString(Buffer, 0, Got.Result.Count)
    End Function

    Private Shared Sub Write(Ws As WebSocket, Frame As String)
        Ws.SendAsync(New ArraySegment(Of Byte)(Encoding.UTF8.GetBytes(Frame)), WebSocketMessageType.Text, True, Nothing).Wait()
    End Sub

    <Fact>
    Public Sub ActionNames_MapToCommandsAndBack()
        Dim Pair = SocketPair()
        Dim Station As New OCPPChargePointClient(Pair.Program) With {.BoxId = "X"}
        Dim Provider As New OCPPProviderClient
        Dim Raised As IOCPPCommand = Nothing
        AddHandler Provider.OnRequestReceived, Sub(s, c) Raised = c
        AddHandler Station.OnOCPPChargePointRequestReceived, Sub(s, b, c) Raised = c

        ' A central system's request keeps its name and id on its way to the station.
        For Each Action In {("CancelReservation", COMMANDS.CANCEL_RESERVATION), ("ChangeAvailability", COMMANDS.CHANGE_AVAILABILITY),
                            ("ChangeConfiguration", COMMANDS.CHANGE_CONFIG), ("GetConfiguration", COMMANDS.GET_CONFIGURATION),
                            ("RemoteStartTransaction", COMMANDS.REMOTE_START), ("RemoteStopTransaction", COMMANDS.REMOTE_STOP),
                            ("ReserveNow", COMMANDS.RESERVE_NOW), ("Reset", COMMANDS.RESET), ("TriggerMessage", COMMANDS.TRIGGER_MESSAGE),
                            ("UnlockConnector", COMMANDS.UNLOCK), ("SetChargingProfile", COMMANDS.SET_CHARGING_PROFILE),
                            ("ClearChargingProfile", COMMANDS.CLEAR_CHARGING_PROFILE), ("SendLocalList", COMMANDS.SEND_LOCAL_LIST),
                            ("GetLocalListVersion", COMMANDS.GET_LOCAL_LIST_VERSION), ("UpdateFirmware", COMMANDS.UPDATE_FIRMWARE),
                            ("GetDiagnostics", COMMANDS.GET_DIAGNOSTICS)}
            Raised = Nothing
            Assert.True(Provider.Decode($"[2,""c-{Action.Item1}"",""{Action.Item1}"",{{}}]"))
            Assert.Equal(Action.Item2, Raised.OCPPCommand)
            If Action.Item2 <> COMMANDS.UPDATE_FIRMWARE AndAlso Action.Item2 <> COMMANDS.GET_DIAGNOSTICS Then
                Station.EncodeRequest(Raised)
                Assert.StartsWith($"[2,""c-{Action.Item1}"",""{Action.Item1}"",{{", Read(Pair.Station))
            End If
        Next
        Raised = Nothing
        Assert.True(Provider.Decode("[2,""u"",""NoSuchAction"",{}]"))
        Assert.Null(Raised)

        ' A station's requests.
        For Each Action In {("Heartbeat", COMMANDS.HEARTBEAT), ("Authorize", COMMANDS.AUTHORIZE), ("StartTransaction", COMMANDS.START_TRANSACTION),
                            ("StopTransaction", COMMANDS.STOP_TRANSACTION), ("BootNotification", COMMANDS.BOOT_NOTIFICATION),
                            ("MeterValues", COMMANDS.METER_VALUES), ("StatusNotification", COMMANDS.STATUS_NOTIFICATION)}
            Assert.True(Station.Decode($"[2,""s-{Action.Item1}"",""{Action.Item1}"",{{}}]"))
            Assert.Equal(Action.Item2, Raised.OCPPCommand)
            Assert.Equal("s-" & Action.Item1, Raised.TicketId)
        Next
    End Sub

    <Fact>
    Public Sub CallAndCallResult_PairByIdAndCarryThePayload()
        Dim Pair = SocketPair()
        Dim Station As New OCPPChargePointClient(Pair.Program) With {.BoxId = "X"}
        Dim Request As IOCPPCommand = Nothing
        Dim Response As IOCPPCommand = Nothing
        AddHandler Station.OnOCPPChargePointRequestReceived, Sub(s, b, c) Request = c
        AddHandler Station.OnOCPPChargePointResponseReceived, Sub(s, b, c) Response = c
        Dim Receiving = Station.Receive()

        ' The station's CALL, answered with a CALLRESULT of the same id.
        Write(Pair.Station, "[2,""s1"",""StartTransaction"",{""connectorId"":1,""idTag"":""T1"",""meterStart"":123456,""timestamp"":""2026-01-01T10:00:00Z""}]")
        OCPPLinkFixture.WaitFor(Function() Request IsNot Nothing, "the decoded StartTransaction", 5)
        Dim Start = CType(Request, CPStartTransaction)
        Assert.Equal(123456UI, Start.Request.MeterStart)
        Assert.Equal("T1", Start.Request.IdTag)
        Start.Response = New CPStartTransaction.StartTransactionResponse With {.TransactionId = 5, .IdTagInfo = New CPIdTagInfo With {.Status = CPIdTagInfo.IDTAG_STATUS.Accepted}}
        Station.Encode(Start)
        Assert.Equal("[3,""s1"",{""idTagInfo"":{""status"":""Accepted""},""transactionId"":5}]", Read(Pair.Station))

        ' The program's CALL: the CALLRESULT fills the pending command's Response.
        Dim Reset As New CPReset With {.TicketId = "EM-1"}
        Reset.Request.Type = CPReset.ResetRequest.RESET_TYPE.Soft
        Station.Encode(Reset)
        Assert.Equal("[2,""EM-1"",""Reset"",{""type"":""Soft""}]", Read(Pair.Station))
        Write(Pair.Station, "[3,""EM-2"",{""status"":""Accepted""}]")
        Write(Pair.Station, "[3,""EM-1"",{""status"":""Accepted""}]")
        OCPPLinkFixture.WaitFor(Function() Response IsNot Nothing, "the decoded reply", 5)
        Assert.Same(Reset, Response)
        Assert.Equal(CPReset.ResetResponse.RESET_STATUS.Accepted, Reset.Response.Status)
        Assert.Empty(Station.Transactions)

        ' The central system's CALLRESULT, laid out with spaces and line breaks.
        Dim Provider As New OCPPProviderClient
        Dim Upstream As New CPStartTransaction With {.TicketId = "s2"}
        Provider.Transactions.Add(Upstream)
        Assert.True(Provider.Decode("[3, ""s2"", {" & vbCrLf & " ""transactionId"": 9, ""idTagInfo"": {""status"": ""Accepted""}}]"))
        Assert.Equal(9, Upstream.Response.TransactionId)
        Assert.Empty(Provider.Transactions)

        Pair.Station.Abort()
        Assert.True(Receiving.Wait(5000))
    End Sub

    <Fact>
    Public Sub MeterValuesNames_AreTranslatedForTheWireAndBack()
        Dim Mv As New CPMeterValues
        Dim Sample As New CPMeterValueSample With {.Timestamp = New Date(2026, 1, 1, 0, 0, 0, DateTimeKind.Utc)}
        Sample.SampledValue.Add(New CPSampledValue With {.Value = "1500", .Context = CPSampledValue.READING_CONTEXT.Transaction_Begin,
            .Measurand = CPSampledValue.MEASURANDS.Energy_Active_Import_Register, .Phase = CPSampledValue.PHASES.L1_N, .Unit = CPSampledValue.UNITS.Wh})
        Mv.Request.MeterValue.Add(Sample)
        Dim Json = JsonConvert.SerializeObject(Mv.Request)
        Dim Wire = ToolTypes.Translate(Json)
        Assert.Contains("""context"":""Transaction.Begin"",""measurand"":""Energy.Active.Import.Register"",""phase"":""L1-N""", Wire)
        Assert.Equal(Json, ToolTypes.Untranslate(Wire))
    End Sub
End Class
