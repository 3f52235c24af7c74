// The start of RALDEREN: records a dictation from the microphone, converts it and plays it back.
// Usage: RALDEREN.Example.exe <speech.wav> [seconds] [output folder]
// The stand-in microphone plays <speech.wav> (AUDIODEVICES_INPUT_WAV); playback is written to <output folder>/playback.wav.
using System;
using System.IO;
using System.Threading;

namespace RALDEREN.Example
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.WriteLine("usage: RALDEREN.Example.exe <speech.wav> [seconds] [output folder]");
                return 2;
            }
            int intSeconds = args.Length > 1 ? int.Parse(args[1]) : 3;
            string strDir = Path.GetFullPath(args.Length > 2 ? args[2] : "RALDEREN.Example.out");
            Directory.CreateDirectory(strDir);
            Environment.SetEnvironmentVariable("AUDIODEVICES_INPUT_WAV", Path.GetFullPath(args[0]));
            Environment.SetEnvironmentVariable("AUDIODEVICES_OUTPUT_WAV", Path.Combine(strDir, "playback.wav"));
            Globals.strStandardModeDictationPath = strDir;

            using (clsRaldeRen audio = new clsRaldeRen(new MXLOGGING.clsLogging(strDir)))
            {
                // Devices
                audio.LoadAudioDevices();
                audio.GetInputDevice("Microphone (Stand-in Audio)");
                audio.GetPlaybackDevice("Speakers (Stand-in Audio)");
                Console.WriteLine("microphone: " + audio.GetCleanedRecordingDevice() + ", speakers: " + audio.GetCleanedPlaybackDevice());
                audio.CreateWaveInDevice();

                // Record a standard dictation
                audio.InitializeNewRecording(Globals.DictationType.Standard, "dictation.wav");
                audio.StartDictation((int)Globals.DictationType.Standard);
                audio.StartRecording();
                Thread.Sleep(intSeconds * 1000);
                audio.StopRecording(true);
                string strWav = Path.Combine(strDir, "dictation.wav");
                Console.WriteLine("recorded: " + strWav + " (" + audio.Length + " ms)");

                // Convert: the stop wrote the Ogg Vorbis beside the dictation
                string strOgg = Path.ChangeExtension(strWav, ".ogg");
                audio.ConvertOGGtoOPUS(strOgg);
                audio.ConvertOGGtoWebm(strOgg);
                foreach (string strExt in new[] { ".ogg", ".opus", ".webm" })
                {
                    Console.WriteLine("converted: " + Path.ChangeExtension(strWav, strExt));
                }

                // Play it back: the file is loaded into the player, which starts at its end
                audio.ResetBufferData();
                audio.OpenFile(strWav);
                audio.Rewind(0);
                audio.Play();
                while (audio.DeviceAudioState == Globals.AudioState.Playing)
                {
                    Thread.Sleep(100);
                }
                audio.ClosePlayer();
                Console.WriteLine("played: " + Path.Combine(strDir, "playback.wav"));
            }
            return 0;
        }
    }
}
