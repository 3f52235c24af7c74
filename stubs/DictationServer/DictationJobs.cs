// Stand-in for the dictation service's dictation jobs: audio in, recognized text out (via Recognizer), kept in memory as the dictation history.
using System.Collections.Concurrent;
using System.Text.Json;

public record Marker(decimal audioStart, decimal audioLength, int textStart, int textLength, string text);

// A committed ("stable") piece of a dictation: the words of one utterance, with the commands found in it taken out.
public class Segment
{
    public string Text = "";            // begins with a space unless it is the first text of the dictation
    public int TextStart;               // offset of Text in the whole dictation text
    public List<RecognizedWord> Words = new();
    public List<(string Id, string Phrase, double Start, double Length)> Commands = new();
    public double End;                  // seconds of audio this segment covers
}

public class DictationJob
{
    public string Id, Kind, Topic = "", ExternalId = "", Metadata = "", Microphone = "", Pronunciation = "", ObserverUrl = "";
    public User User;
    public DateTimeOffset Submitted = DateTimeOffset.Now;
    public string Format = "ogg";
    public string AudioPath;            // audio read from the file store (batch, wireless) instead of posted to the job
    public bool UrlAudioComplete = true;
    public List<(string Id, string Phrase)> Commands = new();
    public readonly List<Segment> Stable = new();
    public string Pending = "";         // hypothesis for the speech not yet committed
    public bool AudioDone, Done;
    public string Error;                // set when the job failed (e.g. the audio was refused)
    public double AudioSeconds, Boundary;   // Boundary: the client asked for the text up to this second to be committed
    public string SubstitutedText, CorrectedText, CorrectionStatus = "new", CorrectionExternalId;
    readonly MemoryStream audio = new();
    double upTo;                        // audio whose words are committed (seconds)

    public string StableText { get { lock (this) return string.Concat(Stable.Select(s => s.Text)); } }
    public string Text { get { lock (this) { var s = string.Concat(Stable.Select(x => x.Text)); return Pending == "" ? s : s + (s == "" ? "" : " ") + Pending; } } }
    public int WordCount { get { lock (this) return Stable.Sum(s => s.Words.Count); } }
    // Committed text as real-time and fast dictation hand it out: with the account's substitutions (ListsApi.Substitute).
    public string Shown(Segment s) => Kind is "realtime" or "fast" ? ListsApi.Substitute(User, s.Text) : s.Text;
    public string ShownStableText { get { lock (this) return string.Concat(Stable.Select(Shown)); } }
    public string ShownText { get { lock (this) { var s = ShownStableText; return Pending == "" ? s : s + (s == "" ? "" : " ") + Pending; } } }

    public void AddAudio(byte[] data) { lock (audio) audio.Write(data, 0, data.Length); }
    public byte[] Audio()
    {
        if (AudioPath != null) return Store.FileAt(AudioPath)?.Data ?? Array.Empty<byte>();
        lock (audio) return audio.ToArray();
    }
    bool AudioComplete => AudioDone || (AudioPath != null && (UrlAudioComplete || DictationAudio.IsComplete(AudioPath)));

    public void Start() => Task.Run(Loop);

    // Re-recognizes the audio whenever more has arrived, commits the utterances that are over, and finishes once the
    // audio is complete.
    async Task Loop()
    {
        long seen = -1;
        while (!Done)
        {
            try
            {
                var complete = AudioComplete;
                var bytes = Audio();
                if (bytes.Length != seen || complete)
                {
                    seen = bytes.Length;
                    var pcm = Recognizer.ToPcm(bytes, Format);
                    if (complete && pcm == null && bytes.Length > 0) { Fail("the audio could not be decoded"); break; }
                    if (Pronunciation != "" && complete)
                    {
                        var phones = Recognizer.Phones(pcm);
                        lock (this) { Stable.Add(new Segment { Text = phones, End = Recognizer.Seconds(pcm) }); AudioSeconds = Recognizer.Seconds(pcm); }
                    }
                    else Apply(Recognizer.Recognize(pcm), Recognizer.Seconds(pcm), complete);
                    if (complete) { lock (this) Done = true; break; }
                }
            }
            catch (Exception e) { Console.WriteLine($"dictation {Id}: {e.Message}"); Fail(e.Message); break; }
            await Task.Delay(400);
        }
    }

    public void Fail(string why) { lock (this) { Error = why; Pending = ""; Done = true; } }

    void Apply(List<Utterance> utterances, double seconds, bool complete)
    {
        lock (this)
        {
            AudioSeconds = seconds;
            // An utterance is over once the audio runs on a second past it (or the audio is complete); a boundary the client
            // asked for, once the audio is past it, commits the words up to it at once, as a piece of their own also where the
            // same pass finds the utterance over. Words are committed by time, as each pass recognizes the whole audio again.
            var boundary = seconds > Boundary + 0.5 ? Boundary : 0;
            foreach (var u in utterances)
            {
                if (boundary > upTo && u.End > boundary) Commit(u, boundary);
                if (complete || u.End < seconds - 1.0 || u.End <= boundary) Commit(u);
                else break;
            }
            Pending = string.Join(" ", utterances.SelectMany(u => u.Words).Where(After).Select(w => w.Word));
        }
    }

    bool After(RecognizedWord w) => (w.Start + w.End) / 2 > upTo;

    void Commit(Utterance u, double until = double.MaxValue)
    {
        var words = u.Words.Where(w => After(w) && w.End <= until).ToList();
        var seg = new Segment { End = Math.Min(u.End, until) };
        if (words.Count > 0) upTo = words[^1].End;
        // Commands given by the client: their phrase spoken as a run of words becomes a command, not text.
        foreach (var (cid, phrase) in Commands)
        {
            var p = Recognizer.Words(phrase).Split(' ', StringSplitOptions.RemoveEmptyEntries);
            if (p.Length == 0) continue;
            for (int i = 0; i + p.Length <= words.Count; i++)
                if (p.Select((w, k) => words[i + k].Word == w).All(b => b))
                {
                    seg.Commands.Add((cid, phrase, words[i].Start, Math.Round(words[i + p.Length - 1].End - words[i].Start, 2)));
                    words.RemoveRange(i, p.Length);
                    i--;
                }
        }
        if (words.Count == 0 && seg.Commands.Count == 0) return;
        var before = string.Concat(Stable.Select(s => s.Text));
        seg.TextStart = before.Length;
        seg.Words = words;
        var text = string.Join(" ", words.Select(w => w.Word));
        seg.Text = text == "" ? "" : (before == "" ? "" : " ") + text;
        Stable.Add(seg);
    }

    // Word markers: audio start/length in seconds and the word's place in the whole text.
    public static List<Marker> Markers(Segment s)
    {
        var list = new List<Marker>();
        int pos = s.TextStart + (s.Text.StartsWith(" ") ? 1 : 0);
        foreach (var w in s.Words)
        {
            list.Add(new Marker(Math.Round((decimal)w.Start, 2), Math.Round((decimal)(w.End - w.Start), 2), pos, w.Word.Length, w.Word));
            pos += w.Word.Length + 1;
        }
        return list;
    }

    // The job as the dictation history lists it (all values strings).
    public Dictionary<string, string> Transaction()
    {
        var org = Store.OrgPath(User.Organization);
        string Level(string l) => org.FirstOrDefault(o => o.Level == l)?.Name ?? "";
        List<Marker> markers; lock (this) markers = Stable.SelectMany(Markers).ToList();
        var path = "/SCVmcServices/rest/transactions/" + Id;
        return new()
        {
            ["id"] = Id, ["submitTime"] = Submitted.ToString("yyyy-MM-dd'T'HH:mm:ss.fffzzz"), ["userName"] = User.Id, ["realUserName"] = User.Id,
            ["employeeId"] = "", ["group"] = Level("group"), ["division"] = Level("division"), ["company"] = Level("company"), ["reviewId"] = "",
            ["itemType"] = "dictation", ["audioUrl"] = path + "/audio", ["originalTextUrl"] = path + "/text", ["substitutedTextUrl"] = path + "/substitutedText",
            ["correctedTextUrl"] = CorrectedText == null ? "" : path + "/correctedText", ["status"] = CorrectionStatus,
            ["externalId"] = CorrectionExternalId ?? ExternalId,
            ["wordAudioMarkers"] = Kind == "batch" ? "[]" : JsonSerializer.Serialize(markers.Select(m => new[] { m.audioStart, m.audioLength })),
            ["wordTextMarkers"] = Kind == "batch" ? "[]" : JsonSerializer.Serialize(markers.Select(m => new[] { m.textStart, m.textLength })),
            ["metadata"] = Metadata ?? "", ["topic"] = Topic, ["audioLength"] = AudioSeconds.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture),
            ["wordCount"] = WordCount.ToString(),
        };
    }
}

public static class Dictations
{
    public static readonly ConcurrentDictionary<string, DictationJob> All = new();
    public static DictationJob Add(DictationJob j) { j.Id ??= Store.NextId().ToString(); All[j.Id] = j; j.Start(); return j; }
    public static DictationJob Get(string id) => id != null && All.TryGetValue(id, out var j) ? j : null;
}

// Audio kept in the file store (Store.Files) that can grow (raw-byte packages, a wireless microphone's stream).
public static class DictationAudio
{
    static readonly ConcurrentDictionary<string, bool> complete = new();
    public static string Add(string contentType, byte[] data, bool isComplete = true)
    {
        var path = Store.AddFile("/SCFileserver/audio", contentType, data);
        complete[path] = isComplete;
        return path;
    }
    public static void Append(string path, byte[] data)
    {
        lock (complete) { var f = Store.Files[path]; Store.Files[path] = f with { Data = f.Data.Concat(data).ToArray() }; }
    }
    public static void Complete(string path) => complete[path] = true;
    public static bool IsComplete(string path) => !complete.TryGetValue(Path(path), out var c) || c;
    public static string Path(string url) => Uri.TryCreate(url, UriKind.Absolute, out var u) ? u.AbsolutePath : url;
    public static string Format(string contentType) => (contentType ?? "").ToLowerInvariant() switch
    {
        var t when t.Contains("webm") => "webm",
        var t when t.Contains("wav") => "wav",
        var t when t.Contains("basic") || t.Contains("ulaw") || t.Contains("mulaw") => "ulaw",
        var t when t.Contains("l16") => "pcm",
        var t when t.Contains("ogg") => "ogg",
        _ => "",
    };
}
