// Stand-in for the dictation service (web API and WebSockets) that the PELREBEX client calls.
// Shared helpers for the endpoint files (DictationApi.cs included):
//   Store        settings.json (users, organization tree, version, admin account) and all state, in memory:
//                Store.S, Store.User(id), Store.Org(id), Store.OrgPath(orgId), Store.UserOrgs(user), Store.NextId(),
//                Store.AccountProps(user), Store.OrgProps(org), Store.Files (server-relative path -> StoredFile),
//                Store.AddFile(prefix, contentType, bytes) -> server-relative path, Store.FileAt(urlOrPath).
//   Auth         Auth.Check(ctx, out User u) -> null when the Authorization header (Basic base64(user:pw) or
//                "Bearer user:apikey") names an enabled, unlocked account; else the 401/403 IResult to return.
//                Auth.Password(user, pw) / Auth.ApiKey(user, key) -> User or null (for WebSocket JSON credentials).
//                Auth.MayAccount(u, account, write[, shortcuts]) / Auth.MayOrg(u, orgId, write[, shortcuts]): the admin
//                roles from settings.json (an org-scoped role covers that org and all below it); Auth.Refused(status, exception).
//   Web          Web.Base(ctx) = absolute base URL ("https://localhost") for location headers;
//                Web.Text(ctx) / Web.Bytes(ctx) / Web.Form(ctx) / Web.JsonBody(ctx) read the request body;
//                Web.Created(ctx, path[, body]) = 201 + absolute location.
// Routes outside /SCVmcServices mapped here: POST /SCFileserver/text, GET /SCFileserver/text/{id}, POST /scgrammar/{engine},
// GET /scgrammar/{engine}/{id} (ListsApi; stored in Store.Files, so Store.FileAt(grammarUrl) gives the grammar).
// Files: AccountApi (section 1), SettingsApi (2, 10, 11 log upload, 14), ShortcutApi (3), ListsApi (4, 5, 12 grammar, 13).
using System.Collections.Concurrent;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Security.Cryptography.X509Certificates;

var builder = WebApplication.CreateBuilder(args);
var root = builder.Environment.ContentRootPath;
Store.Load(Path.Combine(root, "settings.json"));
builder.WebHost.ConfigureKestrel(k =>
{
    var pfx = Environment.GetEnvironmentVariable("DICTATION_CERT") ?? Path.Combine(root, ".cert", "localhost.pfx");
    var port = int.Parse(Environment.GetEnvironmentVariable("DICTATION_PORT") ?? "443");
    k.ListenAnyIP(port, o => o.UseHttps(X509CertificateLoader.LoadPkcs12FromFile(pfx, "")));
});
builder.Logging.SetMinimumLevel(LogLevel.Warning);
var app = builder.Build();
app.UseWebSockets();
app.Use(async (c, next) =>
{
    c.Response.Headers["X-nVoq-Version"] = Store.S.Version;
    Console.WriteLine($"{DateTime.UtcNow:HH:mm:ss.fff} {c.Request.Method} {c.Request.Path}{c.Request.QueryString}");
    // A body is read in whole and answered some milliseconds later, as by a service across a network: Mono's
    // HttpWebRequest can report a request whose reply arrives before its body write returns as canceled.
    if (c.Request.ContentLength > 0)
    {
        c.Request.EnableBuffering();
        await c.Request.Body.CopyToAsync(Stream.Null);
        c.Request.Body.Position = 0;
        await Task.Delay(20);
    }
    await next();
    Console.WriteLine($"{DateTime.UtcNow:HH:mm:ss.fff}   -> {c.Response.StatusCode}");
});
AccountApi.Map(app);
SettingsApi.Map(app);
ShortcutApi.Map(app);
ListsApi.Map(app);
DictationApi.Map(app);
app.Run();

public class User
{
    public string Id { get; set; }
    public string Password { get; set; }
    public string ApiKey { get; set; }
    public string Email { get; set; }
    public string FirstName { get; set; }
    public string LastName { get; set; }
    public int PasswordExpiresDays { get; set; }
    public string Organization { get; set; }
    public bool Enabled { get; set; } = true;
    public bool Locked { get; set; }
    public bool PasswordExpired { get; set; }
    public bool PasswordChangeRequired { get; set; }
    public bool ApiKeyExpired { get; set; }
    public int MaxFailedLogins { get; set; }   // 0: never locked out by failed sign-ins
    public int FailedLogins { get; set; }
    public Dictionary<string, string> Roles { get; set; } = new();
    public List<string> OldPasswords { get; set; } = new();
    public string Role(string name) => Roles.TryGetValue(name, out var v) ? v ?? "" : "";
}

public class Org
{
    public string Id { get; set; }
    public string Name { get; set; }
    public string Level { get; set; }
    public bool Enabled { get; set; } = true;
    public List<Org> Children { get; set; } = new();
}

public class Settings
{
    public string Version { get; set; } = "14.0.0";
    public Org Organizations { get; set; }
    public List<User> Users { get; set; } = new();
    public Dictionary<string, Dictionary<string, string>> AccountProperties { get; set; } = new();
    public Dictionary<string, Dictionary<string, string>> OrganizationProperties { get; set; } = new();
}

public record StoredFile(string ContentType, byte[] Data);

public static class Store
{
    public static Settings S;
    public static readonly object Lock = new();
    public static readonly ConcurrentDictionary<string, StoredFile> Files = new();
    static int id = 1000;
    static readonly ConcurrentDictionary<string, Dictionary<string, string>> accountProps = new(), orgProps = new();
    public static readonly JsonSerializerOptions Json = new(JsonSerializerDefaults.Web) { PropertyNameCaseInsensitive = true };

    public static void Load(string path)
    {
        S = JsonSerializer.Deserialize<Settings>(File.ReadAllText(path), Json);
        foreach (var u in S.Users) u.Id = u.Id.ToLowerInvariant();
        foreach (var p in S.AccountProperties) accountProps[p.Key.ToLowerInvariant()] = new(p.Value);
        foreach (var p in S.OrganizationProperties) orgProps[p.Key] = new(p.Value);
    }
    public static int NextId() => Interlocked.Increment(ref id);
    public static User User(string userId) => userId == null ? null : S.Users.FirstOrDefault(u => u.Id == userId.ToLowerInvariant());
    public static Org Org(string orgId) => All(S.Organizations).FirstOrDefault(o => o.Id == orgId);
    public static IEnumerable<Org> All(Org o) => new[] { o }.Concat(o.Children.SelectMany(All));
    // The organizations from the tenant down to orgId (empty if unknown).
    public static List<Org> OrgPath(string orgId)
    {
        List<Org> Walk(Org o) { if (o.Id == orgId) return new() { o }; foreach (var c in o.Children) { var p = Walk(c); if (p != null) { p.Insert(0, o); return p; } } return null; }
        return Walk(S.Organizations) ?? new();
    }
    // The organization ids above the user (tenant first, the user's group last).
    public static List<string> UserOrgs(User u) => OrgPath(u.Organization).Select(o => o.Id).ToList();
    public static Dictionary<string, string> AccountProps(string userId) => accountProps.GetOrAdd(userId.ToLowerInvariant(), _ => new());
    public static Dictionary<string, string> OrgProps(string orgId) => orgProps.GetOrAdd(orgId, _ => new());
    public static string AddFile(string prefix, string contentType, byte[] data)
    {
        var path = prefix.TrimEnd('/') + "/" + NextId();
        Files[path] = new StoredFile(contentType, data);
        return path;
    }
    // Looks a stored file up by absolute URL or server-relative path.
    public static StoredFile FileAt(string url)
    {
        if (url == null) return null;
        var p = Uri.TryCreate(url, UriKind.Absolute, out var u) ? u.AbsolutePath : url.Split('?')[0];
        return Files.TryGetValue(p, out var f) ? f : null;
    }
}

public static class Auth
{
    // The answer to a refused call: JSON naming the exception, as the client scans login bodies for it.
    public static IResult Refused(int status, string exception, string strength = null) => Results.Json(new JsonObject
    {
        ["status"] = status, ["error_text"] = "javax.security.auth.login." + exception, ["data"] = exception,
        ["credential"] = strength == null ? null : new JsonObject { ["password_strength"] = strength }
    }, statusCode: status);

    public static string Strength(string pw)
    {
        int classes = new[] { pw.Any(char.IsLower), pw.Any(char.IsUpper), pw.Any(char.IsDigit), pw.Any(ch => !char.IsLetterOrDigit(ch)) }.Count(b => b);
        return pw.Length >= 8 && classes >= 3 ? (pw.Length >= 12 ? "Strong" : "Medium") : "Weak";
    }
    public static User Password(string user, string pw) { var u = Store.User(user); return u != null && pw != null && u.Password == pw ? u : null; }
    public static User ApiKey(string user, string key) { var u = Store.User(user); return u != null && !string.IsNullOrEmpty(key) && u.ApiKey == key ? u : null; }

    // The Authorization header as (bearer?, user, secret); user is null when the header is missing or malformed.
    public static (bool Bearer, string Name, string Secret) Parse(HttpContext c)
    {
        string h = c.Request.Headers.Authorization.ToString();
        bool bearer = h.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase);
        if (bearer) h = h.Substring(7).Trim();
        else if (h.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase))
            try { h = Encoding.ASCII.GetString(Convert.FromBase64String(h.Substring(6).Trim())); } catch { h = ""; }
        else h = "";
        int i = h.IndexOf(':');
        return i < 0 ? (bearer, null, null) : (bearer, h.Substring(0, i), h.Substring(i + 1));
    }

    // The account the credentials prove (password or API key), or null.
    public static User Verify(HttpContext c)
    {
        var (bearer, name, secret) = Parse(c);
        return bearer ? ApiKey(name, secret) : Password(name, secret);
    }

    // Reads the Authorization header: null when it names a usable account (u set), else the 401/403 answer to send.
    public static IResult Check(HttpContext c, out User u)
    {
        var (bearer, name, _) = Parse(c);
        var k = Store.User(name);
        u = null;
        if (k == null) return Refused(401, "LoginException");
        if (Verify(c) == null)
        {
            lock (Store.Lock) if (k.MaxFailedLogins > 0 && ++k.FailedLogins >= k.MaxFailedLogins) k.Locked = true;
            return Refused(401, "FailedLoginException");
        }
        if (bearer && k.ApiKeyExpired) return Refused(401, "ApiKeyExpiredException");
        if (!k.Enabled) return Refused(403, "AccountDisabledException", Strength(k.Password));
        if (k.Locked) return Refused(403, "AccountLockoutException", Strength(k.Password));
        if (k.PasswordExpired) return Refused(403, "PasswordExpiredException", Strength(k.Password));
        if (k.PasswordChangeRequired) return Refused(403, "PasswordChangeRequiredException", Strength(k.Password));
        k.FailedLogins = 0;
        u = k;
        return null;
    }

    // Admin roles: an org-scoped role covers that org and everything below it.
    static readonly string[] adminRoles = { "admin", "customeradmin", "readonly", "shortcutdesigner", "transcriber" };
    public static bool Covers(User u, string role, string orgId) => u.Role(role) != "" && Store.OrgPath(orgId).Any(o => o.Id == u.Role(role));
    // May u read (write=false) or change the given organization's data? shortcutsOnly lets shortcut designers write.
    public static bool MayOrg(User u, string orgId, bool write, bool shortcuts = false) =>
        Covers(u, "admin", orgId) || Covers(u, "customeradmin", orgId) || (shortcuts && Covers(u, "shortcutdesigner", orgId))
        || (!write && adminRoles.Any(r => Covers(u, r, orgId)))
        || (!write && Store.UserOrgs(u).Contains(orgId));
    public static bool MayAccount(User u, string account, bool write, bool shortcuts = false)
    {
        if (string.Equals(u.Id, account, StringComparison.OrdinalIgnoreCase)) return true;
        var t = Store.User(account);
        return t != null && t.Organization != null && MayOrg(u, t.Organization, write, shortcuts) && (write || adminRoles.Any(r => Covers(u, r, t.Organization)));
    }
}

public static class Web
{
    public static string Base(HttpContext c) => $"{c.Request.Scheme}://{c.Request.Host}";
    public static async Task<string> Text(HttpContext c) { using var r = new StreamReader(c.Request.Body, Encoding.UTF8); return await r.ReadToEndAsync(); }
    public static async Task<byte[]> Bytes(HttpContext c) { var m = new MemoryStream(); await c.Request.Body.CopyToAsync(m); return m.ToArray(); }
    // Form fields (the client sends key=EscapeDataString(value)&...), whatever the content type says.
    public static async Task<Dictionary<string, string>> Form(HttpContext c) =>
        (await Text(c)).Split('&', StringSplitOptions.RemoveEmptyEntries).Select(p => p.Split('=', 2))
            .GroupBy(p => Uri.UnescapeDataString(p[0].Replace('+', ' '))).ToDictionary(g => g.Key, g => g.Last().Length > 1 ? Uri.UnescapeDataString(g.Last()[1].Replace('+', ' ')) : "");
    public static IResult Created(HttpContext c, string path, object body = null)
    {
        c.Response.Headers.Location = path.StartsWith("http") ? path : Base(c) + path;
        return body == null ? Results.StatusCode(201) : Results.Json(body, Store.Json, statusCode: 201);
    }
    public static async Task<JsonNode> JsonBody(HttpContext c) { var t = await Text(c); return string.IsNullOrWhiteSpace(t) ? null : JsonNode.Parse(t); }
}
