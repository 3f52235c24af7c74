// Stand-in for the dictation service's dictation endpoints (PROTOCOL sections 6-9, recognition parts of 11/12).
using System.Globalization;
using System.Security;
using System.Text;
using System.Text.RegularExpressions;

static class DictationApi
{
    const string D = "/SCDictation/rest/dictations/{id}", Observers = "/SCDictation/rest/nvoq/observers", T = "/SCVmcServices/rest/transactions/{id}";
    static readonly Dictionary<string, string> observers = new();   // observer id -> dictation id
    static readonly System.Collections.Concurrent.ConcurrentDictionary<string, bool> shortUploads = new();

    public static void Map(WebApplication app)
    {
        // Section 6: audio upload and read-back.
        app.MapPost("/SCFileserver/audio", async (HttpContext c) =>
        {
            if (Auth.Check(c, out var u) is { } no) return no;
            var data = await Web.Bytes(c);
            if (data.Length == 0) return Results.Text("no audio in the request", "text/plain", statusCode: 400);
            if (shortUploads.TryRemove(u.Id, out _)) data = data[..^1];
            return Web.Created(c, DictationAudio.Add(c.Request.ContentType ?? "audio/ogg", data));
        });
        app.MapGet("/SCFileserver/audio/{id}", (HttpContext c, string id) =>
        {
            if (Auth.Check(c, out _) is { } no) return no;
            var f = Store.FileAt("/SCFileserver/audio/" + id);
            return f == null ? Results.Text($"audio {id} not found", "text/plain", statusCode: 404) : Results.Bytes(f.Data, f.ContentType);
        });
        // Stand-in control for tests (no service call): the account's next upload is kept one byte short, as a broken
        // connection would leave it.
        app.MapPost("/stub/fileserver/{user}/shortupload", (string user) => { shortUploads[user.ToLowerInvariant()] = true; return Results.Text("ok"); });

        // Section 6 (batch) and 9 (wireless, streaming from a microphone's audio): a dictation of stored audio.
        app.MapPost("/SCDictation/rest/sandcherry/factory/dictations", async (HttpContext c) =>
        {
            if (Auth.Check(c, out var u) is { } no) return no;
            var f = await Web.Form(c);
            var url = f.GetValueOrDefault("audio-url");
            var file = Store.FileAt(url);
            if (file == null) return Results.Text($"audio {url} not found", "text/plain", statusCode: 400);
            var streaming = f.GetValueOrDefault("streaming") == "True";
            var meta = f.GetValueOrDefault("metadata", "");
            var j = new DictationJob
            {
                Kind = streaming ? "wireless" : "batch", User = u, Topic = f.GetValueOrDefault("topic", ""), ExternalId = f.GetValueOrDefault("external-id", ""),
                Metadata = streaming ? meta : meta + (meta == "" ? "" : "|") + "source_type=12", Microphone = f.GetValueOrDefault("microphone", ""),
                Pronunciation = f.GetValueOrDefault("pronunciation", ""), AudioPath = DictationAudio.Path(url),
                UrlAudioComplete = f.GetValueOrDefault("audio-url-complete") != "False",
                Format = DictationAudio.Format(file.ContentType) is { Length: > 0 } fmt ? fmt : f.GetValueOrDefault("audio-format", "ogg"),
            };
            if (f.ContainsKey("client-observer-id")) j.ObserverUrl = AddObserver(j.Id ??= Store.NextId().ToString());
            Dictations.Add(j);
            return Web.Created(c, "/SCDictation/rest/dictations/" + j.Id);
        });

        // Section 7: real-time dictation; audio is posted to the dictation in pieces.
        app.MapPost("/SCDictation/rest/sayit/factory/dictations", async (HttpContext c) =>
        {
            if (Auth.Check(c, out var u) is { } no) return no;
            var f = await Web.Form(c);
            var j = Dictations.Add(new DictationJob
            {
                Kind = "realtime", User = u, Topic = f.GetValueOrDefault("topic", ""), ExternalId = f.GetValueOrDefault("external-id", ""),
                Metadata = f.GetValueOrDefault("metadata", ""), Format = f.GetValueOrDefault("audio-format", "ogg"),
            });
            return Web.Created(c, "/SCDictation/rest/dictations/" + j.Id);
        });
        app.MapPost(Observers, async (HttpContext c) =>
        {
            if (Auth.Check(c, out var u) is { } no) return no;
            var f = await Web.Form(c);
            var j = Dictations.Get(DictationAudio.Path(f.GetValueOrDefault("url", "")).Split('/').Last());
            if (j == null || j.User != u) return Results.Text("dictation not found", "text/plain", statusCode: 400);
            j.ObserverUrl = AddObserver(j.Id);
            return Web.Created(c, j.ObserverUrl);
        });
        app.MapPost(Observers + "/{oid}/deregister", (HttpContext c, string oid) =>
        {
            if (Auth.Check(c, out _) is { } no) return no;
            lock (observers)
                if (!observers.Remove(oid, out var id)) return Results.Text($"observer {oid} not found", "text/plain", statusCode: 404);
                else if (Dictations.Get(id) is { } j) j.ObserverUrl = "";
            return Results.Text("deregistered", "text/plain");
        });
        app.MapPost(D + "/audio", async (HttpContext c, string id) =>
        {
            if (Auth.Check(c, out var u) is { } no) return no;
            if (Own(u, id) is not { } j) return NotFound(id);
            if (j.AudioDone) return Results.Text("audio already done", "text/plain", statusCode: 409);
            j.AddAudio(await Web.Bytes(c));
            return Results.StatusCode(204);
        });
        app.MapPost(D + "/audio/done", async (HttpContext c, string id) =>
        {
            if (Auth.Check(c, out var u) is { } no) return no;
            if (Own(u, id) is not { } j) return NotFound(id);
            await Web.Form(c);
            j.AudioDone = true;
            return Results.Text("true", "text/plain", statusCode: 201);
        });
        app.MapGet(D + "/done", (HttpContext c, string id) =>
            Auth.Check(c, out var u) ?? (Own(u, id) is { } j ? Results.Text(j.Done ? "true" : "false", "text/plain") : NotFound(id)));
        app.MapGet(D + "/text", (HttpContext c, string id) =>
            Auth.Check(c, out var u) ?? (Own(u, id) is { } j ? Range(c, j, () => j.ShownText) : NotFound(id)));
        app.MapGet(D + "/stableText", (HttpContext c, string id) =>
            Auth.Check(c, out var u) ?? (Own(u, id) is { } j ? Range(c, j, () => j.ShownStableText) : NotFound(id)));
        app.MapGet(D + "/substitutedText", (HttpContext c, string id) =>
            Auth.Check(c, out var u) ?? (Own(u, id) is { } j ? Results.Text(j.SubstitutedText ?? ListsApi.Substitute(j.User, j.Text), "text/plain") : NotFound(id)));
        app.MapGet(D + "/stats", (HttpContext c, string id) =>
            Auth.Check(c, out var u) ?? (Own(u, id) is { } j ? Results.Text(Properties(Stats(j)), "application/xml") : NotFound(id)));
        app.MapGet(D + "/stats/{key}", (HttpContext c, string id, string key) =>
            Auth.Check(c, out var u) ?? (Own(u, id) is { } j ? (Stats(j).TryGetValue(key, out var v) && v != "" ? Results.Text(v, "text/plain") : Results.Text($"no {key}", "text/plain", statusCode: 404)) : NotFound(id)));
        app.MapGet(D + "/audio/stats", (HttpContext c, string id) =>
            Auth.Check(c, out var u) ?? (Own(u, id) is { } j ? Results.Text(Properties(new() { ["bytes"] = j.Audio().Length.ToString(), ["seconds"] = Num(j.AudioSeconds), ["done"] = Bool(j.AudioDone || j.Done) }), "application/xml") : NotFound(id)));
        app.MapGet(D + "/text/stats", (HttpContext c, string id) =>
            Auth.Check(c, out var u) ?? (Own(u, id) is { } j ? Results.Text(Properties(new() { ["characters"] = j.Text.Length.ToString(), ["stableCharacters"] = j.StableText.Length.ToString(), ["words"] = j.WordCount.ToString(), ["done"] = Bool(j.Done) }), "application/xml") : NotFound(id)));

        // Section 11: dictation history.
        app.MapGet("/SCVmcServices/rest/accounts/{user}/transactions", (HttpContext c, string user) =>
            Auth.Check(c, out var u) ?? (Auth.MayAccount(u, user, false) ? History(c, j => j.User.Id == user.ToLowerInvariant()) : Results.Text("not allowed", "text/plain", statusCode: 403)));
        app.MapGet("/SCVmcServices/rest/transactions", (HttpContext c) =>
            Auth.Check(c, out var u) ?? History(c, j => Auth.MayAccount(u, j.User.Id, false)));
        app.MapGet("/SCVmcServices/rest/organizations/{org}/transactions", (HttpContext c, string org) =>
            Auth.Check(c, out var u) ?? (Auth.MayOrg(u, org, false) ? History(c, j => Store.UserOrgs(j.User).Contains(org)) : Results.Text("not allowed", "text/plain", statusCode: 403)));
        app.MapGet(T + "/audio", (HttpContext c, string id) => Auth.Check(c, out var u) ?? (Seen(u, id) is { } j ? Results.Bytes(j.Audio(), "audio/" + j.Format) : NotFound(id)));
        app.MapGet(T + "/text", (HttpContext c, string id) => Auth.Check(c, out var u) ?? (Seen(u, id) is { } j ? Results.Text(j.Text, "text/plain") : NotFound(id)));
        app.MapGet(T + "/substitutedText", (HttpContext c, string id) => Auth.Check(c, out var u) ?? (Seen(u, id) is { } j ? Results.Text(j.SubstitutedText ?? ListsApi.Substitute(j.User, j.Text), "text/plain") : NotFound(id)));
        app.MapGet(T + "/correctedText", (HttpContext c, string id) => Auth.Check(c, out var u) ?? (Seen(u, id) is { CorrectedText: not null } j ? Results.Text(j.CorrectedText, "text/plain") : NotFound(id)));
        app.MapPost(T + "/correction", async (HttpContext c, string id) =>
        {
            if (Auth.Check(c, out var u) is { } no) return no;
            if (Seen(u, id, true) is not { } j) return NotFound(id);
            var f = await Web.Form(c);
            j.CorrectionStatus = f.GetValueOrDefault("status", "corrected");
            j.CorrectedText = f.GetValueOrDefault("text", "");
            j.CorrectionExternalId = f.GetValueOrDefault("external_id");
            return Results.Text("Success", "text/plain");
        });
        app.MapPost(T + "/substitutedText", async (HttpContext c, string id) =>
        {
            if (Auth.Check(c, out var u) is { } no) return no;
            if (Seen(u, id, true) is not { } j) return NotFound(id);
            j.SubstitutedText = await Web.Text(c);
            return Results.Text("Success", "text/plain");
        });

        DictationMatching.Map(app);
        DictationWireless.Map(app);
        DictationWebSocket.Map(app);
    }

    static string AddObserver(string dictationId)
    {
        var oid = Store.NextId().ToString();
        lock (observers) observers[oid] = dictationId;
        return Observers + "/" + oid;
    }

    public static IResult NotFound(string id) => Results.Text($"dictation {id} not found", "text/plain", statusCode: 404);
    static DictationJob Own(User u, string id) => Dictations.Get(id) is { } j && j.User == u ? j : null;
    static DictationJob Seen(User u, string id, bool write = false) => Dictations.Get(id) is { } j && Auth.MayAccount(u, j.User.Id, write) ? j : null;
    static string Num(double v) => v.ToString("0.00", CultureInfo.InvariantCulture);
    static string Bool(bool b) => b ? "true" : "false";

    // Text from the character offset in X-Range on, with X-nvoq-done; 416 when there is nothing new. Without X-Range
    // (batch) the whole text, or 422 when the job failed.
    static IResult Range(HttpContext c, DictationJob j, Func<string> text)
    {
        bool done; string t;
        lock (j) { done = j.Done; t = text(); }
        c.Response.Headers["X-nvoq-done"] = Bool(done);
        var m = Regex.Match(c.Request.Headers["X-Range"].ToString(), @"bytes=(\d+)-");
        if (!m.Success)
            return j.Error != null ? Results.Text("dictation failed: " + j.Error, "text/plain", statusCode: 422) : Results.Text(t, "text/plain; charset=utf-8");
        var from = int.Parse(m.Groups[1].Value);
        return from >= t.Length ? Results.Text("", "text/plain", statusCode: 416) : Results.Text(t.Substring(from), "text/plain; charset=utf-8");
    }

    static Dictionary<string, string> Stats(DictationJob j) => new()
    {
        ["ClientObserverUrl"] = j.ObserverUrl, ["status"] = j.Error != null ? "failed" : j.Done ? "done" : "running", ["error"] = j.Error ?? "",
        ["externalId"] = j.ExternalId, ["topic"] = j.Topic, ["audioSeconds"] = Num(j.AudioSeconds), ["words"] = j.WordCount.ToString(),
    };

    // Java-properties XML, as the client reads it (<entry key="...">value</entry>).
    public static string Properties(Dictionary<string, string> p) =>
        "<?xml version=\"1.0\" encoding=\"UTF-8\"?><properties>" + string.Concat(p.Select(e => $"<entry key=\"{SecurityElement.Escape(e.Key)}\">{SecurityElement.Escape(e.Value ?? "")}</entry>")) + "</properties>";

    // "MM-dd-yyyy HH:mm:ss[ (+|-)HHMM]", the offset sent without "+" when positive.
    static DateTimeOffset? When(string s)
    {
        var m = Regex.Match((s ?? "").Trim(), @"^(\d\d-\d\d-\d{4} \d\d:\d\d:\d\d)(?:\s+([+-]?)(\d\d)(\d\d))?$");
        if (!m.Success) return null;
        var t = DateTime.ParseExact(m.Groups[1].Value, "MM-dd-yyyy HH:mm:ss", CultureInfo.InvariantCulture);
        if (!m.Groups[3].Success) return new DateTimeOffset(t, TimeZoneInfo.Local.GetUtcOffset(t));
        var off = new TimeSpan(int.Parse(m.Groups[3].Value), int.Parse(m.Groups[4].Value), 0);
        return new DateTimeOffset(t, m.Groups[2].Value == "-" ? -off : off);
    }

    static IResult History(HttpContext c, Func<DictationJob, bool> which)
    {
        var q = c.Request.Query;
        DateTimeOffset? from = When(q["startDate"]), to = When(q["endDate"]);
        if (from == null || to == null) return Results.Text("startDate and endDate must be MM-dd-yyyy HH:mm:ss [offset]", "text/plain", statusCode: 400);
        var type = q["itemType"].ToString();
        var list = Dictations.All.Values.Where(j => which(j) && j.Submitted >= from && j.Submitted <= to && (type == "" || type == "dictation")
                && (q["status"].ToString() == "" || j.CorrectionStatus == q["status"].ToString()))
            .OrderBy(j => j.Submitted).Select(j => j.Transaction()).ToList();
        return Results.Json(list, Store.Json);
    }
}
