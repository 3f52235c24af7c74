// Stand-in for the dictation service's speech recognizer: decodes audio with ffmpeg and hands it to pocketsphinx (Debian packages).
using System.Diagnostics;
using System.Globalization;
using System.Text;

public record RecognizedWord(string Word, double Start, double End, double Confidence);

public class Utterance
{
    public List<RecognizedWord> Words = new();
    public double Start, End;
    public string Text => string.Join(" ", Words.Select(w => w.Word));
}

public static class Recognizer
{
    const string Model = "/usr/share/pocketsphinx/model/en-us";
    static Dictionary<string, int> dictionary;

    // Decodes audio of the given format ("ogg", "webm", "wav", "ulaw", "pcm"; anything else is probed) to 16 kHz mono
    // 16-bit PCM. Returns null when ffmpeg finds no audio in it (refused or, for a stream still arriving, too short yet).
    public static byte[] ToPcm(byte[] audio, string format)
    {
        if (audio == null || audio.Length == 0) return null;
        var input = Path.GetTempFileName();
        try
        {
            File.WriteAllBytes(input, audio);
            var raw = format == "ulaw" ? "-f mulaw -ar 8000 -ac 1 " : format == "pcm" ? "-f s16le -ar 16000 -ac 1 " : "";
            var pcm = Run("ffmpeg", $"-nostdin -loglevel quiet {raw}-i {input} -ar 16000 -ac 1 -f s16le -acodec pcm_s16le pipe:1", out _);
            return pcm.Length > 0 ? pcm : null;
        }
        finally { File.Delete(input); }
    }

    public static double Seconds(byte[] pcm) => pcm == null ? 0 : pcm.Length / 32000.0;

    // Dictation: pocketsphinx with its US English language model; one Utterance per stretch of speech it finds.
    public static List<Utterance> Recognize(byte[] pcm) => Decode(pcm, "");

    // Phonetic transcription (pocketsphinx phone loop), e.g. "HH AH L OW".
    public static string Phones(byte[] pcm)
    {
        var text = string.Join(" ", Decode(pcm, $"-allphone {Model}/en-us-phone.lm.bin -backtrace yes -lw 2.0 -beam 1e-20 -pbeam 1e-20")
            .SelectMany(u => u.Words).Select(w => w.Word).Where(w => w != "SIL"));
        return text;
    }

    // Grammar-constrained recognition against a JSGF grammar: the words said, or null when nothing fits.
    public static Utterance GrammarDecode(byte[] pcm, string jsgf)
    {
        if (pcm == null || string.IsNullOrEmpty(jsgf)) return null;
        var gram = Path.GetTempFileName();
        try
        {
            File.WriteAllText(gram, jsgf);
            var hit = Decode(pcm, $"-jsgf {gram}").Where(u => u.Words.Count > 0).ToList();
            return hit.Count == 0 ? null : new Utterance { Words = hit.SelectMany(u => u.Words).ToList(), Start = hit[0].Start, End = hit[^1].End };
        }
        finally { File.Delete(gram); }
    }

    // Lower-case words only, as the recognizer spells them ("Open Chart!" -> "open chart").
    public static string Words(string text)
    {
        var sb = new StringBuilder();
        foreach (var ch in (text ?? "").ToLowerInvariant()) sb.Append(char.IsLetterOrDigit(ch) || ch == '\'' ? ch : ' ');
        return string.Join(" ", sb.ToString().Split(' ', StringSplitOptions.RemoveEmptyEntries));
    }

    public static bool Known(string word) => PhoneCount(word) > 0;

    // How many phones the recognizer's dictionary gives the word (0 if it does not know it).
    public static int PhoneCount(string word)
    {
        dictionary ??= File.ReadLines($"{Model}/cmudict-en-us.dict").Select(l => l.Split(' ', StringSplitOptions.RemoveEmptyEntries))
            .Where(f => f.Length > 1 && !f[0].Contains('(')).GroupBy(f => f[0]).ToDictionary(g => g.Key, g => g.First().Length - 1);
        return dictionary.TryGetValue(word, out var n) ? n : 0;
    }

    static List<Utterance> Decode(byte[] pcm, string options)
    {
        var list = new List<Utterance>();
        if (pcm == null || pcm.Length < 3200) return list;
        var wav = Path.GetTempFileName();
        try
        {
            File.WriteAllBytes(wav, pcm);
            var output = Encoding.UTF8.GetString(Run("pocketsphinx_continuous", $"-infile {wav} -time yes -logfn /dev/null {options}", out _));
            Utterance current = null;
            foreach (var line in output.Split('\n'))
            {
                var f = line.Trim().Split(' ', StringSplitOptions.RemoveEmptyEntries);
                if (f.Length != 4 || !double.TryParse(f[1], NumberStyles.Float, CultureInfo.InvariantCulture, out var start)
                    || !double.TryParse(f[2], NumberStyles.Float, CultureInfo.InvariantCulture, out var end)
                    || !double.TryParse(f[3], NumberStyles.Float, CultureInfo.InvariantCulture, out var conf)) continue;
                var word = f[0];
                if (word == "<s>") { current = new Utterance { Start = start }; list.Add(current); continue; }
                if (current == null) { current = new Utterance { Start = start }; list.Add(current); }
                current.End = end;
                if (word == "</s>") { current = null; continue; }
                if (word.StartsWith("<") || word.StartsWith("[") || word.StartsWith("+")) continue;
                var p = word.IndexOf('(');
                current.Words.Add(new RecognizedWord(p > 0 ? word.Substring(0, p) : word, start, end + 0.01, conf));
            }
        }
        finally { File.Delete(wav); }
        return list;
    }

    static byte[] Run(string file, string args, out int exitCode)
    {
        var psi = new ProcessStartInfo(file, args) { RedirectStandardOutput = true, RedirectStandardError = true, UseShellExecute = false };
        using var p = Process.Start(psi);
        var err = p.StandardError.ReadToEndAsync();
        var ms = new MemoryStream();
        p.StandardOutput.BaseStream.CopyTo(ms);
        p.WaitForExit();
        _ = err.Result;
        exitCode = p.ExitCode;
        return ms.ToArray();
    }
}
