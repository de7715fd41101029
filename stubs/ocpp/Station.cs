// Stands in for an OCPP 1.6-J charging station: it connects to a central system (the program's
// websocket for stations, or the central stand-in) with subprotocol ocpp1.6 under its BoxId, runs
// a scripted charge (BootNotification, StatusNotification, Heartbeat, Authorize, StartTransaction,
// MeterValues with power, energy register and current of a simulated charge, StopTransaction) and
// answers the calls it gets from its own state: connectors, transactions, a configuration key
// store, charging profiles (they cap the simulated current), reservations, a local list.
using System.Globalization;
using System.Net;
using System.Net.WebSockets;
using System.Text.Json.Nodes;

namespace OcppStandIn;

sealed class Connector(int id)
{
    public int Id { get; } = id;
    public string Status = "Available";
    public bool Operative = true;
    public bool? PendingOperative;              // ChangeAvailability answered Scheduled
    public int? TransactionId;
    public string? IdTag;
    public string StartedAt = "";
    public double BeginWh;
    public double MeterWh;
    public double CurrentA;
    public double ChargedSeconds;               // simulated seconds since StartTransaction
    public Task? Session;
    public CancellationTokenSource? StopSession;
    public string StopReason = "Local";
    public (int Id, string IdTag, DateTime Expiry)? Reservation;
    public bool Busy => Session is { IsCompleted: false };
}

sealed record Profile(int Id, int ConnectorId, string Purpose, int StackLevel, int? TransactionId, string Unit, List<(double Start, double Limit)> Periods);

sealed class Station
{
    const double Volts = 230;
    static readonly string[] Purposes = ["ChargePointMaxProfile", "TxDefaultProfile", "TxProfile"];
    static readonly string[] TagStatuses = ["Accepted", "Blocked", "Expired", "Invalid", "ConcurrentTx"];

    public const string Usage =
        "station <ws://127.0.0.1:PORT/path/BoxId> [idTag] [--stay] [--idle] [--delay MS] [--meters N] [--connectors N]\n" +
        "        [--meter-start WH] [--max-current A] [--decimals] [--transaction-data] [--timeout MS] [--config KEY=VALUE]...";

    readonly Uri url;
    readonly string box, idTag;
    readonly bool stay, idle, decimals, transactionData;
    readonly int delayMs, meters;
    readonly double maxCurrent;
    readonly TimeSpan timeout;
    readonly Connector[] conns;
    readonly Dictionary<string, (string Key, string Value, bool ReadOnly)> keys = new(StringComparer.OrdinalIgnoreCase);
    readonly List<Profile> profiles = [];
    readonly Dictionary<string, JsonNode> localList = [];
    readonly object gate = new();
    int listVersion;
    Link link = null!;
    CancellationTokenSource connection = new();
    volatile string? resetType;
    int missed;

    Station(Options o)
    {
        idle = o.Flag("--idle");
        stay = o.Flag("--stay") || idle;
        decimals = o.Flag("--decimals");
        transactionData = o.Flag("--transaction-data");
        delayMs = o.Int("--delay", 1000);
        meters = o.Int("--meters", 3);
        var connectors = o.Int("--connectors", 1);
        var meterStart = o.Int("--meter-start", 1000);
        maxCurrent = o.Int("--max-current", 16);
        timeout = TimeSpan.FromMilliseconds(o.Int("--timeout", 10000));
        var config = o.Values("--config");
        var pos = o.Positionals();
        if (pos.Count is < 1 or > 2 || connectors < 1)
            throw new ArgumentException("station needs a websocket url ending in the BoxId, an optional idTag, and at least one connector");
        url = new Uri(pos[0]);
        if (url.Scheme != "ws" || !(url.Host == "localhost" || IPAddress.TryParse(url.Host, out var ip) && IPAddress.IsLoopback(ip)))
            throw new ArgumentException($"{url} is not a ws:// url on loopback (127.0.0.0/8)");
        box = Uri.UnescapeDataString(url.AbsolutePath.TrimEnd('/').Split('/')[^1]);
        if (box.Length == 0)
            throw new ArgumentException("the url must end in the BoxId");
        idTag = pos.Count > 1 ? pos[1] : "TAG0001";
        conns = Enumerable.Range(1, connectors).Select(i => new Connector(i) { MeterWh = meterStart }).ToArray();

        void Key(string k, string v, bool ro = false) => keys[k] = (k, v, ro);
        // Most keys are only stored, reported and changed here, and nothing in this stub acts on
        // them. These include ClockAlignedDataInterval, ConnectionTimeOut, MeterValuesSampledData,
        // WebSocketPingInterval, TransactionMessageAttempts and TransactionMessageRetryInterval.
        // The keys read back are HeartbeatInterval, MeterValueSampleInterval,
        // AuthorizeRemoteTxRequests, LocalAuthListEnabled, SendLocalListMaxLength and
        // ReserveConnectorZeroSupported.
        Key("AllowOfflineTxForUnknownId", "false");
        Key("AuthorizationCacheEnabled", "false");
        Key("AuthorizeRemoteTxRequests", "false");
        Key("ClockAlignedDataInterval", "0");
        Key("ConnectionTimeOut", "60");
        Key("GetConfigurationMaxKeys", "50", true);
        Key("HeartbeatInterval", "300");
        Key("LocalAuthorizeOffline", "true");
        Key("LocalPreAuthorize", "false");
        Key("MeterValuesAlignedData", "");
        Key("MeterValuesSampledData", "Power.Active.Import,Energy.Active.Import.Register,Current.Import");
        Key("MeterValueSampleInterval", "60");
        Key("NumberOfConnectors", connectors.ToString(CultureInfo.InvariantCulture), true);
        Key("ResetRetries", "1");
        Key("StopTransactionOnEVSideDisconnect", "true");
        Key("StopTransactionOnInvalidId", "true");
        Key("StopTxnAlignedData", "");
        Key("StopTxnSampledData", "Energy.Active.Import.Register");
        Key("SupportedFeatureProfiles", "Core,LocalAuthListManagement,Reservation,SmartCharging,RemoteTrigger", true);
        Key("TransactionMessageAttempts", "3");
        Key("TransactionMessageRetryInterval", "10");
        Key("UnlockConnectorOnEVSideDisconnect", "true");
        Key("WebSocketPingInterval", "0");
        Key("LocalAuthListEnabled", "true");
        Key("LocalAuthListMaxLength", "100", true);
        Key("SendLocalListMaxLength", "100", true);
        Key("ReserveConnectorZeroSupported", "false", true);
        Key("ChargeProfileMaxStackLevel", "10", true);
        Key("ChargingScheduleAllowedChargingRateUnit", "Current,Power", true);
        Key("ChargingScheduleMaxPeriods", "10", true);
        Key("MaxChargingProfilesInstalled", "10", true);
        Key("SetupModel", "1:MID", true);
        foreach (var kv in config)
        {
            var eq = kv.IndexOf('=');
            if (eq <= 0)
                throw new ArgumentException($"--config needs KEY=VALUE, got {kv}");
            Key(kv[..eq], kv[(eq + 1)..]);
        }
    }

    public static Station FromArgs(string[] args) => new(new Options(args));

    string KeyValue(string key) => keys[key].Value;
    int KeyInt(string key) => int.TryParse(KeyValue(key), NumberStyles.None, CultureInfo.InvariantCulture, out var n) ? n : 0;

    /// <summary>Exit code: 0 when every CALL it sent got a CALLRESULT, 1 otherwise, 2 when it cannot connect.</summary>
    public async Task<int> RunAsync(CancellationToken stop)
    {
        var flowDone = idle;
        while (!stop.IsCancellationRequested)
        {
            using var ws = new ClientWebSocket();
            ws.Options.AddSubProtocol("ocpp1.6");
            try
            {
                await ws.ConnectAsync(url, stop);
            }
            catch (Exception e) when (e is WebSocketException or HttpRequestException or OperationCanceledException)
            {
                Wire.Log("station", box, "---", $"cannot connect to {url}: {e.Message}");
                return 2;
            }
            var current = connection = CancellationTokenSource.CreateLinkedTokenSource(stop);
            resetType = null;
            link = new Link(ws, "station", box, $"s{Environment.ProcessId}-") { OnCall = f => Task.FromResult(Handle(f)) };
            link.Note($"connected to {url} with subprotocol '{ws.SubProtocol}'");
            if (ws.SubProtocol != "ocpp1.6")
                link.Note("the server did not agree to ocpp1.6");
            // Not cut by stop: a stopped station still ends its transactions and closes the link properly.
            var receiving = link.RunAsync(CancellationToken.None);
            _ = receiving.ContinueWith(_ => current.Cancel(), TaskScheduler.Default);
            try
            {
                await BootAsync();
                if (!flowDone)
                {
                    flowDone = true;
                    await FlowAsync(connection.Token);
                }
                if (stay && resetType == null)
                    await StayAsync(receiving, connection.Token);
            }
            catch (OperationCanceledException)
            {
            }
            if (resetType == null)
                await Task.WhenAll(conns.Select(c => StopSessionAsync(c, "Local")));
            await Task.WhenAll(conns.Select(c => c.Session ?? Task.CompletedTask));
            await link.CloseAsync(resetType != null ? $"{resetType} reset" : "done");
            await Task.WhenAny(receiving, Task.Delay(timeout));
            if (resetType == null || stop.IsCancellationRequested)
                break;
            link.Note("booting again after the reset");
            await Task.Delay(delayMs, CancellationToken.None);
        }
        return missed == 0 ? 0 : 1;
    }

    async Task<JsonNode?> CallAsync(string action, JsonObject payload, Action<Frame>? onReply = null)
    {
        var f = await link.CallAsync(action, payload, timeout, onReply);
        if (f is { Type: 3 })
            return f.Payload;
        Interlocked.Increment(ref missed);
        return null;
    }

    JsonObject BootPayload() => new()
    {
        ["chargePointVendor"] = "StandIn",
        ["chargePointModel"] = "OcppStation",
        ["chargePointSerialNumber"] = box,
        ["firmwareVersion"] = "1.0.0",
    };

    async Task BootAsync()
    {
        var r = await CallAsync("BootNotification", BootPayload());
        var status = Pl.Field(r, "status")?.ToJsonString() ?? "nothing";
        // Whatever status the BootNotification gets, including Pending or Rejected, this stub goes
        // on to send its StatusNotifications, Heartbeat and scripted charge. A station under OCPP
        // 1.6 holds back other requests until it is Accepted.
        if (status != "\"Accepted\"")
            link.Note($"BootNotification answered with status {status}; carrying on");
        if (Pl.Field(r, "interval") is JsonNode i && i.GetValueKind() == System.Text.Json.JsonValueKind.Number)
            lock (gate)
                keys["HeartbeatInterval"] = ("HeartbeatInterval", i.ToJsonString(), false);
        foreach (var c in conns)
            await StatusAsync(c, c.Status);
        await CallAsync("Heartbeat", []);
    }

    async Task FlowAsync(CancellationToken token)
    {
        await Task.Delay(delayMs, token);
        var c = conns[0];
        Task session;
        lock (gate)
        {
            if (c.Busy || c.TransactionId != null || !c.Operative)
            {
                link.Note($"connector {c.Id} is not free: no scripted charge");
                return;
            }
            session = c.Session = SessionAsync(c, idTag, true, meters, null, token);
        }
        await session;
    }

    /// <summary>Heartbeats every HeartbeatInterval seconds until the link ends or a reset.</summary>
    async Task StayAsync(Task receiving, CancellationToken token)
    {
        while (true)
        {
            var beat = Task.Delay(TimeSpan.FromSeconds(Math.Max(1, KeyInt("HeartbeatInterval"))), token);
            if (await Task.WhenAny(receiving, beat) != beat || beat.IsCanceled)
                return;
            await CallAsync("Heartbeat", []);
        }
    }

    Task StatusAsync(Connector c, string status)
    {
        c.Status = status;
        // The errorCode is always NoError, and no path in this stub sets a connector to Faulted.
        return CallAsync("StatusNotification", new JsonObject
        {
            ["connectorId"] = c.Id,
            ["errorCode"] = "NoError",
            ["status"] = status,
            ["timestamp"] = Wire.Now(),
        });
    }

    string IdleStatus(Connector c) => !c.Operative ? "Unavailable" : ReservationOf(c) != null ? "Reserved" : "Available";

    /// <summary>One charge: [Authorize,] StartTransaction, Charging, MeterValues every delay (all of
    /// them, or until stopped when samples is null), then StopTransaction with the reason it was stopped for.</summary>
    async Task SessionAsync(Connector c, string tag, bool authorize, int? samples, Profile? txProfile, CancellationToken token)
    {
        using var stopping = CancellationTokenSource.CreateLinkedTokenSource(token);
        c.StopSession = stopping;
        c.StopReason = "Local";
        try
        {
            if (authorize)
            {
                var a = await CallAsync("Authorize", new JsonObject { ["idTag"] = tag });
                var granted = Pl.Field(Pl.Field(a, "idTagInfo"), "status")?.ToJsonString();
                if (granted != "\"Accepted\"")
                {
                    link.Note($"idTag {tag} got {granted ?? "no answer"}: no charge");
                    return;
                }
                await Task.Delay(delayMs, stopping.Token);
            }
            await StatusAsync(c, "Preparing");
            var start = new JsonObject
            {
                ["connectorId"] = c.Id,
                ["idTag"] = tag,
                ["meterStart"] = (long)Math.Round(c.MeterWh),
                ["timestamp"] = Wire.Now(),
            };
            lock (gate)
                if (ReservationOf(c) is { } res && res.IdTag == tag)
                {
                    start["reservationId"] = res.Id;
                    c.Reservation = null;
                }
            var txStatus = "";
            var r = await CallAsync("StartTransaction", start, f =>
            {
                // Taken on the receiving side, so calls right after the reply already see the transaction.
                var id = Pl.Int(f.Payload, "transactionId");
                txStatus = Pl.Field(Pl.Field(f.Payload, "idTagInfo"), "status")?.ToJsonString() ?? "";
                lock (gate)
                {
                    c.TransactionId = id;
                    c.IdTag = tag;
                    c.StartedAt = start["timestamp"]!.GetValue<string>();
                    c.BeginWh = c.MeterWh;
                    c.ChargedSeconds = 0;
                    if (txProfile != null)
                        Install(txProfile with { TransactionId = id });
                }
            });
            if (c.TransactionId == null)
            {
                link.Note("StartTransaction gave no transactionId: no charge");
                return;
            }
            if (txStatus != "\"Accepted\"")
            {
                link.Note($"transaction {c.TransactionId} has idTagInfo status {txStatus}: stopping it");
                c.StopReason = "DeAuthorized";
                return;
            }
            await StatusAsync(c, "Charging");
            for (var i = 0; samples is null || i < samples; i++)
            {
                // Samples go out every --delay milliseconds of real time, yet Advance counts each
                // one as MeterValueSampleInterval seconds of charge. With the defaults of 1000 ms,
                // 60 s and 16 A, each sample adds 16 × 230 × 60 / 3600 ≈ 61.3 Wh, so the three
                // scripted samples add 184 Wh in about three seconds.
                await Task.Delay(delayMs, stopping.Token);
                Advance(c);
                await MeterValuesAsync(c, "Sample.Periodic");
            }
        }
        catch (OperationCanceledException)
        {
        }
        finally
        {
            await EndSessionAsync(c);
        }
    }

    async Task EndSessionAsync(Connector c)
    {
        if (c.TransactionId is int id)
        {
            var stop = new JsonObject
            {
                ["transactionId"] = id,
                ["idTag"] = c.IdTag,
                ["meterStop"] = (long)Math.Round(c.MeterWh),
                ["timestamp"] = Wire.Now(),
                ["reason"] = c.StopReason,
            };
            if (transactionData)
                stop["transactionData"] = new JsonArray(
                    new JsonObject { ["timestamp"] = c.StartedAt, ["sampledValue"] = new JsonArray(Sampled(c.BeginWh, "Transaction.Begin", "Energy.Active.Import.Register", "Wh")) },
                    new JsonObject { ["timestamp"] = Wire.Now(), ["sampledValue"] = new JsonArray(Sampled(c.MeterWh, "Transaction.End", "Energy.Active.Import.Register", "Wh")) });
            // A StopTransaction that gets no CALLRESULT is only counted in missed and is not sent
            // again. TransactionMessageAttempts and TransactionMessageRetryInterval are not
            // applied.
            await CallAsync("StopTransaction", stop);
            lock (gate)
            {
                c.TransactionId = null;
                c.IdTag = null;
                c.CurrentA = 0;
                profiles.RemoveAll(p => p.Purpose == "TxProfile" && p.ConnectorId == c.Id);
            }
        }
        lock (gate)
            if (c.PendingOperative is bool op)
            {
                c.Operative = op;
                c.PendingOperative = null;
            }
        if (c.Status != IdleStatus(c))
            await StatusAsync(c, IdleStatus(c));
        c.StopSession = null;
    }

    Task StopSessionAsync(Connector c, string reason)
    {
        var session = c.Session;
        if (session is not { IsCompleted: false })
            return Task.CompletedTask;
        c.StopReason = reason;
        c.StopSession?.Cancel();
        return session;
    }

    /// <summary>One sample interval (MeterValueSampleInterval simulated seconds) of charging at the allowed current.</summary>
    void Advance(Connector c)
    {
        lock (gate)
        {
            var step = KeyInt("MeterValueSampleInterval") is > 0 and var s ? s : 60;
            c.CurrentA = Math.Max(0, LimitA(c));
            c.ChargedSeconds += step;
            c.MeterWh += c.CurrentA * Volts * step / 3600;
        }
    }

    /// <summary>The car takes maxCurrent unless a charging profile allows less (TxProfile, else
    /// TxDefaultProfile, of the highest stack level; ChargePointMaxProfile caps both).</summary>
    double LimitA(Connector c)
    {
        var limit = maxCurrent;
        var tx = profiles.Where(p => p.Purpose == "TxProfile" && p.ConnectorId == c.Id && (p.TransactionId == null || p.TransactionId == c.TransactionId)).MaxBy(p => p.StackLevel)
            ?? profiles.Where(p => p.Purpose == "TxDefaultProfile" && (p.ConnectorId == c.Id || p.ConnectorId == 0)).MaxBy(p => p.StackLevel);
        foreach (var p in profiles.Where(p => p.Purpose == "ChargePointMaxProfile").Append(tx))
            if (p != null)
            {
                // A profile acts through its periods alone, counted from the simulated seconds
                // since StartTransaction. Its kind, startSchedule, duration, validFrom, validTo,
                // recurrency and numberPhases are not used, so an Absolute or Recurring profile
                // behaves as if it began with the transaction. For example, periods (0, 16) and
                // (120, 6) give 16 A for the first two samples and 6 A from the third, when
                // ChargedSeconds is 120 before its step.
                var period = p.Periods.LastOrDefault(x => x.Start <= c.ChargedSeconds, p.Periods[0]);
                // A limit in W becomes amperes over one 230 V phase, so 6900 W allows 30 A.
                limit = Math.Min(limit, p.Unit == "W" ? period.Limit / Volts : period.Limit);
            }
        return limit;
    }

    string Number(double v) => decimals ? v.ToString("0.0", CultureInfo.InvariantCulture) : Math.Round(v).ToString("0", CultureInfo.InvariantCulture);

    JsonObject Sampled(double value, string context, string measurand, string unit, string? phase = null)
    {
        var s = new JsonObject { ["value"] = Number(value), ["context"] = context, ["measurand"] = measurand, ["location"] = "Outlet", ["unit"] = unit };
        if (phase != null)
            s["phase"] = phase;
        return s;
    }

    Task MeterValuesAsync(Connector c, string context)
    {
        var mv = new JsonObject { ["connectorId"] = c.Id };
        lock (gate)
        {
            if (c.TransactionId is int tx)
                mv["transactionId"] = tx;
            mv["meterValue"] = new JsonArray(new JsonObject
            {
                ["timestamp"] = Wire.Now(),
                ["sampledValue"] = new JsonArray(
                    Sampled(c.CurrentA * Volts, context, "Power.Active.Import", "W"),
                    Sampled(c.MeterWh, context, "Energy.Active.Import.Register", "Wh"),
                    Sampled(c.CurrentA, context, "Current.Import", "A", "L1")),
            });
        }
        return CallAsync("MeterValues", mv);
    }

    Connector? At(int connectorId) => connectorId >= 1 && connectorId <= conns.Length ? conns[connectorId - 1] : null;

    (int Id, string IdTag, DateTime Expiry)? ReservationOf(Connector c)
    {
        // An expired reservation is dropped only when it is looked at here. No StatusNotification
        // leaves Reserved at the moment of expiry, as a station would send; one is sent only if a
        // later step reports the connector's status.
        if (c.Reservation is { } r && r.Expiry <= DateTime.UtcNow)
            c.Reservation = null;
        return c.Reservation;
    }

    static JsonObject Status(string s) => new() { ["status"] = s };

    Reply Refuse(string status, string why)
    {
        link.Note($"answering {status}: {why}");
        return new(Status(status));
    }

    Reply Handle(Frame f)
    {
        var p = f.Payload;
        // ClearCache is accepted with nothing to clear, because this stub keeps no authorization
        // cache. DataTransfer gets UnknownVendorId whatever vendorId it names.
        // GetCompositeSchedule, GetDiagnostics, UpdateFirmware and any other action not listed get
        // a NotImplemented CALLERROR.
        return f.Action switch
        {
            "SetChargingProfile" => SetChargingProfile(p),
            "ClearChargingProfile" => ClearChargingProfile(p),
            "TriggerMessage" => TriggerMessage(p),
            "RemoteStartTransaction" => RemoteStart(p),
            "RemoteStopTransaction" => RemoteStop(p),
            "Reset" => Reset(p),
            "ChangeConfiguration" => ChangeConfiguration(p),
            "GetConfiguration" => GetConfiguration(p),
            "UnlockConnector" => Unlock(p),
            "ChangeAvailability" => ChangeAvailability(p),
            "ReserveNow" => ReserveNow(p),
            "CancelReservation" => CancelReservation(p),
            "SendLocalList" => SendLocalList(p),
            "GetLocalListVersion" => new(new JsonObject { ["listVersion"] = KeyValue("LocalAuthListEnabled") == "true" ? listVersion : -1 }),
            "ClearCache" => new(Status("Accepted")),
            "DataTransfer" => new(Status("UnknownVendorId")),
            _ => throw new OcppError("NotImplemented", $"{f.Action} is not implemented by this station"),
        };
    }

    Profile ParseProfile(JsonNode cp, int connectorId)
    {
        var kind = Pl.Enum(cp, "chargingProfileKind", "Absolute", "Recurring", "Relative");
        if (kind == "Recurring" && Pl.Field(cp, "recurrencyKind") is null)
            throw new OcppError("OccurenceConstraintViolation", "a Recurring profile needs recurrencyKind");
        var schedule = Pl.Need(cp, "chargingSchedule");
        var periods = Pl.Arr(schedule, "chargingSchedulePeriod").Select(x => (Pl.Num(x, "startPeriod"), Pl.Num(x, "limit"))).OrderBy(x => x.Item1).ToList();
        if (periods.Count == 0)
            throw new OcppError("PropertyConstraintViolation", "chargingSchedulePeriod is empty");
        return new Profile(Pl.Int(cp, "chargingProfileId"), connectorId, Pl.Enum(cp, "chargingProfilePurpose", Purposes), Pl.Int(cp, "stackLevel"),
            Pl.OptInt(cp, "transactionId"), Pl.Enum(schedule, "chargingRateUnit", "A", "W"), periods);
    }

    void Install(Profile p)
    {
        // ChargeProfileMaxStackLevel, ChargingScheduleMaxPeriods and MaxChargingProfilesInstalled
        // are reported as keys, but profiles are not checked against them.
        profiles.RemoveAll(x => x.Id == p.Id || x.ConnectorId == p.ConnectorId && x.Purpose == p.Purpose && x.StackLevel == p.StackLevel);
        profiles.Add(p);
    }

    Reply SetChargingProfile(JsonNode? p)
    {
        var connectorId = Pl.Int(p, "connectorId");
        var profile = ParseProfile(Pl.Need(p, "csChargingProfiles"), connectorId);
        lock (gate)
        {
            var c = At(connectorId);
            if (connectorId != 0 && c == null)
                return Refuse("Rejected", $"there is no connector {connectorId}");
            if (profile.Purpose == "ChargePointMaxProfile" && connectorId != 0)
                return Refuse("Rejected", "a ChargePointMaxProfile goes on connector 0");
            if (profile.Purpose == "TxProfile" && c?.TransactionId is null)
                return Refuse("Rejected", $"TxProfile but connector {connectorId} has no transaction");
            if (profile.Purpose == "TxProfile" && profile.TransactionId is int t && t != c!.TransactionId)
                return Refuse("Rejected", $"TxProfile for transaction {t}, but connector {connectorId} runs {c.TransactionId}");
            Install(profile);
            link.Note($"profile {profile.Id} ({profile.Purpose}) on connector {connectorId}: " +
                string.Join(", ", conns.Select(x => $"connector {x.Id} may take {LimitA(x).ToString("0.#", CultureInfo.InvariantCulture)} A")));
        }
        return new(Status("Accepted"));
    }

    Reply ClearChargingProfile(JsonNode? p)
    {
        var id = Pl.OptInt(p, "id");
        var connectorId = Pl.OptInt(p, "connectorId");
        var purpose = Pl.OptEnum(p, "chargingProfilePurpose", Purposes);
        var level = Pl.OptInt(p, "stackLevel");
        int removed;
        lock (gate)
            removed = profiles.RemoveAll(x => id is int i ? x.Id == i
                : (connectorId is null || x.ConnectorId == connectorId) && (purpose is null || x.Purpose == purpose) && (level is null || x.StackLevel == level));
        link.Note($"ClearChargingProfile removed {removed} profile(s)");
        return new(Status(removed > 0 ? "Accepted" : "Unknown"));
    }

    Reply TriggerMessage(JsonNode? p)
    {
        var what = Pl.Enum(p, "requestedMessage", "BootNotification", "DiagnosticsStatusNotification", "FirmwareStatusNotification", "Heartbeat", "MeterValues", "StatusNotification");
        var connectorId = Pl.OptInt(p, "connectorId");
        if (connectorId is int n && (n < 0 || n > conns.Length))
            return Refuse("Rejected", $"there is no connector {n}");
        var targets = connectorId is > 0 ? [conns[connectorId.Value - 1]] : conns;
        Func<Task> after = what switch
        {
            "BootNotification" => () => CallAsync("BootNotification", BootPayload()),
            "Heartbeat" => () => CallAsync("Heartbeat", []),
            "DiagnosticsStatusNotification" => () => CallAsync("DiagnosticsStatusNotification", Status("Idle")),
            "FirmwareStatusNotification" => () => CallAsync("FirmwareStatusNotification", Status("Idle")),
            "MeterValues" => async () =>
            {
                foreach (var c in targets)
                    await MeterValuesAsync(c, "Trigger");
            },
            _ => async () =>
            {
                if (connectorId == 0)
                    await CallAsync("StatusNotification", new JsonObject { ["connectorId"] = 0, ["errorCode"] = "NoError", ["status"] = "Available", ["timestamp"] = Wire.Now() });
                else
                    foreach (var c in targets)
                        await StatusAsync(c, c.Status);
            },
        };
        return new(Status("Accepted"), after);
    }

    Reply RemoteStart(JsonNode? p)
    {
        var tag = Pl.Str(p, "idTag");
        var connectorId = Pl.OptInt(p, "connectorId");
        var profile = Pl.Field(p, "chargingProfile") is JsonNode cp ? ParseProfile(cp, connectorId ?? 0) : null;
        if (profile != null && profile.Purpose != "TxProfile")
            return Refuse("Rejected", "the chargingProfile of a remote start must be a TxProfile");
        lock (gate)
        {
            bool Free(Connector x) => x.Operative && !x.Busy && x.TransactionId == null && (ReservationOf(x) is not { } r || r.IdTag == tag);
            var c = connectorId is int i ? At(i) : conns.FirstOrDefault(Free);
            if (c == null || !Free(c))
                return Refuse("Rejected", c == null ? "no free connector" : $"connector {c.Id} is busy, reserved or unavailable");
            var authorize = KeyValue("AuthorizeRemoteTxRequests") == "true";
            var session = new Task<Task>(() => SessionAsync(c, tag, authorize, null, profile == null ? null : profile with { ConnectorId = c.Id }, connection.Token));
            c.Session = session.Unwrap();
            return new(Status("Accepted"), () =>
            {
                session.Start();
                return c.Session;
            });
        }
    }

    Reply RemoteStop(JsonNode? p)
    {
        var tx = Pl.Int(p, "transactionId");
        lock (gate)
        {
            var c = conns.FirstOrDefault(x => x.TransactionId == tx);
            return c == null ? Refuse("Rejected", $"no transaction {tx} here") : new(Status("Accepted"), () => StopSessionAsync(c, "Remote"));
        }
    }

    Reply Reset(JsonNode? p)
    {
        var type = Pl.Enum(p, "type", "Hard", "Soft");
        // A reset here ends the transactions, closes the websocket and connects again in the same
        // process. The configuration keys, the non-transaction profiles and the local list are
        // kept. Hard and Soft differ only in the stop reason given.
        return new(Status("Accepted"), async () =>
        {
            resetType = type;
            await Task.WhenAll(conns.Select(c => StopSessionAsync(c, type == "Hard" ? "HardReset" : "SoftReset")));
            connection.Cancel();
        });
    }

    Reply ChangeConfiguration(JsonNode? p)
    {
        var key = Pl.Str(p, "key");
        var value = Pl.Str(p, "value");
        lock (gate)
        {
            if (!keys.TryGetValue(key, out var cur))
                return Refuse("NotSupported", $"no key {key}");
            if (cur.ReadOnly)
                return Refuse("Rejected", $"{cur.Key} is read-only");
            // The type of a key is inferred from its current value. For example, with
            // HeartbeatInterval at 300, "60" is accepted while "-5" and "1.5" are Rejected.
            // RebootRequired is never answered; a new HeartbeatInterval or
            // MeterValueSampleInterval applies from the next heartbeat wait or sample.
            if (int.TryParse(cur.Value, out _) && !uint.TryParse(value, NumberStyles.None, CultureInfo.InvariantCulture, out _))
                return Refuse("Rejected", $"{cur.Key} takes a whole number, not '{value}'");
            if (bool.TryParse(cur.Value, out _))
            {
                if (!bool.TryParse(value, out var b))
                    return Refuse("Rejected", $"{cur.Key} takes true or false, not '{value}'");
                value = b ? "true" : "false";
            }
            keys[key] = (cur.Key, value, false);
            link.Note($"{cur.Key} = {value}");
        }
        return new(Status("Accepted"));
    }

    Reply GetConfiguration(JsonNode? p)
    {
        // The number of keys asked for is not checked against GetConfigurationMaxKeys.
        var asked = Pl.Field(p, "key") is null ? [] : Pl.Arr(p, "key").Select(k => k?.GetValueKind() == System.Text.Json.JsonValueKind.String
            ? k.GetValue<string>() : throw new OcppError("TypeConstraintViolation", "key must list strings")).ToList();
        var known = new JsonArray();
        var unknown = new JsonArray();
        lock (gate)
            foreach (var k in asked.Count > 0 ? asked : keys.Keys.ToList())
                if (keys.TryGetValue(k, out var v))
                    known.Add(new JsonObject { ["key"] = v.Key, ["readonly"] = v.ReadOnly, ["value"] = v.Value });
                else
                    unknown.Add(k);
        var r = new JsonObject { ["configurationKey"] = known };
        if (unknown.Count > 0)
            r["unknownKey"] = unknown;
        return new(r);
    }

    Reply Unlock(JsonNode? p)
    {
        var c = At(Pl.Int(p, "connectorId"));
        if (c == null)
            return Refuse("NotSupported", "there is no such connector");
        // Any existing connector is answered Unlocked, because this stub has no lock that can
        // fail. A running charge is ended with reason UnlockCommand once the answer is sent.
        return new(Status("Unlocked"), c.Busy ? () => StopSessionAsync(c, "UnlockCommand") : null);
    }

    Reply ChangeAvailability(JsonNode? p)
    {
        var connectorId = Pl.Int(p, "connectorId");
        var operative = Pl.Enum(p, "type", "Inoperative", "Operative") == "Operative";
        if (connectorId < 0 || connectorId > conns.Length)
            return Refuse("Rejected", $"there is no connector {connectorId}");
        var changed = new List<Connector>();
        var scheduled = false;
        // Connector 0 changes each connector in turn, and no StatusNotification for connector 0
        // itself is sent.
        lock (gate)
            foreach (var c in connectorId == 0 ? conns : [conns[connectorId - 1]])
                if (c.Operative == operative)
                    c.PendingOperative = null;
                else if (c.Busy || c.TransactionId != null)
                {
                    c.PendingOperative = operative;
                    scheduled = true;
                }
                else
                {
                    c.Operative = operative;
                    changed.Add(c);
                }
        return new(Status(scheduled ? "Scheduled" : "Accepted"), async () =>
        {
            foreach (var c in changed)
                await StatusAsync(c, IdleStatus(c));
        });
    }

    Reply ReserveNow(JsonNode? p)
    {
        var connectorId = Pl.Int(p, "connectorId");
        var expiry = Pl.Date(p, "expiryDate");
        var tag = Pl.Str(p, "idTag");
        // parentIdTag is checked only for its type; it is not stored or used.
        Pl.OptStr(p, "parentIdTag");
        var id = Pl.Int(p, "reservationId");
        if (connectorId == 0 && KeyValue("ReserveConnectorZeroSupported") != "true")
            return Refuse("Rejected", "reservations of connector 0 are not supported");
        var c = At(connectorId);
        if (c == null)
            return Refuse("Rejected", $"there is no connector {connectorId}");
        lock (gate)
        {
            var status = !c.Operative ? "Unavailable"
                : c.Status == "Faulted" ? "Faulted"
                : c.Busy || c.TransactionId != null || ReservationOf(c) is { } r && r.Id != id ? "Occupied"
                : expiry <= DateTime.UtcNow ? "Rejected" : "Accepted";
            if (status != "Accepted")
                return Refuse(status, $"connector {c.Id} cannot take reservation {id}");
            foreach (var x in conns.Where(x => x.Reservation?.Id == id))
                x.Reservation = null;
            c.Reservation = (id, tag, expiry);
        }
        return new(Status("Accepted"), () => StatusAsync(c, "Reserved"));
    }

    Reply CancelReservation(JsonNode? p)
    {
        var id = Pl.Int(p, "reservationId");
        lock (gate)
        {
            var c = conns.FirstOrDefault(x => ReservationOf(x)?.Id == id);
            if (c == null)
                return Refuse("Rejected", $"no reservation {id}");
            c.Reservation = null;
            return new(Status("Accepted"), c.Busy || c.Status != "Reserved" ? null : () => StatusAsync(c, IdleStatus(c)));
        }
    }

    Reply SendLocalList(JsonNode? p)
    {
        var version = Pl.Int(p, "listVersion");
        var type = Pl.Enum(p, "updateType", "Differential", "Full");
        // The stored list is never consulted, because Authorize always goes to the central system.
        // Only SendLocalListMaxLength limits an update; LocalAuthListMaxLength is not checked.
        var list = Pl.Field(p, "localAuthorizationList") is null ? [] : Pl.Arr(p, "localAuthorizationList");
        var entries = list.Select(e => (Tag: Pl.Str(e, "idTag"), Info: Pl.Field(e, "idTagInfo"))).ToList();
        foreach (var e in entries.Where(e => e.Info != null))
            Pl.Enum(e.Info, "status", TagStatuses);
        lock (gate)
        {
            if (KeyValue("LocalAuthListEnabled") != "true")
                return Refuse("NotSupported", "LocalAuthListEnabled is false");
            if (entries.Count > KeyInt("SendLocalListMaxLength"))
                return Refuse("Failed", $"{entries.Count} entries are more than SendLocalListMaxLength");
            if (type == "Differential" && version <= listVersion)
                return Refuse("VersionMismatch", $"version {version} is not above {listVersion}");
            if (type == "Full")
                localList.Clear();
            foreach (var (tag, info) in entries)
                if (info == null)
                    localList.Remove(tag);
                else
                    localList[tag] = info.DeepClone();
            listVersion = version;
            link.Note($"local list version {version}: {localList.Count} idTag(s)");
        }
        return new(Status("Accepted"));
    }
}
