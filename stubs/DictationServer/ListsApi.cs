// Stand-in for the dictation service's per-account lists: substitutions (PROTOCOL section 4), vocabulary (5),
// sentence models and the text file server (13), and grammar upload (12; matching audio is in DictationApi).
// Organization entries are seeded from settings.json ("substitutions", "vocabulary", "sentenceModels"), as an admin
// would have made them. Substitute(user, text) applies an account's substitutions to recognized text, as the service does.
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;

static class ListsApi
{
    const string V = "/SCVmcServices";
    public static readonly List<JsonObject> Substitutions = new(), Vocabulary = new(), SentenceModels = new();
    static string Str(JsonNode n) => n is JsonValue v && v.TryGetValue<string>(out var s) ? s : n?.ToString();
    static IResult Fail(int status, string text) => Results.Text(text, "text/plain", statusCode: status);

    // The entries an account sees: its own, plus (show=above) those of the organizations over it.
    static IEnumerable<JsonObject> Visible(List<JsonObject> list, User t, bool above)
    {
        var orgs = above ? Store.UserOrgs(t) : new();
        return list.Where(e => (Str(e["ownerType"]) == "user" && Str(e["ownerId"]) == t.Id) || (Str(e["ownerType"]) != "user" && orgs.Contains(Str(e["ownerId"]))));
    }

    static User Account(HttpContext c, string user, bool write, out IResult err)
    {
        err = Auth.Check(c, out var u);
        if (err != null) return null;
        var t = Store.User(user);
        if (t == null) err = Results.NotFound();
        else if (!Auth.MayAccount(u, t.Id, write)) err = Results.StatusCode(403);
        return err == null ? t : null;
    }

    // {"add":[…],"update":[{id,…}],"remove":["id"]} against the account's own entries; all or nothing.
    // keyField is the field that must stay unique per owner (412 when it would not).
    static async Task<IResult> Change(HttpContext c, string user, List<JsonObject> list, string keyField, Action<JsonObject> defaults)
    {
        var t = Account(c, user, true, out var err);
        if (t == null) return err;
        if ((await Web.JsonBody(c)) is not JsonObject body) return Fail(400, "a JSON object with add, update and remove is required");
        var add = (body["add"] as JsonArray ?? new()).OfType<JsonObject>().ToList();
        var update = (body["update"] as JsonArray ?? new()).OfType<JsonObject>().ToList();
        var remove = (body["remove"] as JsonArray ?? new()).Select(Str).ToList();
        lock (Store.Lock)
        {
            var own = Visible(list, t, false).ToList();
            JsonObject Find(string id) => own.FirstOrDefault(e => Str(e["id"]) == id);
            var missing = update.Select(e => Str(e["id"])).Concat(remove).FirstOrDefault(id => Find(id) == null);
            if (missing != null) return Fail(404, $"no entry with id {missing}");
            // The keys after the change: a clash among them is a duplicate.
            var keys = own.Where(e => !remove.Contains(Str(e["id"])) && !update.Any(x => Str(x["id"]) == Str(e["id"]))).Select(e => Str(e[keyField]))
                .Concat(update.Select(x => Str(x[keyField] ?? Find(Str(x["id"]))[keyField]))).Concat(add.Select(x => Str(x[keyField])))
                .Select(k => (k ?? "").ToLowerInvariant()).ToList();
            if (keys.Count != keys.Distinct().Count()) return Fail(412, $"duplicate {keyField}");
            var result = new JsonObject { ["added"] = new JsonArray(), ["updated"] = new JsonArray(), ["removed"] = new JsonArray() };
            foreach (var id in remove) { list.Remove(Find(id)); ((JsonArray)result["removed"]).Add(id); }
            foreach (var x in update)
            {
                var e = Find(Str(x["id"]));
                foreach (var kv in x.ToList()) if (kv.Key is not ("id" or "uuid" or "ownerType" or "ownerId" or "ownerName")) e[kv.Key] = kv.Value?.DeepClone();
                ((JsonArray)result["updated"]).Add(Str(e["id"]));
            }
            foreach (var x in add)
            {
                var e = (JsonObject)x.DeepClone();
                e["id"] = Store.NextId().ToString(); e["uuid"] = Guid.NewGuid().ToString();
                e["ownerType"] = "user"; e["ownerId"] = t.Id; e["ownerName"] = t.Id;
                defaults(e);
                list.Add(e);
                ((JsonArray)result["added"]).Add(Str(e["id"]));
            }
            return Results.Json(result);
        }
    }

    // show=above adds the organizations' entries; the vocabulary is always asked for without show and always has them.
    static IResult List(HttpContext c, string user, List<JsonObject> list, string readOnlyField, bool above = false)
    {
        var t = Account(c, user, false, out var err);
        if (t == null) return err;
        lock (Store.Lock)
            return Results.Json(Visible(list, t, above || c.Request.Query["show"] == "above").Select(e =>
            {
                var v = (JsonObject)e.DeepClone(); v[readOnlyField] = Str(e["ownerType"]) != "user"; return v;
            }).ToList());
    }

    // The account's enabled substitutions applied to recognized text: literal ones (longest spoken form first, whole
    // words, any case), then Regex ones (.NET pattern and replacement), then Regex Plus ones whose written form is an
    // expression of quoted strings, + and match.group(n)[.toUpperCase()|.toLowerCase()]. Formatting scripts (fn-) are
    // left to the client.
    public static string Substitute(User t, string text)
    {
        List<JsonObject> subs;
        lock (Store.Lock) subs = Visible(Substitutions, t, true).Where(e => e["enabled"]?.GetValue<bool>() != false).Select(e => (JsonObject)e.DeepClone()).ToList();
        string S(JsonObject e, string k) => Str(e[k]) ?? "";
        foreach (var e in subs.Where(e => S(e, "type") == "Literal" && S(e, "spoken").Trim() != "").OrderByDescending(e => S(e, "spoken").Length))
            text = Regex.Replace(text, @"\b" + string.Join(@"\s+", S(e, "spoken").Split(' ', StringSplitOptions.RemoveEmptyEntries).Select(Regex.Escape)) + @"\b",
                _ => S(e, "written"), RegexOptions.IgnoreCase);
        foreach (var e in subs.Where(e => S(e, "type") == "Regex"))
            try { text = Regex.Replace(text, S(e, "spoken"), S(e, "written"), RegexOptions.IgnoreCase); } catch (ArgumentException) { }
        foreach (var e in subs.Where(e => S(e, "type") == "Regex Plus" && !S(e, "description").StartsWith("fn-", StringComparison.OrdinalIgnoreCase)
                     && !Regex.IsMatch(S(e, "written"), @"^(//|')fn-", RegexOptions.IgnoreCase)))
            try
            {
                text = Regex.Replace(text, S(e, "spoken"), m => string.Concat(Regex.Matches(S(e, "written"), @"""((?:[^""\\]|\\.)*)""|match\.group\((\d+)\)(\.to(Upper|Lower)Case\(\))?")
                    .Select(p => p.Groups[1].Success ? Regex.Unescape(p.Groups[1].Value)
                        : p.Groups[4].Value == "Upper" ? m.Groups[int.Parse(p.Groups[2].Value)].Value.ToUpperInvariant()
                        : p.Groups[4].Value == "Lower" ? m.Groups[int.Parse(p.Groups[2].Value)].Value.ToLowerInvariant() : m.Groups[int.Parse(p.Groups[2].Value)].Value)),
                    RegexOptions.IgnoreCase);
            }
            catch (ArgumentException) { }
        return text;
    }

    public static void Map(WebApplication app)
    {
        var seed = JsonNode.Parse(File.ReadAllText(Path.Combine(app.Environment.ContentRootPath, "settings.json")));
        foreach (var (list, key) in new[] { (Substitutions, "substitutions"), (Vocabulary, "vocabulary"), (SentenceModels, "sentenceModels") })
            foreach (var e in (seed[key] as JsonArray ?? new()).OfType<JsonObject>())
            {
                var x = (JsonObject)e.DeepClone();
                x["id"] ??= Store.NextId().ToString();
                list.Add(x);
            }

        // 4. Substitutions
        app.MapGet(V + "/rest/accounts/{user}/substitutions", (HttpContext c, string user) => List(c, user, Substitutions, "readonly"));
        app.MapPost(V + "/rest/accounts/{user}/substitutions", (HttpContext c, string user) => Change(c, user, Substitutions, "spoken", e =>
        {
            e["type"] ??= "Literal"; e["enabled"] ??= true; e["description"] ??= ""; e["written"] ??= ""; e["spoken"] ??= "";
        }));

        // 5. Vocabulary
        app.MapGet(V + "/rest/accounts/{user}/vocabulary", (HttpContext c, string user) => List(c, user, Vocabulary, "readOnly", true));
        app.MapPost(V + "/rest/accounts/{user}/vocabulary", (HttpContext c, string user) => Change(c, user, Vocabulary, "written", e =>
        {
            e["written"] ??= ""; e["soundsLike"] ??= "";
        }));

        // 12/13. Text documents and grammars: stored as posted, answered with 201 and their absolute location.
        app.MapPost("/SCFileserver/text", async Task<IResult> (HttpContext c) => await Upload(c, "/SCFileserver/text", "text/plain"));
        app.MapPost("/scgrammar/{engine}", async (HttpContext c, string engine) => await Upload(c, "/scgrammar/" + engine, "text/xml"));
        app.MapGet("/SCFileserver/text/{id}", Download);
        app.MapGet("/scgrammar/{engine}/{id}", Download);

        // 13. Sentence models
        app.MapGet(V + "/rest/accounts/{user}/sentenceModels", (HttpContext c, string user) =>
        {
            var t = Account(c, user, false, out var err);
            if (t == null) return err;
            lock (Store.Lock)
                return Results.Json(Visible(SentenceModels, t, c.Request.Query["show"] == "above").Select(e =>
                {
                    var v = (JsonObject)e.DeepClone(); v["readyonly"] = Str(e["ownerType"]) != "user"; return v;
                }).ToList());
        });
        app.MapPost(V + "/rest/accounts/{user}/sentenceModels", async (HttpContext c, string user) =>
        {
            var t = Account(c, user, true, out var err);
            if (t == null) return err;
            if ((await Web.JsonBody(c)) is not JsonObject body) return Fail(400, "a JSON object with add and remove is required");
            lock (Store.Lock)
            {
                foreach (var id in (body["remove"] as JsonArray ?? new()).Select(Str))
                    if (SentenceModels.FirstOrDefault(e => Str(e["id"]) == id && Str(e["ownerId"]) == t.Id) is JsonObject e) SentenceModels.Remove(e);
                    else return Fail(404, $"no sentence model with id {id}");
                foreach (var a in (body["add"] as JsonArray ?? new()).OfType<JsonObject>())
                {
                    var url = Str(a["url"]);
                    var path = Uri.TryCreate(url, UriKind.Absolute, out var abs) ? abs.AbsolutePath : url;
                    var f = Store.FileAt(path);
                    if (f == null) return Fail(400, $"document {url} not found");
                    if (f.Data.Length > 1024 * 1024) return Fail(400, "Document size limit of 1.0MB was exceeded");
                    SentenceModels.Add(new JsonObject
                    {
                        ["id"] = Store.NextId().ToString(), ["documentName"] = Str(a["fileName"]), ["url"] = path,
                        ["creationDateTimestamp"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(),
                        ["ownerName"] = t.Id, ["ownerId"] = t.Id, ["ownerType"] = "user", ["ownerLevel"] = "user"
                    });
                }
            }
            return Results.Text("Success");
        });
    }

    static async Task<IResult> Upload(HttpContext c, string prefix, string type)
    {
        var err = Auth.Check(c, out _);
        if (err != null) return err;
        return Web.Created(c, Store.AddFile(prefix, c.Request.ContentType ?? type, await Web.Bytes(c)));
    }

    static IResult Download(HttpContext c)
    {
        var err = Auth.Check(c, out _);
        if (err != null) return err;
        var f = Store.FileAt(c.Request.Path);
        return f == null ? Results.NotFound() : Results.Bytes(f.Data, f.ContentType);
    }
}
