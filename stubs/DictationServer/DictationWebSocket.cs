// Stand-in for the dictation service's WebSockets (PROTOCOL sections 8 and 9): fast dictation (wsapi/v2/dictation/topics/<topic>)
// and a wireless microphone's dictation by observer key (wsapi/v2/wsrouter/<key>).
using System.Net.WebSockets;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;

static class DictationWebSocket
{
    const double SilenceSeconds = 15;   // audio with no speech in it for this long ends a dictation with TOO_MUCH_SILENCE

    // Frequent keep-alive frames: the client's WebSocket over Mono's TLS stream gets a frame out only once one comes in.
    static readonly WebSocketAcceptContext Accept = new() { KeepAliveInterval = TimeSpan.FromMilliseconds(100) };

    public static void Map(WebApplication app)
    {
        app.Map("/wsapi/v2/dictation/topics/{topic}", async (HttpContext c, string topic) =>
        {
            if (!c.WebSockets.IsWebSocketRequest) return Results.Text("WebSocket expected", "text/plain", statusCode: 400);
            using var ws = await c.WebSockets.AcceptWebSocketAsync(Accept);
            await new Session(ws, topic, null).Run();
            return Results.Empty;
        });
        app.Map("/wsapi/v2/wsrouter/{key}", async (HttpContext c, string key) =>
        {
            if (!c.WebSockets.IsWebSocketRequest) return Results.Text("WebSocket expected", "text/plain", statusCode: 400);
            using var ws = await c.WebSockets.AcceptWebSocketAsync(Accept);
            await new Session(ws, null, key).Run();
            return Results.Empty;
        });
    }

    class Session
    {
        readonly WebSocket ws;
        readonly string topic, observerKey;
        readonly SemaphoreSlim sending = new(1, 1);
        DictationJob job;
        bool stable = true, hypothesis = true, closed;

        public Session(WebSocket ws, string topic, string observerKey) { this.ws = ws; this.topic = topic; this.observerKey = observerKey; }

        public async Task Run()
        {
            var buffer = new byte[64 * 1024];
            var message = new MemoryStream();
            Task sender = null;
            try
            {
                while (ws.State == WebSocketState.Open && !closed)
                {
                    var r = await ws.ReceiveAsync(buffer, CancellationToken.None);
                    if (r.MessageType == WebSocketMessageType.Close) break;
                    message.Write(buffer, 0, r.Count);
                    if (!r.EndOfMessage) continue;
                    var data = message.ToArray();
                    message.SetLength(0);
                    if (r.MessageType == WebSocketMessageType.Binary)
                    {
                        if (job == null || observerKey != null) { await Error("VIOLATED_POLICY", "audio before STARTDICTATION"); break; }
                        if (!job.AudioDone) job.AddAudio(data);
                        continue;
                    }
                    var m = JsonNode.Parse(Encoding.UTF8.GetString(data)) as JsonObject;
                    var method = Str(m, "method");
                    if (job == null)
                    {
                        if (method != "STARTDICTATION") { await Error("VIOLATED_POLICY", "STARTDICTATION expected first"); break; }
                        if (!await Start(Obj(m, "params"))) break;
                        sender = Task.Run(Send);
                    }
                    else if (method == "HEARTBEAT")
                    {
                        var hb = Obj(m, "heartbeatData");
                        await Frame(new JsonObject
                        {
                            ["apiVersion"] = "1.0", ["method"] = "HEARTBEAT", ["id"] = job.Id,
                            ["heartbeatData"] = new JsonObject { ["sequenceNumber"] = (int?)hb?["sequenceNumber"] ?? 0, ["clientSentMilliseconds"] = (long?)hb?["clientSentMilliseconds"] ?? 0, ["serverReceivedTimeStamp"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() },
                        });
                    }
                    else if (method == "AUDIODONE") job.AudioDone = true;
                    else if (method == "BOUNDARYREQUEST") job.Boundary = (double?)Obj(m, "params")?["requestedBoundaryTime"] ?? 0;
                    else if (method == "CANCEL") { job.Fail("cancelled"); break; }
                }
            }
            catch (Exception e) { Console.WriteLine("websocket: " + e.Message); }
            closed = true;
            if (job != null && !job.Done) job.Fail("connection closed");
            if (sender != null) await sender;
            await Close();
        }

        // STARTDICTATION: credentials, audio format, commands and subscriptions; answers with the dictation id.
        async Task<bool> Start(JsonObject p)
        {
            var id = Str(p, "id");
            var key = Str(p, "apikey");
            var u = key != "" ? Auth.ApiKey(id, key) : Auth.Password(id, Str(p, "authorization"));
            if (u == null || !u.Enabled || u.Locked) { await Error("AUTH_FAILED", "invalid user name, password or API key"); return false; }
            var subs = (p?["returnSubscriptions"] as JsonArray)?.Select(s => (string)s).ToList();
            var given = (p?["commandList"] as JsonArray)?.OfType<JsonObject>().Select(x => (Id: Str(x, "commandId"), Phrase: Str(x, "commandPhrase"))).ToList() ?? new();
            job = new DictationJob { Kind = "fast", User = u, Topic = topic ?? "", ExternalId = Str(p, "externalId"), Metadata = Str(p, "metadata"), Microphone = Str(p, "microphone") };
            if (observerKey != null)
            {
                var mic = DictationWireless.ByObserverKey(observerKey);
                if (mic == null || mic.Destination.User != u) { await Error("OBSERVER_NOT_FOUND", $"no microphone dictation for observer key {observerKey}"); return false; }
                job.Kind = "wireless";
                job.AudioPath = mic.AudioPath;
                job.UrlAudioComplete = false;
                job.Format = DictationAudio.Format(Store.FileAt(mic.AudioPath)?.ContentType);
                subs = mic.Destination.Subscriptions;
            }
            else
            {
                job.Format = Str(Obj(p, "audioFormat"), "encoding") is { Length: > 0 } enc ? enc : "ogg";
                job.Commands = given.Where(x => x.Id != "" && Recognizer.Words(x.Phrase) != "").GroupBy(x => Recognizer.Words(x.Phrase)).Select(g => g.First()).ToList();
            }
            if (subs != null) { stable = subs.Contains("STABLETEXT"); hypothesis = subs.Contains("HYPOTHESISTEXT") || !stable; }
            Dictations.Add(job);
            await Frame(new JsonObject { ["apiVersion"] = "1.0", ["method"] = "STARTDICTATION", ["id"] = job.Id });
            var invalid = given.Where(x => x.Id == "" || Recognizer.Words(x.Phrase) == "").ToList();
            if (invalid.Count > 0) await Warning("INVALID_COMMANDS", string.Join(", ", invalid.Select(x => x.Id)));
            if (given.Count - invalid.Count > job.Commands.Count)
                await Warning("DUPLICATE_COMMANDS", string.Join(", ", given.Except(invalid).Except(job.Commands).Select(x => x.Id)));
            return true;
        }

        // Sends what recognition has added: COMMAND frames, STABLETEXT per committed segment, HYPOTHESISTEXT for the rest;
        // the last text frame carries textDone:true, then the socket is closed.
        async Task Send()
        {
            int sent = 0;
            string lastHypothesis = "";
            while (true)
            {
                bool done; string error, pending, full; List<Segment> fresh; double seconds;
                lock (job) { done = job.Done; error = job.Error; pending = job.Pending; full = job.Text; fresh = job.Stable.Skip(sent).ToList(); seconds = job.AudioSeconds; }
                if (error == "connection closed" || error == "cancelled") return;
                if (error != null) { await Error("UNINTELLIGIBLE_AUDIO", error); closed = true; await Close(); return; }
                if (seconds >= SilenceSeconds && full == "" && fresh.Count == 0 && sent == 0)
                {
                    job.Fail("too much silence");
                    await Error("TOO_MUCH_SILENCE", $"no speech in {seconds:0} seconds of audio");
                    closed = true; await Close(); return;
                }
                for (int i = 0; i < fresh.Count; i++)
                {
                    var s = fresh[i];
                    sent++;
                    foreach (var cmd in s.Commands)
                        await Frame(new JsonObject
                        {
                            ["apiVersion"] = "1.0", ["method"] = "COMMAND", ["id"] = job.Id,
                            ["commandData"] = new JsonObject { ["word"] = cmd.Phrase, ["id"] = cmd.Id, ["audio_offset"] = Math.Round((decimal)cmd.Start, 2), ["audio_length"] = Math.Round((decimal)cmd.Length, 2) },
                        });
                    var last = done && i == fresh.Count - 1;
                    if (stable) await Text("STABLETEXT", job.Shown(s), last, s);
                }
                if (hypothesis && !done)
                {
                    var h = stable ? pending : full;
                    if (h != lastHypothesis) { lastHypothesis = h; await Text("HYPOTHESISTEXT", h, false, null); }
                }
                if (done)
                {
                    if (stable && fresh.Count == 0) await Text("STABLETEXT", "", true, null);
                    if (!stable) await Text("HYPOTHESISTEXT", full, true, null);
                    closed = true;
                    await Close();
                    return;
                }
                if (closed) return;
                await Task.Delay(100);
            }
        }

        Task Text(string kind, string text, bool done, Segment s)
        {
            var data = new JsonObject { ["kind"] = kind, ["text"] = text, ["textDone"] = done };
            if (kind == "STABLETEXT")
            {
                data["markers"] = JsonSerializer.SerializeToNode(s == null ? new List<Marker>() : DictationJob.Markers(s));
                data["includedTime"] = Math.Round((decimal)(s?.End ?? job.AudioSeconds), 2);
            }
            return Frame(new JsonObject { ["apiVersion"] = "1.0", ["method"] = "TEXT", ["id"] = job.Id, ["data"] = data });
        }

        Task Warning(string reason, string message) =>
            Frame(new JsonObject { ["apiVersion"] = "1.0", ["method"] = "WARNING", ["warning"] = new JsonObject { ["reason"] = reason, ["message"] = message } });

        Task Error(string reason, string message) =>
            Frame(new JsonObject { ["apiVersion"] = "1.0", ["error"] = new JsonObject { ["reason"] = reason, ["message"] = message } });

        async Task Frame(JsonObject o)
        {
            await sending.WaitAsync();
            try { if (ws.State == WebSocketState.Open) await ws.SendAsync(Encoding.UTF8.GetBytes(o.ToJsonString()), WebSocketMessageType.Text, true, CancellationToken.None); }
            catch (WebSocketException) { }
            finally { sending.Release(); }
        }

        async Task Close()
        {
            await sending.WaitAsync();
            try { if (ws.State is WebSocketState.Open or WebSocketState.CloseReceived) await ws.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "done", CancellationToken.None); }
            catch (WebSocketException) { }
            finally { sending.Release(); }
        }

        static JsonObject Obj(JsonObject o, string name) => o?.FirstOrDefault(p => string.Equals(p.Key, name, StringComparison.OrdinalIgnoreCase)).Value as JsonObject;
        static string Str(JsonObject o, string name) =>
            o?.FirstOrDefault(p => string.Equals(p.Key, name, StringComparison.OrdinalIgnoreCase)).Value is JsonValue v && v.TryGetValue<string>(out var s) ? s : "";
    }
}
