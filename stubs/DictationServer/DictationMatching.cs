// Stand-in for the dictation service's shortcut matching (PROTOCOL section 12): raw shortcut audio and the matching service,
// which decodes the audio against the uploaded SRGS grammar with the recognizer.
using System.Security;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Linq;

static class DictationMatching
{
    // The grammar a wireless microphone's recognition uses: the one named, else the newest uploaded (ListsApi stores uploads).
    public static string GrammarAt(string url) =>
        url is { Length: > 0 } ? DictationAudio.Path(url)
        : Store.Files.Keys.Where(k => k.StartsWith("/scgrammar/")).OrderBy(k => int.TryParse(k.Split('/').Last(), out var n) ? n : 0).LastOrDefault();

    public static void Map(WebApplication app)
    {
        // Raw audio described by X-Audio-* headers; more is appended through /suffix.
        app.MapPost("/SCFileserver/audio/packageFromRawBytes", async (HttpContext c) =>
        {
            if (Auth.Check(c, out _) is { } no) return no;
            var h = c.Request.Headers;
            var type = h["X-Audio-Encoding"].ToString().ToUpperInvariant() switch
            {
                "ULAW" => "audio/basic",
                "PCM" or "PCM_SIGNED" when h["X-Audio-Sample-Size"] == "16" && h["X-Audio-Sample-Rate"].ToString().StartsWith("16000") => "audio/L16;rate=16000",
                _ => null,
            };
            if (type == null) return Results.Text("unsupported X-Audio-Encoding / sample format", "text/plain", statusCode: 400);
            return Web.Created(c, DictationAudio.Add(type, await Web.Bytes(c)));
        });
        app.MapPost("/SCFileserver/audio/{id}/suffix", async (HttpContext c, string id) =>
        {
            if (Auth.Check(c, out _) is { } no) return no;
            var path = "/SCFileserver/audio/" + id;
            if (Store.FileAt(path) == null) return Results.Text($"audio {id} not found", "text/plain", statusCode: 404);
            DictationAudio.Append(path, await Web.Bytes(c));
            return Results.Text("", "text/plain");
        });

        app.MapPost("/matchingwebservice/form", async (HttpContext c) =>
        {
            if (Auth.Check(c, out _) is { } no) return no;
            var f = await Web.Form(c);
            var audio = Store.FileAt(f.GetValueOrDefault("audio-url"));
            var grammar = Store.FileAt(f.GetValueOrDefault("grammar-url"));
            if (audio == null) return Results.Text("audio not found", "text/plain", statusCode: 400);
            if (grammar == null) return Results.Text("grammar not found", "text/plain", statusCode: 400);
            int.TryParse(f.GetValueOrDefault("confidence-threshold", "0"), out var threshold);
            var m = Match(audio, System.Text.Encoding.UTF8.GetString(grammar.Data));
            c.Response.Headers["X-nvoq-command-id"] = Guid.NewGuid().ToString();
            var url = SecurityElement.Escape(f["grammar-url"]);
            var xml = m == null || m.Confidence < threshold
                ? $"<?xml version=\"1.0\"?><result><interpretation confidence=\"{m?.Confidence ?? 0}\"><input><nomatch/></input></interpretation></result>"
                : $"<?xml version=\"1.0\"?><result grammar=\"{url}\"><interpretation grammar=\"{url}\" confidence=\"{m.Confidence}\">"
                  + $"<slot name=\"{m.Slot}\">{SecurityElement.Escape(m.Slot == "SWI_literal" ? m.Item : m.Words)}</slot>"
                  + (m.Slot == "itg" ? $"<data>{SecurityElement.Escape(m.Words)}</data>" : "")
                  + $"<input mode=\"speech\">{SecurityElement.Escape(m.Slot == "SWI_literal" ? m.Item : m.Words)}</input></interpretation></result>";
            return Results.Text(xml, "application/xml");
        });
    }

    public record Result(string Item, string Slot, string Words, int Confidence);

    // The grammar item said in the audio, with a confidence 0-100, or null. Free dictation and the phone loop hear the
    // sounds; each literal item, and the path a decode against the whole grammar takes (for items built from rules), is
    // scored by how well its pronunciation fits them (Dice over the phones shared in order, mean of the two); the best
    // fit wins from 0.5 up. 8 kHz mu-law is widened to 16 kHz by saying each sample twice: the images this leaves above
    // 4 kHz let the 16 kHz model hear it far better than smoothly resampled audio does.
    public static Result Match(StoredFile audio, string grammarXml)
    {
        var format = DictationAudio.Format(audio.ContentType);
        var pcm = format == "ulaw" ? Held(audio.Data) : Recognizer.ToPcm(audio.Data, format);
        var words = Phones(string.Join(" ", Recognizer.Recognize(pcm).SelectMany(u => u.Words).Select(w => w.Word)));
        var phones = Recognizer.Phones(pcm).Split(' ', StringSplitOptions.RemoveEmptyEntries);
        var g = Grammar.Parse(grammarXml);
        var candidates = g.Items.Where(i => i.Literal).Select(i => (Item: i, Words: Recognizer.Words(i.Text))).ToList();
        var said = string.Join(" ", Recognizer.GrammarDecode(pcm, g.Jsgf)?.Words.Select(w => w.Word).Where(w => w != "(NULL)") ?? []);
        if (said != "" && g.Items.FirstOrDefault(i => i.Pattern.IsMatch(said + " ")) is { } decoded) candidates.Add((decoded, said));
        var best = candidates.Select(c => (c.Item, c.Words, Fit: (Fit(words, Phones(c.Words)) + Fit(phones, Phones(c.Words))) / 2))
            .OrderByDescending(c => c.Fit).FirstOrDefault();
        return best.Item == null || best.Fit < 0.5 ? null : new Result(best.Item.Text, best.Item.Slot, best.Words, (int)Math.Round(100 * best.Fit));
    }

    // G.711 mu-law to 16-bit PCM, each sample twice (8 to 16 kHz).
    static byte[] Held(byte[] ulaw)
    {
        var pcm = new byte[(ulaw?.Length ?? 0) * 4];
        for (int i = 0; i < pcm.Length / 4; i++)
        {
            int u = ~ulaw[i] & 0xFF, t = (((u & 0x0F) << 3) + 0x84) << ((u & 0x70) >> 4);
            var s = (short)((u & 0x80) != 0 ? 0x84 - t : t - 0x84);
            pcm[4 * i] = pcm[4 * i + 2] = (byte)s;
            pcm[4 * i + 1] = pcm[4 * i + 3] = (byte)(s >> 8);
        }
        return pcm;
    }

    static Dictionary<string, string[]> pronunciations;

    // The words' phones as the recognizer's dictionary gives them (its first pronunciation; unknown words have none).
    static string[] Phones(string words)
    {
        pronunciations ??= File.ReadLines("/usr/share/pocketsphinx/model/en-us/cmudict-en-us.dict").Select(l => l.Split(' ', StringSplitOptions.RemoveEmptyEntries))
            .Where(f => f.Length > 1 && !f[0].Contains('(')).GroupBy(f => f[0]).ToDictionary(g => g.Key, g => g.First()[1..]);
        return words.Split(' ', StringSplitOptions.RemoveEmptyEntries).SelectMany(w => pronunciations.GetValueOrDefault(w, Array.Empty<string>())).ToArray();
    }

    // 2 x longest common subsequence / total length: 1 for the same phones, 0 for none in common.
    static double Fit(string[] a, string[] b)
    {
        var l = new int[a.Length + 1, b.Length + 1];
        for (int i = 1; i <= a.Length; i++)
            for (int j = 1; j <= b.Length; j++)
                l[i, j] = a[i - 1] == b[j - 1] ? l[i - 1, j - 1] + 1 : Math.Max(l[i - 1, j], l[i, j - 1]);
        return a.Length + b.Length == 0 ? 0 : 2.0 * l[a.Length, b.Length] / (a.Length + b.Length);
    }

    // An SRGS grammar as the client writes it: its top alternatives, each with a regex over the recognized words, and the
    // whole grammar in JSGF for the recognizer. Alternatives with words the recognizer does not know are left out.
    public class Grammar
    {
        public record Item(string Text, string Slot, Regex Pattern, bool Literal);
        public List<Item> Items = new();
        public string Jsgf;

        public static Grammar Parse(string xml)
        {
            var doc = XDocument.Load(XmlReader.Create(new StringReader(xml), new XmlReaderSettings { DtdProcessing = DtdProcessing.Ignore, XmlResolver = null }));
            var ns = doc.Root.Name.Namespace;
            var rules = doc.Root.Elements(ns + "rule").ToDictionary(r => (string)r.Attribute("id"));
            var top = rules[(string)doc.Root.Attribute("root")];
            // ROOT may only wrap a reference to the rule holding the alternatives.
            while (top.Element(ns + "one-of") == null && top.Descendants(ns + "ruleref").FirstOrDefault() is { } rr && rules.TryGetValue(((string)rr.Attribute("uri")).TrimStart('#'), out var next))
                top = next;
            var g = new Grammar();
            var jsgf = new Dictionary<string, string>();
            string Rule(string id, int depth)
            {
                if (jsgf.TryGetValue(id, out var done)) return done == null ? null : $"<{Id(id)}>";
                jsgf[id] = null;
                var body = rules.TryGetValue(id, out var r) && depth < 10 ? Expand(r, depth) : null;
                jsgf[id] = body;
                return body == null ? null : $"<{Id(id)}>";
            }
            string Expand(XElement e, int depth)
            {
                var parts = new List<string>();
                foreach (var n in e.Nodes())
                {
                    string p = null;
                    if (n is XText t) { var w = Recognizer.Words(t.Value); if (w == "") continue; p = w.Split(' ').All(Recognizer.Known) ? w : null; }
                    else if (n is XElement x && x.Name == ns + "tag") continue;
                    else if (n is XElement o && o.Name == ns + "one-of")
                    {
                        var alts = o.Elements(ns + "item").Select(i => Expand(i, depth)).Where(a => a != null).ToList();
                        p = alts.Count == 0 ? null : "(" + string.Join(" | ", alts) + ")";
                    }
                    else if (n is XElement i && i.Name == ns + "item")
                    {
                        var inner = Expand(i, depth);
                        var rep = (string)i.Attribute("repeat") ?? "";
                        p = inner == null ? (rep.StartsWith("0") ? "" : null) : rep == "" || rep == "1" ? "(" + inner + ")" : rep.StartsWith("0") ? "[" + inner + "]" : "(" + inner + ")+";
                        if (p == "") continue;
                    }
                    else if (n is XElement rf && rf.Name == ns + "ruleref") p = Rule(((string)rf.Attribute("uri") ?? "").TrimStart('#'), depth + 1);
                    else continue;
                    if (p == null) return null;
                    parts.Add(p);
                }
                return parts.Count == 0 ? "<NULL>" : string.Join(" ", parts);
            }
            var alternatives = new List<string>();
            foreach (var item in top.Element(ns + "one-of")?.Elements(ns + "item") ?? Enumerable.Empty<XElement>())
            {
                var exp = Expand(item, 0);
                if (exp == null) continue;
                alternatives.Add(exp);
                var tags = string.Concat(item.Descendants(ns + "tag").Select(t => t.Value));
                var slot = tags.Contains("itg") ? "itg" : item.Descendants(ns + "ruleref").Any() || tags.Contains("cmd") ? "cmd" : "SWI_literal";
                var text = string.Join(" ", item.DescendantNodes().OfType<XText>().Where(t => t.Parent.Name != ns + "tag").Select(t => t.Value.Trim()).Where(t => t != ""));
                g.Items.Add(new Item(text, slot, new Regex("^" + ToRegex(exp, jsgf) + "$"), slot == "SWI_literal" && Regex.IsMatch(exp, @"^\(?[^()\[\]|<>+]+\)?$")));
            }
            if (alternatives.Count > 0)
                g.Jsgf = "#JSGF V1.0;\ngrammar items;\npublic <items> = " + string.Join(" | ", alternatives.Select(a => "(" + a + ")")) + ";\n"
                    + string.Concat(jsgf.Where(r => r.Value != null).Select(r => $"<{Id(r.Key)}> = {r.Value};\n"));
            return g;
        }

        static string Id(string ruleId) => Regex.Replace(ruleId, "[^A-Za-z0-9_]", "_");

        // The JSGF expansion as a regex over "word word ... " (every word followed by a space).
        static string ToRegex(string exp, Dictionary<string, string> rules, int depth = 0)
        {
            var sb = new System.Text.StringBuilder();
            foreach (Match t in Regex.Matches(exp, @"<[^>]+>|[()\[\]|+]|[^\s()\[\]|+<>]+"))
            {
                var s = t.Value;
                if (s == "<NULL>") continue;
                if (s.StartsWith("<"))
                {
                    var id = rules.Keys.FirstOrDefault(k => "<" + Id(k) + ">" == s);
                    sb.Append(depth < 10 && id != null ? "(?:" + ToRegex(rules[id], rules, depth + 1) + ")" : "(?!)");
                }
                else sb.Append(s switch { "(" => "(?:", ")" => ")", "[" => "(?:", "]" => ")?", "|" => "|", "+" => "+", _ => Regex.Escape(s) + " " });
            }
            return sb.ToString();
        }
    }
}
