// Stand-in for the dictation service's authentication and account calls (PROTOCOL section 1, plus the admin
// organization and account lists the client reads).
using System.Text.Json.Nodes;

static class AccountApi
{
    const string V = "/SCVmcServices";
    public static readonly List<(string User, DateTime When)> Recoveries = new();
    static readonly string[] roleNames = { "dictation", "admin", "customeradmin", "transcriber", "shortcutdesigner", "readonly", "matching" };

    static JsonObject Credential(User u) => new()
    {
        ["password_strength"] = Auth.Strength(u.Password),
        ["expiration_millis"] = (u.PasswordExpiresDays > 0 ? DateTimeOffset.UtcNow.AddDays(u.PasswordExpiresDays).ToUnixTimeMilliseconds() : long.MaxValue).ToString(),
        ["expiration_notification_days"] = "14"
    };

    // The organization tree as the client walks it: tenant down to the user's organization (one child per level),
    // then everything below that organization.
    static JsonObject OrgNode(Org o, IEnumerable<JsonObject> children) => new()
    {
        ["name"] = o.Name, ["id"] = o.Id, ["enabled"] = o.Enabled, ["level"] = o.Level,
        ["children"] = new JsonArray(children.Select(c => (JsonNode)c).ToArray())
    };
    public static JsonObject Subtree(Org o) => OrgNode(o, o.Children.Select(Subtree));
    static JsonObject UserTree(User u)
    {
        var path = Store.OrgPath(u.Organization);
        if (path.Count == 0) return Subtree(Store.S.Organizations);
        JsonObject node = Subtree(path[^1]);
        for (int i = path.Count - 2; i >= 0; i--) node = OrgNode(path[i], new[] { node });
        return node;
    }

    public static void Map(WebApplication app)
    {
        var initial = Store.S.Users.ToDictionary(u => u.Id, u => u.Password);
        app.MapGet(V + "/login", (HttpContext c) =>
        {
            var err = Auth.Check(c, out var u);
            if (err != null) return err;
            var roles = new JsonObject();
            foreach (var r in roleNames) roles[r] = u.Role(r);
            var info = new JsonObject
            {
                ["status"] = 0, ["user_id"] = u.Id, ["compatible_version"] = Store.S.Version,
                ["server_current_millis"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds().ToString(),
                ["user_roles"] = roles, ["credential"] = Credential(u)
            };
            if (c.Request.Query["organizations"] == "true") info["organizations"] = UserTree(u);
            return Results.Json(info);
        });

        app.MapPut(V + "/rest/user/password", async (HttpContext c) =>
        {
            var u = Auth.Parse(c).Bearer ? null : Auth.Verify(c);
            if (u == null) return Auth.Refused(401, "FailedLoginException");
            var pw = (await Web.JsonBody(c))?["password"]?.GetValue<string>() ?? "";
            lock (Store.Lock)
            {
                if (pw == u.Password || u.OldPasswords.Contains(pw)) return Results.Text("password used previously", statusCode: 400);
                if (Auth.Strength(pw) == "Weak") return Results.Text("password too weak", statusCode: 400);
                u.OldPasswords.Add(u.Password);
                u.Password = pw; u.PasswordExpired = false; u.PasswordChangeRequired = false;
            }
            return Results.Text("Success");
        });

        app.MapPost(V + "/rest/recovery", async (HttpContext c) =>
        {
            var f = await Web.Form(c);
            var u = f.TryGetValue("username", out var n) ? Store.User(n)
                  : f.TryGetValue("email", out var e) ? Store.S.Users.FirstOrDefault(x => string.Equals(x.Email, e, StringComparison.OrdinalIgnoreCase)) : null;
            if (u == null) return Results.Text("account not found", statusCode: 403);
            // Where the service would mail a reset link, the stand-in keeps the request, logs it and puts the
            // account back to its password in settings.json (history cleared), as an administrator's reset would.
            lock (Store.Lock) { Recoveries.Add((u.Id, DateTime.UtcNow)); u.Password = initial[u.Id]; u.OldPasswords.Clear(); }
            Console.WriteLine($"password recovery requested for {u.Id} ({u.Email})");
            return Results.Text("Success");
        });

        app.MapPost(V + "/rest/accounts/{user}/enabled", async (HttpContext c, string user) =>
        {
            var err = Auth.Check(c, out var a);
            if (err != null) return err;
            var t = Store.User(user);
            if (t == null) return Results.NotFound();
            if (!Auth.MayAccount(a, t.Id, true) || a.Id == t.Id) return Results.StatusCode(403);
            var f = await Web.Form(c);
            lock (Store.Lock) { t.Enabled = !f.TryGetValue("enabled", out var v) || v.ToLowerInvariant() == "true"; if (t.Enabled) { t.Locked = false; t.FailedLogins = 0; } }
            return Results.Text("Success");
        });

        // Admin views: the organization tree under the caller's admin organization, and the accounts in it.
        app.MapGet(V + "/rest/organizations", (HttpContext c) =>
        {
            var err = Auth.Check(c, out var u);
            if (err != null) return err;
            var top = AdminOrg(u);
            return top == null ? Results.StatusCode(403) : Results.Json(Subtree(top));
        });
        app.MapGet(V + "/rest/accounts", (HttpContext c) => Accounts(c, null));
        app.MapGet(V + "/rest/organizations/{org}/accounts", (HttpContext c, string org) => Accounts(c, org));
    }

    public static Org AdminOrg(User u) =>
        new[] { "admin", "customeradmin", "readonly", "shortcutdesigner", "transcriber" }.Select(r => Store.Org(u.Role(r))).FirstOrDefault(o => o != null);

    static IResult Accounts(HttpContext c, string org)
    {
        var err = Auth.Check(c, out var u);
        if (err != null) return err;
        var top = org == null ? AdminOrg(u) : Store.Org(org);
        if (top == null) return org == null ? Results.StatusCode(403) : Results.NotFound();
        if (!Auth.MayOrg(u, top.Id, false) || AdminOrg(u) == null) return Results.StatusCode(403);
        var ids = Store.All(top).Select(o => o.Id).ToHashSet();
        return Results.Json(Store.S.Users.Where(x => ids.Contains(x.Organization)).Select(x =>
        {
            var roles = new JsonObject();
            foreach (var r in roleNames) roles[r] = x.Role(r);
            return new JsonObject
            {
                ["username"] = x.Id, ["firstName"] = x.FirstName, ["lastName"] = x.LastName, ["group"] = Store.Org(x.Organization)?.Name,
                ["groupIdentifier"] = x.Organization, ["enabled"] = x.Enabled, ["id"] = x.Id, ["trial"] = false, ["user_roles"] = roles
            };
        }));
    }
}
