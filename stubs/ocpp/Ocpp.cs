// Shared by the two OCPP 1.6-J stand-ins (Station.cs stands in for a charging station, Central.cs
// for a central system): OCPP-J message frames over one websocket, [2,id,"Action",{..}] CALL,
// [3,id,{..}] CALLRESULT and [4,id,"Code","text",{..}] CALLERROR, written compact, and one stdout
// line for every frame in and out:  HH:mm:ss.fff <role> <BoxId> IN|OUT|--- <frame or note>
using System.Collections.Concurrent;
using System.Globalization;
using System.Net.WebSockets;
using System.Text;
using System.Text.Encodings.Web;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace OcppStandIn;

sealed record Frame(int Type, string Id, string Action, JsonNode? Payload, string ErrorCode, string ErrorText);

/// <summary>What a CALL is answered with, and what to do once the answer is sent.</summary>
sealed record Reply(JsonNode Payload, Func<Task>? After = null);

/// <summary>A CALL that cannot be answered: sent back as a CALLERROR with this OCPP-J error code.</summary>
sealed class OcppError(string code, string text) : Exception(text)
{
    public string Code { get; } = code;
}

static class Wire
{
    static readonly JsonSerializerOptions Compact = new() { Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping };

    public static string Json(JsonNode? node) => node?.ToJsonString(Compact) ?? "{}";
    static string Quote(string s) => JsonSerializer.Serialize(s, Compact);
    public static string Call(string id, string action, JsonNode? payload) => $"[2,{Quote(id)},{Quote(action)},{Json(payload)}]";
    public static string Result(string id, JsonNode? payload) => $"[3,{Quote(id)},{Json(payload)}]";
    public static string Error(string id, string code, string text) => $"[4,{Quote(id)},{Quote(code)},{Quote(text)},{{}}]";
    public static string Now() => DateTime.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", CultureInfo.InvariantCulture);

    public static Frame Parse(string text)
    {
        if (JsonNode.Parse(text) is not JsonArray a || a.Count < 3)
            throw new OcppError("FormationViolation", "not an OCPP-J frame");
        var type = a[0]!.GetValue<int>();
        // The message id is taken as any string; OCPP-J caps it at 36 characters, which this stub
        // does not check.
        var id = a[1]!.GetValue<string>();
        return type switch
        {
            2 when a.Count >= 4 => new Frame(2, id, a[2]!.GetValue<string>(), a[3], "", ""),
            3 => new Frame(3, id, "", a[2], "", ""),
            4 when a.Count >= 4 => new Frame(4, id, "", a.Count > 4 ? a[4] : null, a[2]!.GetValue<string>(), a[3]!.GetValue<string>()),
            _ => throw new OcppError("FormationViolation", $"message type {type} with {a.Count} elements"),
        };
    }

    public static void Log(string role, string box, string dir, string text) =>
        Console.WriteLine($"{DateTime.Now.ToString("HH:mm:ss.fff", CultureInfo.InvariantCulture)} {role} {box} {dir} {text.Replace("\r", "\\r").Replace("\n", "\\n")}");
}

/// <summary>Reads payload fields strictly, as the OCPP 1.6-J schemas have them; a fault becomes a CALLERROR.</summary>
static class Pl
{
    public static JsonNode? Field(JsonNode? p, string name) => p is JsonObject o && o.TryGetPropertyValue(name, out var v) ? v : null;
    public static JsonNode Need(JsonNode? p, string name) => Field(p, name) ?? throw new OcppError("FormationViolation", $"{name} is missing");

    public static string Str(JsonNode? p, string name)
    {
        var v = Need(p, name);
        return v.GetValueKind() == JsonValueKind.String ? v.GetValue<string>() : throw new OcppError("TypeConstraintViolation", $"{name} must be a string, got {v.ToJsonString()}");
    }

    public static string? OptStr(JsonNode? p, string name) => Field(p, name) is null ? null : Str(p, name);

    public static double Num(JsonNode? p, string name)
    {
        var v = Need(p, name);
        return v.GetValueKind() == JsonValueKind.Number ? v.GetValue<double>() : throw new OcppError("TypeConstraintViolation", $"{name} must be a number, got {v.ToJsonString()}");
    }

    public static long Long(JsonNode? p, string name)
    {
        var d = Num(p, name);
        return d == Math.Floor(d) ? (long)d : throw new OcppError("TypeConstraintViolation", $"{name} must be a whole number, got {d.ToString(CultureInfo.InvariantCulture)}");
    }

    public static int Int(JsonNode? p, string name) => checked((int)Long(p, name));
    public static int? OptInt(JsonNode? p, string name) => Field(p, name) is null ? null : Int(p, name);

    /// <summary>
    /// Any form DateTime.TryParse can read is accepted, and a value without an offset is taken as
    /// UTC. OCPP 1.6-J payloads carry ISO 8601 dates, but this stub refuses only what cannot be
    /// parsed at all.
    /// </summary>
    public static DateTime Date(JsonNode? p, string name) =>
        DateTime.TryParse(Str(p, name), CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal | DateTimeStyles.AdjustToUniversal, out var d)
            ? d : throw new OcppError("TypeConstraintViolation", $"{name} is not a date");

    public static JsonArray Arr(JsonNode? p, string name) =>
        Need(p, name) as JsonArray ?? throw new OcppError("TypeConstraintViolation", $"{name} must be an array");

    public static string Enum(JsonNode? p, string name, params string[] allowed)
    {
        var s = Str(p, name);
        return allowed.Contains(s) ? s : throw new OcppError("PropertyConstraintViolation", $"{name} '{s}' is not one of {string.Join('|', allowed)}");
    }

    public static string? OptEnum(JsonNode? p, string name, params string[] allowed) => Field(p, name) is null ? null : Enum(p, name, allowed);
}

/// <summary>
/// One OCPP-J websocket: sends one frame at a time, pairs CALLRESULT/CALLERROR with the CALLs sent,
/// and hands every CALL received to OnCall, whose Reply is sent back before its After step starts.
/// </summary>
sealed class Link(WebSocket ws, string role, string box, string idPrefix)
{
    sealed record Waiting(TaskCompletionSource<Frame> Done, Action<Frame>? OnReply);

    readonly SemaphoreSlim sendLock = new(1, 1);
    readonly ConcurrentDictionary<string, Waiting> pending = new();
    static int lastId;              // process-wide, so ids stay unique across reconnections

    public Func<Frame, Task<Reply>>? OnCall { get; set; }
    public WebSocket Socket => ws;

    public void Note(string text) => Wire.Log(role, box, "---", text);

    public async Task SendAsync(string text)
    {
        await sendLock.WaitAsync();
        try
        {
            Wire.Log(role, box, "OUT", text);
            await ws.SendAsync(Encoding.UTF8.GetBytes(text), WebSocketMessageType.Text, true, CancellationToken.None);
        }
        finally
        {
            sendLock.Release();
        }
    }

    /// <summary>
    /// Sends a CALL and waits for its reply; null when none came in time or the link is gone.
    /// OnReply gets a CALLRESULT on the receiving side, before the next frame is read.
    /// </summary>
    public async Task<Frame?> CallAsync(string action, JsonNode payload, TimeSpan timeout, Action<Frame>? onReply = null)
    {
        var id = idPrefix + Interlocked.Increment(ref lastId).ToString(CultureInfo.InvariantCulture);
        var waiting = new Waiting(new TaskCompletionSource<Frame>(TaskCreationOptions.RunContinuationsAsynchronously), onReply);
        // Each CALL waits under its own id, so several can be outstanding at once. OCPP-J has a
        // side send a new CALL only once its earlier ones are answered or have timed out; this
        // stub leaves that to its callers.
        pending[id] = waiting;
        try
        {
            await SendAsync(Wire.Call(id, action, payload));
            var done = await Task.WhenAny(waiting.Done.Task, Task.Delay(timeout));
            if (done == waiting.Done.Task && waiting.Done.Task.IsCompletedSuccessfully)
                return waiting.Done.Task.Result;
            Note(done == waiting.Done.Task ? $"link closed before the reply to {action} {id}" : $"no reply to {action} {id} within {timeout.TotalSeconds:0.#} s");
            return null;
        }
        catch (Exception e) when (e is WebSocketException or InvalidOperationException or ObjectDisposedException)
        {
            Note($"cannot send {action}: {e.Message}");
            return null;
        }
        finally
        {
            pending.TryRemove(id, out _);
        }
    }

    /// <summary>Receives until the socket closes (or stop); every frame is logged, then handled.</summary>
    public async Task RunAsync(CancellationToken stop)
    {
        var buffer = new byte[8192];
        var message = new MemoryStream();
        try
        {
            while (ws.State == WebSocketState.Open)
            {
                message.SetLength(0);
                WebSocketReceiveResult r;
                do
                {
                    r = await ws.ReceiveAsync(buffer, stop);
                    message.Write(buffer, 0, r.Count);
                } while (!r.EndOfMessage && r.MessageType != WebSocketMessageType.Close);
                if (r.MessageType == WebSocketMessageType.Close)
                {
                    Note($"closed by the peer ({r.CloseStatus} {r.CloseStatusDescription})");
                    if (ws.State == WebSocketState.CloseReceived)
                        await ws.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None);
                    break;
                }
                var text = Encoding.UTF8.GetString(message.GetBuffer(), 0, (int)message.Length);
                Wire.Log(role, box, "IN", text);
                await DispatchAsync(text);
            }
        }
        catch (OperationCanceledException)
        {
        }
        catch (WebSocketException e)
        {
            Note($"link lost: {e.Message}");
        }
        finally
        {
            foreach (var w in pending.Values)
                w.Done.TrySetCanceled();
        }
    }

    /// <summary>Sends our half of the closing handshake; RunAsync ends when the peer answers it.</summary>
    public async Task CloseAsync(string why)
    {
        try
        {
            if (ws.State == WebSocketState.Open)
            {
                Note($"closing: {why}");
                await ws.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, why, CancellationToken.None);
            }
        }
        catch (Exception e) when (e is WebSocketException or InvalidOperationException or ObjectDisposedException)
        {
            Note($"close failed: {e.Message}");
        }
    }

    async Task DispatchAsync(string text)
    {
        Frame f;
        try
        {
            f = Wire.Parse(text);
        }
        catch (Exception e)
        {
            Note($"unreadable frame: {e.Message}");
            await RefuseUnreadableCallAsync(text, e.Message);
            return;
        }
        if (f.Type == 2)
        {
            Reply reply;
            try
            {
                reply = await OnCall!(f);
            }
            catch (Exception e)
            {
                var code = e is OcppError o ? o.Code : e is InvalidOperationException or FormatException or OverflowException ? "TypeConstraintViolation" : "InternalError";
                Note($"{f.Action} {f.Id} refused: {code} {e.Message}");
                // The CALLERROR sent here always has an empty details object, so the refusal is
                // carried only by the code and the description string.
                await SendAsync(Wire.Error(f.Id, code, e.Message));
                return;
            }
            await SendAsync(Wire.Result(f.Id, reply.Payload));
            if (reply.After != null)
                _ = Task.Run(async () =>
                {
                    try { await reply.After(); }
                    catch (Exception e) { Note($"after {f.Action}: {e.Message}"); }
                });
        }
        else if (pending.TryGetValue(f.Id, out var w))
        {
            if (f.Type == 4)
                Note($"CALLERROR {f.ErrorCode} for {f.Id}: {f.ErrorText}");
            else
                try { w.OnReply?.Invoke(f); }
                catch (Exception e) { Note($"reply {f.Id} not usable: {e.Message}"); }
            w.Done.TrySetResult(f);
        }
        else
        {
            Note($"reply to {f.Id}, which is not waiting (unknown or late)");
        }
    }

    async Task RefuseUnreadableCallAsync(string text, string why)
    {
        try
        {
            if (JsonNode.Parse(text) is JsonArray a && a.Count > 1 && a[0]?.GetValueKind() == JsonValueKind.Number
                && a[0]!.GetValue<int>() == 2 && a[1]?.GetValueKind() == JsonValueKind.String)
                await SendAsync(Wire.Error(a[1]!.GetValue<string>(), "FormationViolation", why));
        }
        catch (Exception)
        {
            // Not even JSON: there is no message id to answer.
        }
    }
}

/// <summary>Command-line options: flags and "--name value" pairs anywhere, the rest positional.</summary>
sealed class Options(IEnumerable<string> args)
{
    readonly List<string> rest = args.ToList();

    public bool Flag(string name) => rest.Remove(name);

    public string? Value(string name)
    {
        var i = rest.IndexOf(name);
        if (i < 0)
            return null;
        if (i + 1 >= rest.Count)
            throw new ArgumentException($"{name} needs a value");
        var v = rest[i + 1];
        rest.RemoveRange(i, 2);
        return v;
    }

    public int Int(string name, int fallback) => Value(name) is not string v ? fallback
        : int.TryParse(v, NumberStyles.None, CultureInfo.InvariantCulture, out var n) ? n : throw new ArgumentException($"{name} needs a whole number, got {v}");

    public List<string> Values(string name)
    {
        var all = new List<string>();
        while (Value(name) is string v)
            all.Add(v);
        return all;
    }

    public List<string> Positionals() =>
        rest.FirstOrDefault(a => a.StartsWith("--", StringComparison.Ordinal)) is string unknown ? throw new ArgumentException($"unknown option {unknown}") : rest;
}
