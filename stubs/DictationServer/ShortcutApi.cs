// Stand-in for the dictation service's shortcut and folder calls at user, account and organization level,
// with history and usage (PROTOCOL section 3).
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;

static class ShortcutApi
{
    const string V = "/SCVmcServices";
    public static readonly List<JsonObject> Shortcuts = new(), Folders = new(), History = new(), Usage = new();
    static readonly Dictionary<int, DateTime> modified = new();
    static readonly Dictionary<string, HashSet<int>> favorites = new();

    public record Owner(string Type, string Id, string Name)
    {
        public string Key => Type + ":" + Id;
    }
    static string Key(JsonObject s) => $"{(string)s["ownerType"]}:{(string)s["ownerId"]}";
    static int Id(JsonObject s) => s["id"] is JsonValue v && v.TryGetValue<int>(out var i) ? i : int.TryParse((string)s["id"], out i) ? i : 0;
    static string Str(JsonNode n) => n is JsonValue v && v.TryGetValue<string>(out var s) ? s : n?.ToString();

    // Owners a listing covers: "only" the owner; "above" adds the organizations over it; "below" adds those under it.
    static HashSet<string> Scope(Owner o, string show)
    {
        var keys = new HashSet<string> { o.Key };
        var org = o.Type == "user" ? Store.User(o.Id)?.Organization : o.Id;
        if (show == "above" && org != null) foreach (var p in Store.OrgPath(org)) keys.Add("organization:" + p.Id);
        if (show == "below" && o.Type == "organization" && Store.Org(o.Id) is Org top) foreach (var p in Store.All(top)) keys.Add("organization:" + p.Id);
        return keys;
    }

    static bool CanWrite(User u, string ownerType, string ownerId) =>
        ownerType == "user" ? Auth.MayAccount(u, ownerId, true, true) : Auth.MayOrg(u, ownerId, true, true);
    static bool CanWrite(User u, JsonObject s) => CanWrite(u, (string)s["ownerType"], (string)s["ownerId"]);
    // A folder the caller's owner level can see (its own or one above it); null when none.
    static JsonObject FolderOf(Owner o, string id) => Folders.FirstOrDefault(x => Str(x["folderId"]) == id && Scope(o, "above").Contains(Key(x)));

    static void Record(JsonObject s, User actor)
    {
        modified[Id(s)] = DateTime.Now;
        var h = (JsonObject)s.DeepClone();
        h["actorUsername"] = actor.Id;
        h["timestamp"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
        h["version"] = History.Count(x => Id(x) == Id(s)) + 1;
        History.Add(h);
    }

    // The owner a route names, after checking the caller may read (or write) there; null owner = answer with err.
    static Owner Resolve(HttpContext c, bool write, out User u, out IResult err)
    {
        err = Auth.Check(c, out u);
        if (err != null) return null;
        var rv = c.Request.RouteValues;
        if (rv.TryGetValue("acct", out var a))
        {
            var t = Store.User(a?.ToString());
            if (t == null) { err = Results.NotFound(); return null; }
            if (!Auth.MayAccount(u, t.Id, write, true)) { err = Results.StatusCode(403); return null; }
            return new Owner("user", t.Id, t.Id);
        }
        if (rv.TryGetValue("org", out var og))
        {
            var o = Store.Org(og?.ToString());
            if (o == null) { err = Results.NotFound(); return null; }
            if (!Auth.MayOrg(u, o.Id, write, true)) { err = Results.StatusCode(403); return null; }
            return new Owner("organization", o.Id, o.Name);
        }
        return new Owner("user", u.Id, u.Id);
    }

    static JsonObject View(JsonObject s, User viewer, string[] fields)
    {
        var v = (JsonObject)s.DeepClone();
        v["favorite"] = favorites.TryGetValue(viewer.Id, out var f) && f.Contains(Id(s));
        v["readyonly"] = !CanWrite(viewer, s);
        if (fields != null) foreach (var k in v.Select(p => p.Key).ToList()) if (!fields.Contains(k)) v.Remove(k);
        return v;
    }

    static IResult Fail(int status, string text) => Results.Text(text, "text/plain", statusCode: status);

    public static void Map(WebApplication app)
    {
        foreach (var p in new[] { V + "/rest", V + "/rest/accounts/{acct}", V + "/rest/organizations/{org}" }) MapOwner(app, p);

        app.MapPatch(V + "/rest/shortcuts/{id:int}", async (HttpContext c, int id) =>
        {
            var o = Resolve(c, false, out var u, out var err);
            if (o == null) return err;
            var fav = (await Web.JsonBody(c))?["favorite"]?.GetValue<bool>() ?? false;
            lock (Store.Lock)
            {
                if (!Shortcuts.Any(s => Id(s) == id && Scope(o, "above").Contains(Key(s)))) return Fail(404, "shortcut not found");
                var set = favorites.TryGetValue(u.Id, out var f) ? f : favorites[u.Id] = new();
                if (fav) set.Add(id); else set.Remove(id);
            }
            return Results.Text("Success");
        });

        app.MapPost(V + "/rest/shortcuts/usage", async (HttpContext c) =>
        {
            var err = Auth.Check(c, out var u);
            if (err != null) return err;
            if ((await Web.JsonBody(c)) is not JsonArray list) return Fail(400, "a JSON array of usage records is required");
            var ok = new JsonArray(); var bad = new JsonArray();
            lock (Store.Lock)
                foreach (var e in list.OfType<JsonObject>())
                {
                    var d = Str(e["dictationId"]);
                    if (string.IsNullOrEmpty(d)) { bad.Add("missing dictationId"); continue; }
                    var r = (JsonObject)e.DeepClone(); r["recordedBy"] = u.Id; r["recordedMillis"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
                    Usage.Add(r); ok.Add(d);
                }
            return Results.Json(new JsonObject { ["success"] = ok, ["errors"] = bad });
        });
    }

    static void MapOwner(WebApplication app, string p)
    {
        // Listing; the current user's list also answers the modify-time filter query ($filter=... ownerId eq '<id>' ... ge '<time>').
        app.MapGet(p + "/shortcuts", (HttpContext c) =>
        {
            var o = Resolve(c, false, out var u, out var err);
            if (o == null) return err;
            var q = Uri.UnescapeDataString(c.Request.QueryString.Value ?? "");
            var fields = c.Request.Query["fields"].ToString() is var f && f != "" ? f.Split(',') : null;
            lock (Store.Lock)
            {
                IEnumerable<JsonObject> list;
                var m = Regex.Match(q, @"ownerType eq (\w+) and ownerId eq\+?'([^']*)'.*ge '([^']*)'");
                if (m.Success)
                {
                    var since = DateTime.TryParse(m.Groups[3].Value, out var t) ? t : DateTime.MinValue;
                    var key = (m.Groups[1].Value.ToLowerInvariant() == "user" ? "user:" + m.Groups[2].Value.ToLowerInvariant() : "organization:" + m.Groups[2].Value);
                    list = Shortcuts.Where(s => Key(s) == key && Scope(o, "above").Contains(key) && modified.GetValueOrDefault(Id(s)) >= since);
                }
                else
                {
                    var scope = Scope(o, c.Request.Query["show"].ToString() is var s && s != "" ? s : "only");
                    list = Shortcuts.Where(x => scope.Contains(Key(x)));
                }
                return Results.Json(list.Select(s => View(s, u, fields)).ToList());
            }
        });
        app.MapGet(p + "/shortcuts/{id:int}", (HttpContext c, int id) =>
        {
            var o = Resolve(c, false, out var u, out var err);
            if (o == null) return err;
            lock (Store.Lock)
            {
                var s = Shortcuts.FirstOrDefault(x => Id(x) == id && Scope(o, "above").Contains(Key(x)));
                return s == null ? Fail(404, "shortcut not found") : Results.Json(View(s, u, null));
            }
        });
        app.MapGet(p + "/shortcuts/{id:int}/history", (HttpContext c, int id) =>
        {
            var o = Resolve(c, false, out var u, out var err);
            if (o == null) return err;
            lock (Store.Lock)
            {
                var h = History.Where(x => Id(x) == id && Scope(o, "above").Contains(Key(x))).ToList();
                return h.Count == 0 ? Fail(404, "shortcut not found") : Results.Json(h);
            }
        });
        app.MapPost(p + "/shortcuts", async (HttpContext c) =>
        {
            var o = Resolve(c, true, out var u, out var err);
            if (o == null) return err;
            if ((await Web.JsonBody(c)) is not JsonObject s) return Fail(400, "a shortcut object is required");
            lock (Store.Lock)
            {
                if (Shortcuts.Any(x => Key(x) == o.Key && string.Equals(Str(x["spokenForm"]), Str(s["spokenForm"]), StringComparison.OrdinalIgnoreCase)))
                    return Fail(412, "a shortcut with this spoken form already exists");
                var id = Store.NextId();
                s["id"] = id; s["ownerType"] = o.Type; s["ownerId"] = o.Id; s["ownerName"] = o.Name;
                s["uriPath"] = $"{c.Request.Path}/{id}";
                foreach (var k in new[] { "spokenForm", "writtenForm", "quickTypeName", "description", "internalNotes", "applicationParameters" }) s[k] ??= "";
                s.Remove("readyonly"); s.Remove("favorite");
                if (s["alternatives"] is not JsonArray) s["alternatives"] = new JsonArray();
                Shortcuts.Add(s);
                Record(s, u);
                return Web.Created(c, s["uriPath"].ToString(), View(s, u, null));
            }
        });
        app.MapPut(p + "/shortcuts/{id:int}", async (HttpContext c, int id) =>
        {
            var o = Resolve(c, false, out var u, out var err);
            if (o == null) return err;
            if ((await Web.JsonBody(c)) is not JsonObject body) return Fail(400, "a shortcut object is required");
            lock (Store.Lock)
            {
                var s = Shortcuts.FirstOrDefault(x => Id(x) == id && Scope(o, "above").Contains(Key(x)));
                if (s == null) return Fail(404, "shortcut not found");
                if (!CanWrite(u, s)) return Results.StatusCode(403);
                if (Shortcuts.Any(x => x != s && Key(x) == Key(s) && body["spokenForm"] != null && string.Equals(Str(x["spokenForm"]), Str(body["spokenForm"]), StringComparison.OrdinalIgnoreCase)))
                    return Fail(412, "a shortcut with this spoken form already exists");
                foreach (var kv in body.ToList())
                    if (kv.Key is not ("id" or "ownerType" or "ownerId" or "ownerName" or "uriPath" or "readyonly" or "favorite"))
                        s[kv.Key] = kv.Value?.DeepClone() ?? (kv.Key is "spokenForm" or "writtenForm" or "quickTypeName" ? "" : null);
                Record(s, u);
                return Results.Json(View(s, u, null));
            }
        });
        app.MapDelete(p + "/shortcuts/{id:int}", (HttpContext c, int id) =>
        {
            var o = Resolve(c, false, out var u, out var err);
            if (o == null) return err;
            lock (Store.Lock)
            {
                var s = Shortcuts.FirstOrDefault(x => Id(x) == id && Scope(o, "above").Contains(Key(x)));
                if (s == null) return Fail(404, "shortcut not found");
                if (!CanWrite(u, s)) return Results.StatusCode(403);
                Shortcuts.Remove(s);
                foreach (var f in Folders) ((JsonArray)f["shortcuts"]).Where(n => Str(n) == id.ToString()).ToList().ForEach(n => ((JsonArray)f["shortcuts"]).Remove(n));
                var gone = (JsonObject)s.DeepClone(); gone["active"] = false; gone["deleted"] = true;
                Record(gone, u);
                return Results.Text("Success");
            }
        });

        // Folders
        app.MapGet(p + "/folders", (HttpContext c) =>
        {
            var o = Resolve(c, false, out var u, out var err);
            if (o == null) return err;
            var scope = Scope(o, c.Request.Query["show"].ToString() is var s && s != "" ? s : "only");
            lock (Store.Lock)
                return Results.Json(Folders.Where(f => scope.Contains(Key(f))).Select(f =>
                {
                    var v = (JsonObject)f.DeepClone(); v["readOnly"] = !CanWrite(u, f); return v;
                }).ToList());
        });
        app.MapPost(p + "/folders", async (HttpContext c) =>
        {
            var o = Resolve(c, true, out var u, out var err);
            if (o == null) return err;
            if ((await Web.JsonBody(c)) is not JsonObject body) return Fail(400, "a folder object is required");
            lock (Store.Lock)
            {
                var name = Str(body["name"]) ?? "";
                if (Folders.Any(f => Key(f) == o.Key && string.Equals(Str(f["name"]), name, StringComparison.OrdinalIgnoreCase)))
                    return Fail(400, $"Folder name not unique: a folder named '{name}' already exists");
                var id = Store.NextId().ToString();
                var f = new JsonObject
                {
                    ["folderId"] = id, ["id"] = id, ["name"] = name, ["description"] = Str(body["description"]) ?? "",
                    ["ownerType"] = o.Type, ["ownerName"] = o.Name, ["ownerId"] = o.Id, ["readOnly"] = false,
                    ["shortcuts"] = new JsonArray((body["shortcuts"] as JsonArray ?? new JsonArray()).Select(n => (JsonNode)Str(n)).ToArray())
                };
                Folders.Add(f);
                return Web.Created(c, $"{c.Request.Path}/{id}", f.DeepClone());
            }
        });
        app.MapPut(p + "/folders/{id}", async (HttpContext c, string id) =>
        {
            var o = Resolve(c, false, out var u, out var err);
            if (o == null) return err;
            if ((await Web.JsonBody(c)) is not JsonObject body) return Fail(400, "a folder object is required");
            lock (Store.Lock)
            {
                var f = FolderOf(o, id);
                if (f == null) return Fail(404, "folder not found");
                if (!CanWrite(u, f)) return Results.StatusCode(403);
                var name = Str(body["name"]);
                if (name != null && Folders.Any(x => x != f && Key(x) == Key(f) && string.Equals(Str(x["name"]), name, StringComparison.OrdinalIgnoreCase)))
                    return Fail(400, $"Folder name not unique: a folder named '{name}' already exists");
                if (name != null) f["name"] = name;
                if (body["description"] != null) f["description"] = Str(body["description"]);
                if (body["shortcuts"] is JsonArray ids) f["shortcuts"] = new JsonArray(ids.Select(n => (JsonNode)Str(n)).Distinct().ToArray());
                return Results.Json(f.DeepClone());
            }
        });
        app.MapDelete(p + "/folders/{id}", (HttpContext c, string id) =>
        {
            var o = Resolve(c, false, out var u, out var err);
            if (o == null) return err;
            lock (Store.Lock)
            {
                var f = FolderOf(o, id);
                if (f == null) return Fail(404, "folder not found");
                if (!CanWrite(u, f)) return Results.StatusCode(403);
                Folders.Remove(f);
                return Results.Text("Success");
            }
        });
        app.MapPost(p + "/folders/{id}/shortcuts", async (HttpContext c, string id) =>
        {
            var o = Resolve(c, false, out var u, out var err);
            if (o == null) return err;
            if ((await Web.JsonBody(c)) is not JsonArray ids) return Fail(400, "a JSON array of shortcut ids is required");
            lock (Store.Lock)
            {
                var f = FolderOf(o, id);
                if (f == null) return Fail(404, "folder not found");
                if (!CanWrite(u, f)) return Results.StatusCode(403);
                var members = (JsonArray)f["shortcuts"];
                var add = ids.Select(Str).ToList();
                if (add.Any(a => !Shortcuts.Any(s => Id(s).ToString() == a))) return Fail(404, "shortcut not found");
                if (add.Any(a => members.Any(m => Str(m) == a))) return Fail(412, "the shortcut is already in this folder");
                foreach (var a in add) members.Add(a);
                return Results.Text("Success");
            }
        });
        app.MapDelete(p + "/folders/{id}/shortcuts/{sid}", (HttpContext c, string id, string sid) =>
        {
            var o = Resolve(c, false, out var u, out var err);
            if (o == null) return err;
            lock (Store.Lock)
            {
                var f = FolderOf(o, id);
                if (f == null) return Fail(404, "folder not found");
                if (!CanWrite(u, f)) return Results.StatusCode(403);
                var members = (JsonArray)f["shortcuts"];
                var m = members.FirstOrDefault(n => Str(n) == sid);
                if (m == null) return Fail(404, "the shortcut is not in this folder");
                members.Remove(m);
                return Results.Text("Success");
            }
        });
    }
}
