// Stand-in for the dictation service's wireless microphone events (PROTOCOL section 9), plus a plain microphone side
// under /stub/device/<destinationId>/... through which a test does what a microphone would (events and audio).
using System.Security;

static class DictationWireless
{
    const string W = "/SCDictation/rest/workerN/events";

    public class Destination
    {
        public string Id, DisplayName, Features = "";
        public User User;
        public readonly List<Event> Events = new();
        public readonly List<string> Uploads = new();
        public Mic Current;
        public List<string> Subscriptions => Feature("returnSubscriptions")?.Split(',').ToList();
        public string Feature(string name) => Features.Split('|').Select(f => f.Split(':', 2)).FirstOrDefault(f => f[0] == name && f.Length == 2)?[1];
    }
    public class Event { public string Id, Class, Name, ReferencedItem, Data, State, Properties; public long Queued; }
    public class Mic { public Destination Destination; public string AudioPath, ObserverKey; }

    static readonly Dictionary<string, Destination> destinations = new();
    static readonly Dictionary<string, Mic> observerKeys = new();

    public static Mic ByObserverKey(string key) { lock (destinations) return observerKeys.GetValueOrDefault(key); }

    public static void Map(WebApplication app)
    {
        app.MapGet(W + "/registration", (HttpContext c) =>
        {
            if (Auth.Check(c, out var u) is { } no) return no;
            lock (destinations)
                return Xml("<registrations>" + string.Concat(destinations.Values.Where(d => d.User == u).Select(Registration)) + "</registrations>");
        });
        app.MapPost(W + "/registration", async (HttpContext c) =>
        {
            if (Auth.Check(c, out var u) is { } no) return no;
            var f = await Web.Form(c);
            var id = f.GetValueOrDefault("destinationId", "");
            if (id == "") id = Guid.NewGuid().ToString();
            lock (destinations)
            {
                if (destinations.TryGetValue(id, out var d) && d.User != u) return Results.Text($"destination {id} belongs to another account", "text/plain", statusCode: 412);
                d ??= destinations[id] = new Destination { Id = id, User = u };
                d.DisplayName = f.GetValueOrDefault("displayName", "");
                d.Features = f.GetValueOrDefault("features", "");
                return Xml(Registration(d));
            }
        });
        app.MapDelete(W + "/registration/{id}", (HttpContext c, string id) =>
        {
            if (Auth.Check(c, out var u) is { } no) return no;
            lock (destinations)
                return Find(u, id) == null ? NotFound(id) : destinations.Remove(id) ? Results.Text("deregistered", "text/plain") : NotFound(id);
        });
        app.MapGet(W + "/destination/{id}", (HttpContext c, string id) =>
        {
            if (Auth.Check(c, out var u) is { } no) return no;
            lock (destinations)
                return Find(u, id) is not { } d ? NotFound(id) : d.Events.Count == 0 ? Results.StatusCode(204) : Xml("<events>" + string.Concat(d.Events.Select(EventXml)) + "</events>");
        });
        app.MapDelete(W + "/destination/{id}", (HttpContext c, string id) =>
        {
            if (Auth.Check(c, out var u) is { } no) return no;
            lock (destinations)
            {
                if (Find(u, id) is not { } d) return NotFound(id);
                d.Events.Clear();
                return Results.Text("deleted", "text/plain");
            }
        });
        app.MapDelete(W + "/{eventId}", (HttpContext c, string eventId) =>
        {
            if (Auth.Check(c, out var u) is { } no) return no;
            lock (destinations)
                foreach (var d in destinations.Values.Where(d => d.User == u))
                    if (d.Events.RemoveAll(e => e.Id == eventId) > 0) return Results.Text("deleted", "text/plain");
            return Results.Text($"event {eventId} not found", "text/plain", statusCode: 404);
        });
        app.MapPost(W + "/destination/{id}/next", (HttpContext c, string id) =>
        {
            if (Auth.Check(c, out var u) is { } no) return no;
            lock (destinations)
            {
                if (Find(u, id) is not { } d) return NotFound(id);
                if (d.Events.Count == 0) return Results.StatusCode(204);
                var e = d.Events[0];
                d.Events.RemoveAt(0);
                return Xml(EventXml(e));
            }
        });
        app.MapPost(W + "/text-upload", async (HttpContext c) =>
        {
            if (Auth.Check(c, out var u) is { } no) return no;
            var f = await Web.Form(c);
            var id = f.GetValueOrDefault("destinationId", "");
            lock (destinations)
            {
                if (Find(u, id) is not { } d) return NotFound(id);
                d.Uploads.Add(f.GetValueOrDefault("text", ""));
                return Web.Created(c, Store.AddFile(W + "/text-upload", "text/plain", System.Text.Encoding.UTF8.GetBytes(d.Uploads[^1])));
            }
        });
        app.MapGet(W + "/text-upload/{n}", (HttpContext c, string n) =>
            Auth.Check(c, out _) ?? (Store.FileAt(W + "/text-upload/" + n) is { } f ? Results.Bytes(f.Data, f.ContentType) : Results.Text("not found", "text/plain", statusCode: 404)));

        // The microphone side. Each call acts on one registered destination and needs its account's credentials.
        const string M = "/stub/device/{id}";
        app.MapPost(M + "/registered", (HttpContext c, string id) => Device(c, id, d =>
        {
            Queue(d, "registered", "registered", null, "registered",
                properties: $"#registration\nregisteredDisplayName={d.DisplayName}\nregisteredTime={Now()}\nregisteredId={d.Id}\n");
            return Results.Json(new { registered = d.Id });
        }));
        // Dictation key pressed: audio (the body, may be empty) starts streaming. Depending on what the client registered
        // with, the events are key-pressed (HTTP), observer-key (WebSocket), or both (splitObserverKey).
        app.MapPost(M + "/dictation/start", async (HttpContext c, string id) =>
        {
            var body = await Web.Bytes(c);
            return Device(c, id, d =>
            {
                var type = c.Request.ContentType ?? "audio/ogg";
                var mic = d.Current = new Mic { Destination = d, AudioPath = DictationAudio.Add(type, body, isComplete: false), ObserverKey = Guid.NewGuid().ToString("N") };
                observerKeys[mic.ObserverKey] = mic;
                bool split = d.Feature("splitObserverKey") == "true", socket = d.Feature("preferredCommProtocol") == "websocket";
                if (split || !socket) Queue(d, "dictation", "key-pressed", mic.AudioPath, null);
                if (socket) Queue(d, "dictation", "observer-key", null, mic.ObserverKey, state: "tObserverKey-" + mic.ObserverKey, properties: $"#observer\ntObserverKey={mic.ObserverKey}\n");
                return Results.Json(new { audioUrl = mic.AudioPath, observerKey = mic.ObserverKey });
            });
        });
        app.MapPost(M + "/dictation/audio", async (HttpContext c, string id) =>
        {
            var body = await Web.Bytes(c);
            return Device(c, id, d =>
            {
                if (d.Current == null) return Results.Text("no dictation started", "text/plain", statusCode: 409);
                DictationAudio.Append(d.Current.AudioPath, body);
                return Results.Json(new { bytes = Store.FileAt(d.Current.AudioPath).Data.Length });
            });
        });
        app.MapPost(M + "/dictation/end", (HttpContext c, string id) => Device(c, id, d =>
        {
            if (d.Current is not { } mic) return Results.Text("no dictation started", "text/plain", statusCode: 409);
            DictationAudio.Complete(mic.AudioPath);
            Queue(d, "dictation", "key-released", mic.AudioPath, null);
            // A dictation the client runs over HTTP is told that its audio is complete; over the WebSocket the service ends it.
            if (d.Feature("preferredCommProtocol") != "websocket") Queue(d, "dictation", "audio-complete", mic.AudioPath, null);
            d.Current = null;
            return Results.Json(new { audioUrl = mic.AudioPath, bytes = Store.FileAt(mic.AudioPath).Data.Length });
        }));
        // Shortcut key: the body is the spoken shortcut; the client hands it to the matching service.
        app.MapPost(M + "/shortcut", async (HttpContext c, string id) =>
        {
            var body = await Web.Bytes(c);
            return Device(c, id, d =>
            {
                var url = Web.Base(c) + DictationAudio.Add(c.Request.ContentType ?? "audio/ogg", body);
                Queue(d, "shortcut", "key-pressed", url, null);
                Queue(d, "shortcut", "key-released", url, null);
                Queue(d, "shortcut", "audio-complete", url, null);
                return Results.Json(new { audioUrl = url });
            });
        });
        // Shortcut recognized on the microphone (fast shortcuts): the body's audio is matched against a grammar (?grammar=<url>,
        // else the newest uploaded), and a recoResult event carries the spoken form and confidence.
        app.MapPost(M + "/recognition", async (HttpContext c, string id) =>
        {
            var body = await Web.Bytes(c);
            if (Auth.Check(c, out _) is { } no) return no;
            if (Store.FileAt(DictationMatching.GrammarAt(c.Request.Query["grammar"])) is not { } g) return Results.Text("no grammar uploaded", "text/plain", statusCode: 409);
            var m = DictationMatching.Match(new StoredFile(c.Request.ContentType ?? "audio/ogg", body), System.Text.Encoding.UTF8.GetString(g.Data));
            return Device(c, id, d =>
            {
                if (m != null) Queue(d, "recoResult", "recoResult", null, null, state: $"recoResult={{\"spokenForm\":\"{m.Item}\",\"confidence\":{m.Confidence}}}");
                return Results.Json(new { spokenForm = m?.Item, confidence = m?.Confidence ?? 0 });
            });
        });
        // A button or a voiceless shortcut: eventData next-field-action, previous-field-action, open select and say, or a spoken form.
        app.MapPost(M + "/button", async (HttpContext c, string id) =>
        {
            var f = await Web.Form(c);
            return Device(c, id, d => { Queue(d, "button", "pressed", null, f.GetValueOrDefault("data", "")); return Results.Json(new { data = f.GetValueOrDefault("data", "") }); });
        });
        // What the client uploaded for this destination (select-and-say text).
        app.MapGet(M + "/text", (HttpContext c, string id) => Device(c, id, d => Results.Json(d.Uploads.ToList())));
        // The shortcut usage the account's client posted (e.g. for a voiceless shortcut the microphone sent).
        app.MapGet(M + "/usage", (HttpContext c, string id) => Device(c, id, d => { lock (Store.Lock) return Results.Json(ShortcutApi.Usage.Where(r => (string)r["recordedBy"] == d.User.Id).ToList()); }));
    }

    static IResult Device(HttpContext c, string id, Func<Destination, IResult> act)
    {
        if (Auth.Check(c, out var u) is { } no) return no;
        lock (destinations) return Find(u, id) is { } d ? act(d) : NotFound(id);
    }

    static Destination Find(User u, string id) => destinations.TryGetValue(id ?? "", out var d) && d.User == u ? d : null;
    static IResult NotFound(string id) => Results.Text($"destination {id} not found", "text/plain", statusCode: 404);
    static IResult Xml(string body) => Results.Text("<?xml version=\"1.0\" encoding=\"UTF-8\"?>" + body, "application/xml");
    static long Now() => DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
    static string E(string s) => SecurityElement.Escape(s);

    static void Queue(Destination d, string cls, string name, string referencedItem, string data, string state = null, string properties = null) =>
        d.Events.Add(new Event { Id = Store.NextId().ToString(), Class = cls, Name = name, ReferencedItem = referencedItem, Data = data, State = state, Properties = properties, Queued = Now() });

    static string Registration(Destination d) => $"<registration><displayName>{E(d.DisplayName)}</displayName><id>{E(d.Id)}</id><features>{E(d.Features)}</features></registration>";

    // Field order matters to the client: id, class and event before the items that make it record the event.
    static string EventXml(Event e) =>
        $"<queuedEvent><id>{e.Id}</id><eventClass>{E(e.Class)}</eventClass><event>{E(e.Name)}</event><queuedTime>{e.Queued}</queuedTime>"
        + (e.State != null ? $"<state>{E(e.State)}</state>" : "") + (e.Properties != null ? $"<properties>{E(e.Properties)}</properties>" : "")
        + (e.ReferencedItem != null ? $"<referencedItem>{E(e.ReferencedItem)}</referencedItem>" : "") + (e.Data != null ? $"<eventData>{E(e.Data)}</eventData>" : "")
        + "</queuedEvent>";
}
