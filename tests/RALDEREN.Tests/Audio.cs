using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;

// Recordings run at real-time pace and are measured against the clock: the tests run one at a time.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace RALDEREN.Tests
{
    /// <summary>Speech made with espeak-ng, files read back with ffprobe, and one real logger.</summary>
    public static class Audio
    {
        public static readonly string Dir = Path.Combine(Path.GetTempPath(), "RALDEREN.Tests-" + Process.GetCurrentProcess().Id);
        public static readonly MXLOGGING.clsLogging Logger = new MXLOGGING.clsLogging(Dir);

        /// <summary>A short sentence as a WAV file: 16-bit mono at the given rate (and format, e.g. pcm_mulaw).</summary>
        public static string Speech(string name, int rate, string codec = "pcm_s16le")
        {
            string raw = Path.Combine(Dir, name + "_speech.wav");
            string wav = Path.Combine(Dir, name + ".wav");
            Run("espeak-ng", "-w \"" + raw + "\" \"Please dictate the next field of the report.\"");
            Run("ffmpeg", "-nostdin -y -loglevel error -i \"" + raw + "\" -ar " + rate + " -ac 1 -c:a " + codec + " \"" + wav + "\"");
            return wav;
        }

        public static double Duration(string file)
        {
            return double.Parse(Run("ffprobe", "-v error -show_entries format=duration -of csv=p=0 \"" + file + "\""), CultureInfo.InvariantCulture);
        }

        /// <summary>codec name and sample rate of the first audio stream, e.g. "vorbis,16000".</summary>
        public static string Stream(string file)
        {
            return Run("ffprobe", "-v error -select_streams a:0 -show_entries stream=codec_name,sample_rate -of csv=p=0 \"" + file + "\"");
        }

        public static string Run(string program, string arguments)
        {
            ProcessStartInfo psi = new ProcessStartInfo(program, arguments) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardInput = true };
            using (Process p = Process.Start(psi))
            {
                string output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                return output.Trim();
            }
        }
    }
}
