// Stand-in for the dictation service's settings calls: account and organization properties (PROTOCOL section 2),
// notifications (10), diagnostics and log upload (11) and group triggers (14).
using System.Net;
using System.Text.RegularExpressions;

static class SettingsApi
{
    const string V = "/SCVmcServices";
    static readonly string[] triggers = { "endOfDictationAutomation", "startOfDictationAutomation", "startupAutomation", "shortcutResultAutomation" };

    // SaveSettings and SaveAdminAccountProperties XML-escape what they send, SaveAdminMultipleAccountProperties does not:
    // keep the plain text of a body that holds nothing but escaped text, and any other body as it came.
    static string Unescape(string s) => s?.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&quot;", "\"").Replace("&apos;", "'").Replace("&amp;", "&");
    static readonly Regex raw = new("[<>\"']|&(?!(lt|gt|quot|apos|amp);)");

    // What an account sees: the properties of its organizations (tenant first) overlaid by its own, without the
    // notifications it has marked read.
    public static Dictionary<string, string> Effective(User u)
    {
        var map = new Dictionary<string, string>();
        lock (Store.Lock)
        {
            foreach (var o in Store.UserOrgs(u)) foreach (var p in Store.OrgProps(o)) map[p.Key] = p.Value;
            foreach (var p in Store.AccountProps(u.Id)) map[p.Key] = p.Value;
        }
        if (map.TryGetValue("groupmotd", out var motd) && map.TryGetValue("readNotifications", out var read))
            foreach (var id in read.Split(',', StringSplitOptions.RemoveEmptyEntries))
                motd = Regex.Replace(motd, $"<entry key=\"{Regex.Escape(id)}\">.*?</entry>", "", RegexOptions.Singleline);
        if (motd != null) map["groupmotd"] = motd;
        return map;
    }

    static async Task<IResult> Save(HttpContext c, Dictionary<string, string> target, bool unescape)
    {
        Dictionary<string, string> posted;
        try { posted = System.Text.Json.JsonSerializer.Deserialize<Dictionary<string, string>>(await Web.Text(c)); }
        catch (Exception e) { return Results.Text("invalid properties: " + e.Message, statusCode: 400); }
        unescape &= !posted.Any(p => raw.IsMatch(p.Key + " " + p.Value));
        lock (Store.Lock) foreach (var p in posted) target[unescape ? Unescape(p.Key) : p.Key] = unescape ? Unescape(p.Value) : p.Value;
        return Results.Text("Success");
    }

    static IResult Delete(Dictionary<string, string> target, string name)
    {
        lock (Store.Lock) return target.Remove(name) ? Results.Text("Success") : Results.Text("property not found", statusCode: 404);
    }


    public static void Map(WebApplication app)
    {
        app.MapGet(V + "/rest/accounts/{user}/properties", (HttpContext c, string user) =>
        {
            var err = Auth.Check(c, out var u);
            if (err != null) return err;
            var t = Store.User(user);
            if (t == null) return Results.Text("unknown account", statusCode: 400);
            if (!Auth.MayAccount(u, t.Id, false)) return Results.StatusCode(403);
            if (c.Request.Query["lastLogin"].ToString().ToLowerInvariant() == "true")
                lock (Store.Lock) Store.AccountProps(t.Id)["lastLogin"] = DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss.fff");
            return Results.Json(Effective(t));
        });
        app.MapPost(V + "/rest/accounts/{user}/properties", (HttpContext c, string user) =>
        {
            var err = Auth.Check(c, out var u);
            if (err != null) return Task.FromResult(err);
            var t = Store.User(user);
            if (t == null) return Task.FromResult(Results.Text("unknown account", statusCode: 400));
            if (!Auth.MayAccount(u, t.Id, true)) return Task.FromResult(Results.StatusCode(403));
            return Save(c, Store.AccountProps(t.Id), true);
        });
        app.MapDelete(V + "/rest/accounts/{user}/properties/{name}", (HttpContext c, string user, string name) =>
        {
            var err = Auth.Check(c, out var u);
            if (err != null) return err;
            var t = Store.User(user);
            if (t == null) return Results.NotFound();
            return Auth.MayAccount(u, t.Id, true) ? Delete(Store.AccountProps(t.Id), name) : Results.StatusCode(403);
        });

        app.MapGet(V + "/rest/organizations/{org}/properties", (HttpContext c, string org) =>
        {
            var err = Auth.Check(c, out var u);
            if (err != null) return err;
            if (Store.Org(org) == null) return Results.NotFound();
            if (!Auth.MayOrg(u, org, false)) return Results.StatusCode(403);
            lock (Store.Lock) return Results.Json(new Dictionary<string, string>(Store.OrgProps(org)));
        });
        app.MapGet(V + "/rest/organizations/{org}/properties/{name}", (HttpContext c, string org, string name) =>
        {
            var err = Auth.Check(c, out var u);
            if (err != null) return err;
            if (Store.Org(org) == null) return Results.NotFound();
            if (!Auth.MayOrg(u, org, false)) return Results.StatusCode(403);
            lock (Store.Lock)
                return Store.OrgProps(org).TryGetValue(name, out var v) ? Results.Json(new Dictionary<string, string> { [name] = v }) : Results.Text("property not found", statusCode: 404);
        });
        app.MapPost(V + "/rest/organizations/{org}/properties", async (HttpContext c, string org) =>
        {
            var err = Auth.Check(c, out var u);
            if (err != null) return err;
            if (Store.Org(org) == null) return Results.NotFound();
            // Members and shortcut designers may only stamp the shortcut modify times (UpdateLastShortcutModifyTimeThreaded).
            var body = await Web.Text(c);
            bool stampOnly = Regex.Matches(body, "\"([^\"]*)\"\\s*:").All(m => m.Groups[1].Value.StartsWith("LastShortcutModifyTime", StringComparison.OrdinalIgnoreCase));
            if (!Auth.MayOrg(u, org, true) && !(stampOnly && (Auth.MayOrg(u, org, true, true) || Store.UserOrgs(u).Contains(org)))) return Results.StatusCode(403);
            c.Request.Body = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(body));
            return await Save(c, Store.OrgProps(org), false);
        });
        app.MapDelete(V + "/rest/organizations/{org}/properties/{name}", (HttpContext c, string org, string name) =>
        {
            var err = Auth.Check(c, out var u);
            if (err != null) return err;
            if (Store.Org(org) == null) return Results.NotFound();
            return Auth.MayOrg(u, org, true) ? Delete(Store.OrgProps(org), name) : Results.StatusCode(403);
        });


        // 10. Notifications: remember the read ones per account.
        app.MapGet(V + "/userNotification", (HttpContext c) =>
        {
            var err = Auth.Check(c, out var u);
            if (err != null) return err;
            var t = Store.User(c.Request.Query["username"]);
            string id = c.Request.Query["notificationid"];
            if (t == null || string.IsNullOrEmpty(id)) return Results.Text("<error>unknown user or notification</error>", "text/xml", statusCode: 400);
            if (!Auth.MayAccount(u, t.Id, true)) return Results.StatusCode(403);
            lock (Store.Lock)
            {
                var p = Store.AccountProps(t.Id);
                var read = p.TryGetValue("readNotifications", out var r) ? r.Split(',').ToList() : new List<string>();
                if (!read.Contains(id)) read.Add(id);
                p["readNotifications"] = string.Join(",", read.Where(x => x != ""));
            }
            return Results.Text("<result>Success</result>", "text/xml");
        });

        // 11. Client log upload: PUT .../logs/<user>:<fileName>; kept in memory and readable back with GET.
        app.MapPut(V + "/rest/accounts/{user}/logs/{file}", async (HttpContext c, string user, string file) =>
        {
            var err = Auth.Check(c, out var u);
            if (err != null) return err;
            if (Store.User(user) == null) return Results.NotFound();
            if (!Auth.MayAccount(u, user, true)) return Results.StatusCode(403);
            var path = c.Request.Path.ToString();
            bool existed = Store.Files.ContainsKey(path);
            Store.Files[path] = new StoredFile(c.Request.ContentType ?? "text/plain", await Web.Bytes(c));
            return existed ? Results.Text("Success") : Web.Created(c, path);
        });
        app.MapGet(V + "/rest/accounts/{user}/logs/{file}", (HttpContext c, string user, string file) =>
        {
            var err = Auth.Check(c, out var u);
            if (err != null) return err;
            if (!Auth.MayAccount(u, user, false)) return Results.StatusCode(403);
            var f = Store.FileAt(c.Request.Path);
            return f == null ? Results.NotFound() : Results.Bytes(f.Data, f.ContentType);
        });

        // 14. Group triggers: the four automation scripts of the account's effective properties, as properties XML.
        app.MapGet(V + "/automationScript", (HttpContext c) =>
        {
            var err = Auth.Check(c, out var u);
            if (err != null) return err;
            var t = Store.User(c.Request.Query["username"]);
            if (t == null) return Results.NotFound();
            if (!Auth.MayAccount(u, t.Id, false)) return Results.StatusCode(403);
            var map = Effective(t);
            var xml = "<?xml version=\"1.0\" encoding=\"UTF-8\"?>\n<properties>\n" + string.Concat(triggers.Where(map.ContainsKey)
                .Select(k => $"<entry key=\"{k}\">{WebUtility.HtmlEncode(map[k])}</entry>\n")) + "</properties>";
            return Results.Text(xml, "application/xml");
        });
    }
}
