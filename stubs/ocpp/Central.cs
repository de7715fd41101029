// Stands in for an OCPP 1.6-J central system: it accepts charge points (the program's link to
// its central system, or the station stand-in) at ws://127.0.0.1:PORT/<any path>/<BoxId> with
// subprotocol ocpp1.6, answers their requests from what they carry (transaction ids counted up
// from 1, payloads checked against the OCPP 1.6-J schemas, a CALLERROR for what does not fit),
// and sends them commands, each line of stdin "<BoxId> <Action> [{payload}]" or "<BoxId>
// ["Action",{payload}]", or POST http://127.0.0.1:PORT/send/<BoxId> with body ["Action",{payload}],
// answered with the CALLRESULT frame it gets back.
using System.Collections.Concurrent;
using System.Globalization;
using System.Net;
using System.Net.WebSockets;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace OcppStandIn;

sealed class Central
{
    public const string Usage = "central <port> [--push] [--interval S] [--timeout MS] [--no-stdin]";

    static readonly string[] Measurands = ["Current.Export", "Current.Import", "Current.Offered", "Energy.Active.Export.Register", "Energy.Active.Import.Register",
        "Energy.Reactive.Export.Register", "Energy.Reactive.Import.Register", "Energy.Active.Export.Interval", "Energy.Active.Import.Interval",
        "Energy.Reactive.Export.Interval", "Energy.Reactive.Import.Interval", "Frequency", "Power.Active.Export", "Power.Active.Import", "Power.Factor",
        "Power.Offered", "Power.Reactive.Export", "Power.Reactive.Import", "RPM", "SoC", "Temperature", "Voltage"];
    static readonly string[] Units = ["Wh", "kWh", "varh", "kvarh", "W", "kW", "VA", "kVA", "var", "kvar", "A", "V", "K", "Celcius", "Celsius", "Fahrenheit", "Percent"];
    static readonly string[] Contexts = ["Interruption.Begin", "Interruption.End", "Other", "Sample.Clock", "Sample.Periodic", "Transaction.Begin", "Transaction.End", "Trigger"];
    static readonly string[] Locations = ["Body", "Cable", "EV", "Inlet", "Outlet"];
    static readonly string[] Phases = ["L1", "L2", "L3", "N", "L1-N", "L2-N", "L3-N", "L1-L2", "L2-L3", "L3-L1"];
    static readonly string[] Statuses = ["Available", "Preparing", "Charging", "SuspendedEVSE", "SuspendedEV", "Finishing", "Reserved", "Unavailable", "Faulted"];
    static readonly string[] ErrorCodes = ["ConnectorLockFailure", "EVCommunicationError", "GroundFailure", "HighTemperature", "InternalError", "LocalListConflict",
        "NoError", "OtherError", "OverCurrentFailure", "PowerMeterFailure", "PowerSwitchFailure", "ReaderFailure", "ResetFailure", "UnderVoltage", "OverVoltage", "WeakSignal"];
    static readonly string[] Reasons = ["EmergencyStop", "EVDisconnected", "HardReset", "Local", "Other", "PowerLoss", "Reboot", "Remote", "SoftReset", "UnlockCommand", "DeAuthorized"];

    sealed class Tx(string box, int connector, string idTag, long meterStart)
    {
        public string Box { get; } = box;
        public int Connector { get; } = connector;
        public string IdTag { get; } = idTag;
        public long MeterStart { get; } = meterStart;
        public long? MeterStop;
    }

    readonly int port, interval;
    readonly bool push, readStdin;
    readonly TimeSpan timeout;
    readonly ConcurrentDictionary<string, Link> links = new();
    readonly ConcurrentDictionary<int, Tx> txs = new();
    int lastTx;

    Central(Options o)
    {
        push = o.Flag("--push");
        readStdin = !o.Flag("--no-stdin");
        interval = o.Int("--interval", 300);
        timeout = TimeSpan.FromMilliseconds(o.Int("--timeout", 15000));
        var pos = o.Positionals();
        if (pos.Count != 1 || !int.TryParse(pos[0], NumberStyles.None, CultureInfo.InvariantCulture, out port) || port is < 1 or > 65535)
            throw new ArgumentException("central needs a port");
    }

    public static Central FromArgs(string[] args) => new(new Options(args));

    static void Note(string box, string text) => Wire.Log("central", box, "---", text);

    public async Task<int> RunAsync(CancellationToken stop)
    {
        using var listener = new HttpListener();
        listener.Prefixes.Add($"http://127.0.0.1:{port}/");
        listener.Start();
        Note("*", $"listening on ws://127.0.0.1:{port}/<path>/<BoxId> (ocpp1.6); commands: POST http://127.0.0.1:{port}/send/<BoxId>" + (readStdin ? " or stdin lines" : ""));
        if (readStdin)
            _ = Task.Run(() => ReadStdinAsync(stop));
        var stopping = new TaskCompletionSource();
        using var onStop = stop.Register(() => stopping.TrySetResult());
        await Task.WhenAny(stopping.Task, AcceptLoopAsync(listener));
        // Links close before the listener stops, which would cut them without a closing handshake.
        await Task.WhenAll(links.Values.Select(l => l.CloseAsync("central system stopping")));
        for (var i = 0; i < 20 && !links.IsEmpty; i++)
            await Task.Delay(100, CancellationToken.None);
        listener.Stop();
        return 0;
    }

    async Task AcceptLoopAsync(HttpListener listener)
    {
        while (true)
        {
            HttpListenerContext ctx;
            try
            {
                ctx = await listener.GetContextAsync();
            }
            catch (Exception e) when (e is HttpListenerException or ObjectDisposedException or InvalidOperationException)
            {
                return;
            }
            _ = Task.Run(() => ServeAsync(ctx));
        }
    }

    async Task ServeAsync(HttpListenerContext ctx)
    {
        try
        {
            if (ctx.Request.IsWebSocketRequest)
                await AcceptAsync(ctx);
            else
                await AnswerHttpAsync(ctx);
        }
        catch (Exception e)
        {
            Note("*", $"{ctx.Request.HttpMethod} {ctx.Request.Url?.AbsolutePath}: {e.Message}");
        }
    }

    async Task AcceptAsync(HttpListenerContext ctx)
    {
        var path = ctx.Request.Url!.AbsolutePath;
        var box = Uri.UnescapeDataString(path.TrimEnd('/').Split('/')[^1]);
        var offered = (ctx.Request.Headers["Sec-WebSocket-Protocol"] ?? "").Split(',', StringSplitOptions.TrimEntries | StringSplitOptions.RemoveEmptyEntries);
        if (box.Length == 0 || !offered.Contains("ocpp1.6"))
        {
            // OCPP-J: without an agreed subprotocol the handshake completes without one, then the socket is closed.
            Note(box.Length == 0 ? "*" : box, $"refused {path}: " + (box.Length == 0 ? "no BoxId in the path" : $"subprotocols offered '{string.Join(',', offered)}' lack ocpp1.6"));
            var refused = await ctx.AcceptWebSocketAsync(null);
            await refused.WebSocket.CloseOutputAsync(WebSocketCloseStatus.ProtocolError, "ocpp1.6 and a BoxId are required", CancellationToken.None);
            return;
        }
        var accepted = await ctx.AcceptWebSocketAsync("ocpp1.6");
        var link = new Link(accepted.WebSocket, "central", box, $"c{Environment.ProcessId}-");
        link.OnCall = f => Task.FromResult(Handle(link, box, f));
        if (links.TryGetValue(box, out var old))
        {
            Note(box, "a new connection replaces the old one");
            old.Socket.Abort();
        }
        links[box] = link;
        Note(box, $"connected from {ctx.Request.RemoteEndPoint} at {path} with subprotocol ocpp1.6");
        await link.RunAsync(CancellationToken.None);
        accepted.WebSocket.Dispose();
        links.TryRemove(KeyValuePair.Create(box, link));
        Note(box, "disconnected");
    }

    /// <summary>
    /// The status depends only on length, so a 21-character tag gives Invalid and nothing is looked
    /// up. Of the IdTagInfo statuses OCPP 1.6 defines (Accepted, Blocked, Expired, Invalid,
    /// ConcurrentTx), only Accepted and Invalid come back, and never with an expiryDate or
    /// parentIdTag.
    /// </summary>
    static JsonObject TagInfo(string idTag) => new() { ["status"] = idTag.Length is > 0 and <= 20 ? "Accepted" : "Invalid" };

    static void CheckMeterValues(JsonNode? p, string name)
    {
        foreach (var mv in Pl.Arr(p, name))
        {
            Pl.Date(mv, "timestamp");
            var samples = Pl.Arr(mv, "sampledValue");
            if (samples.Count == 0)
                throw new OcppError("PropertyConstraintViolation", "sampledValue is empty");
            foreach (var s in samples)
            {
                Pl.Str(s, "value");
                Pl.OptEnum(s, "context", Contexts);
                Pl.OptEnum(s, "format", "Raw", "SignedData");
                Pl.OptEnum(s, "measurand", Measurands);
                Pl.OptEnum(s, "phase", Phases);
                Pl.OptEnum(s, "location", Locations);
                Pl.OptEnum(s, "unit", Units);
            }
        }
    }

    Reply Handle(Link link, string box, Frame f)
    {
        var p = f.Payload;
        switch (f.Action)
        {
            case "BootNotification":
                Pl.Str(p, "chargePointVendor");
                Pl.Str(p, "chargePointModel");
                return new(new JsonObject { ["status"] = "Accepted", ["currentTime"] = Wire.Now(), ["interval"] = interval }, push ? () => PushAfterBootAsync(link) : null);
            case "Heartbeat":
                return new(new JsonObject { ["currentTime"] = Wire.Now() });
            case "Authorize":
                return new(new JsonObject { ["idTagInfo"] = TagInfo(Pl.Str(p, "idTag")) });
            case "StartTransaction":
            {
                var connector = Pl.Int(p, "connectorId");
                var tag = Pl.Str(p, "idTag");
                var start = Pl.Long(p, "meterStart");
                Pl.Date(p, "timestamp");
                Pl.OptInt(p, "reservationId");
                var id = Interlocked.Increment(ref lastTx);
                txs[id] = new Tx(box, connector, tag, start);
                link.Note($"transaction {id} started on connector {connector} for {tag} at {start} Wh");
                return new(new JsonObject { ["transactionId"] = id, ["idTagInfo"] = TagInfo(tag) }, push ? () => PushAfterStartAsync(link, connector, id) : null);
            }
            case "StopTransaction":
            {
                var id = Pl.Int(p, "transactionId");
                var stop = Pl.Long(p, "meterStop");
                Pl.Date(p, "timestamp");
                var reason = Pl.OptEnum(p, "reason", Reasons) ?? "Local";
                if (Pl.Field(p, "transactionData") != null)
                    CheckMeterValues(p, "transactionData");
                if (txs.TryGetValue(id, out var tx) && tx.Box == box)
                {
                    tx.MeterStop = stop;
                    link.Note($"transaction {id} stopped ({reason}): {stop - tx.MeterStart} Wh charged");
                }
                else
                    link.Note($"transaction {id} stopped ({reason}), but it was not started here");
                var tag = Pl.OptStr(p, "idTag");
                return new(tag == null ? new JsonObject() : new JsonObject { ["idTagInfo"] = TagInfo(tag) });
            }
            case "StatusNotification":
                Pl.Int(p, "connectorId");
                Pl.Enum(p, "errorCode", ErrorCodes);
                Pl.Enum(p, "status", Statuses);
                return new(new JsonObject());
            case "MeterValues":
                Pl.Int(p, "connectorId");
                Pl.OptInt(p, "transactionId");
                CheckMeterValues(p, "meterValue");
                return new(new JsonObject());
            case "DiagnosticsStatusNotification":
                Pl.Enum(p, "status", "Idle", "Uploaded", "UploadFailed", "Uploading");
                return new(new JsonObject());
            case "FirmwareStatusNotification":
                Pl.Enum(p, "status", "Downloaded", "DownloadFailed", "Downloading", "Idle", "InstallationFailed", "Installing", "Installed");
                return new(new JsonObject());
            case "DataTransfer":
                Pl.Str(p, "vendorId");
                return new(new JsonObject { ["status"] = "UnknownVendorId" });
            default:
                throw new OcppError("NotImplemented", $"{f.Action} is not implemented by this central system");
        }
    }

    /// <summary>--push: after each boot, read the configuration, set the heartbeat interval, ask for statuses and the local list version.</summary>
    async Task PushAfterBootAsync(Link link)
    {
        await CallAndNoteAsync(link, "GetConfiguration", new JsonObject());
        await CallAndNoteAsync(link, "ChangeConfiguration", new JsonObject { ["key"] = "HeartbeatInterval", ["value"] = interval.ToString(CultureInfo.InvariantCulture) });
        await CallAndNoteAsync(link, "TriggerMessage", new JsonObject { ["requestedMessage"] = "StatusNotification" });
        await CallAndNoteAsync(link, "GetLocalListVersion", new JsonObject());
    }

    /// <summary>--push: after each start, limit that transaction to 10 A.</summary>
    Task PushAfterStartAsync(Link link, int connector, int tx) => CallAndNoteAsync(link, "SetChargingProfile", new JsonObject
    {
        ["connectorId"] = connector,
        ["csChargingProfiles"] = new JsonObject
        {
            ["chargingProfileId"] = tx,
            ["transactionId"] = tx,
            ["stackLevel"] = 0,
            ["chargingProfilePurpose"] = "TxProfile",
            ["chargingProfileKind"] = "Relative",
            ["chargingSchedule"] = new JsonObject
            {
                ["chargingRateUnit"] = "A",
                ["chargingSchedulePeriod"] = new JsonArray(new JsonObject { ["startPeriod"] = 0, ["limit"] = 10 }),
            },
        },
    });

    /// <summary>Sends one command as a CALL; gives the HTTP status and the frame that came back.</summary>
    async Task<(int Status, string Body)> CallAndNoteAsync(Link link, string action, JsonObject payload)
    {
        var f = await link.CallAsync(action, payload, timeout);
        if (f == null)
            return (504, $"no reply to {action}");
        if (f.Type == 3)
            link.Note($"{action} {f.Id} answered {Wire.Json(f.Payload)}");
        return f.Type == 3 ? (200, Wire.Result(f.Id, f.Payload)) : (502, Wire.Error(f.Id, f.ErrorCode, f.ErrorText));
    }

    Task<(int Status, string Body)> SendAsync(string box, string action, JsonObject payload)
    {
        if (!links.TryGetValue(box, out var link))
        {
            Note(box, $"{action} not sent: {box} is not connected");
            return Task.FromResult((404, $"{box} is not connected"));
        }
        // Without a payload, RemoteStopTransaction stops the box's last open transaction.
        if (action == "RemoteStopTransaction" && payload.Count == 0
            && txs.Where(t => t.Value.Box == box && t.Value.MeterStop == null).Select(t => t.Key).DefaultIfEmpty().Max() is int open and > 0)
            payload["transactionId"] = open;
        return CallAndNoteAsync(link, action, payload);
    }

    /// <summary>["Action",{payload}], the payload optional.</summary>
    static (string Action, JsonObject Payload) ParseCommand(string text)
    {
        if (JsonNode.Parse(text) is not JsonArray a || a.Count is < 1 or > 2 || a[0]?.GetValueKind() != JsonValueKind.String)
            throw new FormatException("a command is [\"Action\",{payload}]");
        var payload = a.Count == 2 ? a[1]?.DeepClone() as JsonObject ?? throw new FormatException("the payload must be a JSON object") : new JsonObject();
        return (a[0]!.GetValue<string>(), payload);
    }

    async Task AnswerHttpAsync(HttpListenerContext ctx)
    {
        var path = ctx.Request.Url!.AbsolutePath;
        (int Status, string Body) answer;
        if (ctx.Request.HttpMethod == "POST" && path.StartsWith("/send/", StringComparison.Ordinal) && path.Length > "/send/".Length)
        {
            var box = Uri.UnescapeDataString(path["/send/".Length..].TrimEnd('/'));
            using var reader = new StreamReader(ctx.Request.InputStream, Encoding.UTF8);
            var body = await reader.ReadToEndAsync();
            try
            {
                var (action, payload) = ParseCommand(body);
                answer = await SendAsync(box, action, payload);
            }
            catch (Exception e) when (e is JsonException or FormatException)
            {
                answer = (400, e.Message);
            }
        }
        else
            answer = (404, "use a websocket at /<path>/<BoxId>, or POST /send/<BoxId> with [\"Action\",{payload}]");
        var bytes = Encoding.UTF8.GetBytes(answer.Body);
        ctx.Response.StatusCode = answer.Status;
        ctx.Response.ContentType = answer.Status is 200 or 502 ? "application/json" : "text/plain";
        ctx.Response.ContentLength64 = bytes.Length;
        await ctx.Response.OutputStream.WriteAsync(bytes);
        ctx.Response.Close();
    }

    /// <summary>Each line "BoxId Action [{payload}]" or "BoxId ["Action",{payload}]"; one at a time, each waiting for its reply.</summary>
    async Task ReadStdinAsync(CancellationToken stop)
    {
        while (!stop.IsCancellationRequested)
        {
            var line = await Console.In.ReadLineAsync(stop);
            if (line == null)
            {
                Note("*", "stdin closed; commands go through POST /send/<BoxId>");
                return;
            }
            line = line.Trim();
            if (line.Length == 0 || line.StartsWith('#'))
                continue;
            try
            {
                var parts = line.Split(' ', 2, StringSplitOptions.TrimEntries);
                if (parts.Length < 2)
                    throw new FormatException("a command line is: BoxId Action [{payload}]");
                var (action, payload) = parts[1].StartsWith('[') ? ParseCommand(parts[1])
                    : parts[1].Split(' ', 2, StringSplitOptions.TrimEntries) is var ap && ap.Length == 2 ? ParseCommand($"[\"{ap[0]}\",{ap[1]}]") : (ap[0], new JsonObject());
                await SendAsync(parts[0], action, payload);
            }
            catch (Exception e) when (e is JsonException or FormatException)
            {
                Note("*", $"bad command line '{line}': {e.Message}");
            }
        }
    }
}
