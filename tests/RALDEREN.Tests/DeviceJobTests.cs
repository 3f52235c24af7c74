/*
 * Exercises clsRaldeRen against audio devices configured through AUDIODEVICES_* environment
 * variables. Mic makes one flite sentence, points the microphone input at it and playback at
 * play.wav in a fresh folder. The tests then select devices by name and index, change the
 * machine's default endpoints, set volumes and mute, and play the keep-alive tone. Both the
 * variables and the default endpoints are process-wide. So the class runs in a serial collection:
 * each instance re-creates its folder when constructed and restores the default input and output
 * when disposed.
 */
using System;
using System.IO;
using System.Threading;
using NAudio.Wave;
using Xunit;

namespace RALDEREN.Tests
{
    /// <summary>The stand-in devices read AUDIODEVICES_* process-wide: tests that use them run one at a time.</summary>
    [CollectionDefinition("AudioDevices", DisableParallelization = true)]
    public class AudioDevicesCollection { }

    /// <summary>Speech from flite, the stand-in microphone playing it, and a folder per test.</summary>
    public static class Mic
    {
        /// <summary>
        /// Path of the converted 16 kHz sentence, cached after the first call so flite and sox run
        /// once per test process.
        /// </summary>
        private static string s_strSpeech;

        /// <summary>About 4 s of speech, 16 kHz 16-bit mono.</summary>
        public static string Speech()
        {
            if (s_strSpeech != null) return s_strSpeech;
            Directory.CreateDirectory(Audio.Dir);
            string raw = Path.Combine(Audio.Dir, "mic_flite.wav");
            string wav = Path.Combine(Audio.Dir, "mic_speech.wav");
            // flite writes the sentence at its own rate; sox then resamples it to 16000 Hz, one
            // channel, 16 bits.
            Audio.Run("flite", "-voice rms -t \"Please dictate the next field of the report. The patient is well.\" -o \"" + raw + "\"");
            Audio.Run("sox", "\"" + raw + "\" -r 16000 -c 1 -b 16 \"" + wav + "\"");
            return s_strSpeech = wav;
        }

        /// <summary>A fresh folder for dictations; the microphone plays the speech, playback goes to play.wav there.</summary>
        public static string Folder(string name)
        {
            // A folder left from an earlier test of the same name is deleted with its contents, so
            // a play.wav read later can only come from the current test.
            string dir = Path.Combine(Audio.Dir, "dev_" + name);
            if (Directory.Exists(dir)) Directory.Delete(dir, true);
            Directory.CreateDirectory(dir);
            // Input gets the cached speech path and output a play.wav inside this folder; FAST is
            // set to 1 here, and only the tone test clears it.
            Environment.SetEnvironmentVariable("AUDIODEVICES_INPUT_WAV", Speech());
            Environment.SetEnvironmentVariable("AUDIODEVICES_OUTPUT_WAV", Path.Combine(dir, "play.wav"));
            Environment.SetEnvironmentVariable("AUDIODEVICES_FAST", "1");
            // Dictations are written under the same folder.
            Globals.strStandardModeDictationPath = dir;
            return dir;
        }

        /// <summary>
        /// Reads the data chunk as 16-bit little-endian samples: n bytes read give n/2 shorts, so
        /// an odd trailing byte is dropped.
        /// </summary>
        public static short[] Samples(string wav)
        {
            using (WaveFileReader r = new WaveFileReader(wav))
            {
                byte[] data = new byte[r.Length];
                int n = r.Read(data, 0, data.Length);
                short[] s = new short[n / 2];
                Buffer.BlockCopy(data, 0, s, 0, s.Length * 2);
                return s;
            }
        }

        /// <summary>How far a's samples are from b's at position at (the offset where they correlate best), or int.MinValue.</summary>
        public static int Offset(short[] a, short[] b, int at = 8000, int len = 800)
        {
            // best stays int.MinValue unless some shift correlates above 0.95; bestCorr starts at
            // that threshold, so it also serves as the minimum match.
            int best = int.MinValue;
            double bestCorr = 0.95;
            // The reference window b[at..at+len) must fit inside b; with the defaults b needs at
            // least 8800 samples, or the result is int.MinValue.
            if (at + len > b.Length) return best;
            double bb = 0;
            // Energy of the reference window, computed once because only a's window moves.
            for (int i = 0; i < len; i++) bb += (double)b[at + i] * b[at + i];
            // off makes a's window start at every position from 0 to a.Length-len; with at=8000
            // and a 20000-sample a, off runs from -8000 to 11200. A result of 1600 means b's
            // window appears 1600 samples later in a, 0.1 s at 16 kHz.
            for (int off = -at; off <= a.Length - at - len; off++)
            {
                double ab = 0, aa = 0;
                for (int i = 0; i < len; i++)
                {
                    ab += (double)a[at + off + i] * b[at + i];
                    aa += (double)a[at + off + i] * a[at + off + i];
                }
                // Normalized cross-correlation is 1 for the same shape at any gain. A later shift
                // replaces the best only when strictly higher, and zero-energy windows are skipped
                // so there is no division by zero.
                if (aa > 0 && bb > 0 && ab / Math.Sqrt(aa * bb) > bestCorr) { bestCorr = ab / Math.Sqrt(aa * bb); best = off; }
            }
            return best;
        }

        /// <summary>
        /// Polls done every 50 ms until it is true or ms milliseconds pass (10000 gives at most 200
        /// checks). On timeout it just returns, leaving the caller's assertions to fail.
        /// </summary>
        public static void WaitFor(Func<bool> done, int ms = 10000)
        {
            for (int t = 0; t < ms && !done(); t += 50) Thread.Sleep(50);
        }
    }

    /// <summary>Device list and selection, default device, volumes, mute and the microphone.</summary>
    [Collection("AudioDevices")]
    public class DeviceJobTests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so each test gets its own clsRaldeRen and
        /// shares only the process-wide logger.
        /// </summary>
        private readonly clsRaldeRen m_audio = new clsRaldeRen(Audio.Logger);

        public DeviceJobTests()
        {
            // Runs before every test: a fresh dictation folder and the environment variables set
            // again, including FAST=1.
            Mic.Folder("devices");
        }

        public void Dispose()
        {
            // Put the stand-in defaults back for the next test.
            foreach (RALDEREN.Policy.ERole role in Enum.GetValues(typeof(RALDEREN.Policy.ERole)))
            {
                // For every role the default capture endpoint goes back to the id ending 01 and
                // the render endpoint to the id ending 03, which later assertions identify as the
                // plain microphone and speakers. Without this, a test that changed defaults would
                // leave the next one starting on the headset.
                new RALDEREN.Policy.PolicyConfigClient().SetDefaultEndpoint("{0.0.1.00000000}.{5a1d0c01-0000-4000-8000-000000000001}", role);
                new RALDEREN.Policy.PolicyConfigClient().SetDefaultEndpoint("{0.0.0.00000000}.{5a1d0c01-0000-4000-8000-000000000003}", role);
            }
            m_audio.Dispose();
        }

        [Fact]
        public void Device_Names_Are_Cleaned_Of_Their_Number_And_Kind()
        {
            // CleanDeviceName drops an enumeration prefix such as "2- " inside the parentheses,
            // and leaves a name without one unchanged.
            Assert.Equal("Headset Microphone (Sennheiser Stand-in Headset)", m_audio.CleanDeviceName("Headset Microphone (2- Sennheiser Stand-in Headset)"));
            Assert.Equal("Microphone (Stand-in Audio)", m_audio.CleanDeviceName("Microphone (Stand-in Audio)"));
            Assert.Equal("Headset Earphone (Sennheiser Stand-in Headset)", m_audio.CleanFullDeviceName("Headset Earphone (2- Sennheiser Stand-in Headset)"));
            // CleanFullDeviceName also removes "(Default)" but keeps the space before it, hence
            // the trailing space.
            Assert.Equal("Speakers ", m_audio.CleanFullDeviceName("Speakers (Default)"));
            // CleanDeviceNameForSaving keeps only the contents of the first parentheses, with the
            // prefix removed, and ignores a later "(Default)".
            Assert.Equal("Sennheiser Stand-in Headset", m_audio.CleanDeviceNameForSaving("Headset Microphone (2- Sennheiser Stand-in Headset)"));
            Assert.Equal("Stand-in Audio", m_audio.CleanDeviceNameForSaving("Speakers (Stand-in Audio) (Default)"));
        }

        [Fact]
        public void Input_Devices_Are_Listed_And_Selected_By_Name_And_Index()
        {
            // Devices must be loaded before any selection; the default recording device is
            // reported in its saving form.
            Assert.True(m_audio.LoadAudioDevices());
            Assert.Equal("Stand-in Audio", m_audio.GetCleanedRecordingDevice());       // the default
            // Selection by name uses the cleaned name; an unknown or empty name returns false.
            Assert.True(m_audio.GetInputDevice("Headset Microphone (Sennheiser Stand-in Headset)"));
            Assert.Equal("Sennheiser Stand-in Headset", m_audio.GetCleanedRecordingDevice());
            Assert.False(m_audio.GetInputDevice("No Such Microphone"));
            Assert.False(m_audio.GetInputDevice(""));

            // By index the selection also becomes the machine's default input.
            Assert.True(m_audio.GetInputDevice(1));
            Assert.Equal("Sennheiser Stand-in Headset", m_audio.GetCleanedRecordingDevice());
            // Index 1 maps to the endpoint id ending 02 and index 0 to the one ending 01; an index
            // past the end returns false.
            Assert.Equal("{5a1d0c01-0000-4000-8000-000000000002}", m_audio.GetInputDeviceGUID());
            Assert.True(m_audio.GetInputDevice(0));
            Assert.Equal("{5a1d0c01-0000-4000-8000-000000000001}", m_audio.GetInputDeviceGUID());
            Assert.False(m_audio.GetInputDevice(7));

            // Reset goes back to the machine default, which the index-0 call above had made the
            // plain microphone.
            m_audio.ResetInputDevice();
            Assert.Equal("Stand-in Audio", m_audio.GetCleanedRecordingDevice());
        }

        [Fact]
        public void Playback_Devices_Are_Selected_In_Each_Form()
        {
            m_audio.LoadAudioDevices();
            // With nothing selected, the no-argument GetPlaybackDevice reports the default
            // speakers.
            Assert.Equal("Speakers (Stand-in Audio)", m_audio.GetPlaybackDevice());
            Assert.True(m_audio.GetPlaybackDevice("Headset Earphone (Sennheiser Stand-in Headset)"));
            Assert.Equal("Headset Earphone (Sennheiser Stand-in Headset)", m_audio.GetPlaybackDevice());
            // Full and plain names agree because this name has no prefix or "(Default)"; the
            // cleaned form keeps only the parenthesized part.
            Assert.Equal("Headset Earphone (Sennheiser Stand-in Headset)", m_audio.GetFullPlaybackDevice());
            Assert.Equal("Sennheiser Stand-in Headset", m_audio.GetCleanedPlaybackDevice());
            Assert.Equal(1, m_audio.GetSelectedPlaybackDeviceIndex());
            Assert.True(m_audio.GetPlaybackDevice(0));
            Assert.Equal("Speakers (Stand-in Audio)", m_audio.GetPlaybackDevice());
            Assert.Equal(0, m_audio.GetSelectedPlaybackDeviceIndex());
            // Index 9 and an empty name are both rejected.
            Assert.False(m_audio.GetPlaybackDevice(9));
            Assert.False(m_audio.GetPlaybackDevice(""));
            // The output that goes with the default microphone: the speakers of the same card.
            Assert.Equal(0, m_audio.GetMatchingPlaybackDevice());
        }

        [Fact]
        public void Default_Devices_Are_Changed()
        {
            m_audio.LoadAudioDevices();
            // The switch is confirmed through NAudio's default capture endpoint, whose id then
            // ends in 02.
            Assert.True(m_audio.ChangeDefaultInputDevice(1));
            Assert.False(m_audio.ChangeDefaultInputDevice(1));      // already the default
            Assert.EndsWith("000000000002}", NAudio.CoreAudioApi.WasapiCapture.GetDefaultCaptureDevice().ID);
            Assert.Equal(1, m_audio.GetMatchingPlaybackDevice());   // the headset's earphone goes with its microphone

            // Changing the default output also changes what GetCleanedPlaybackDevice reports, with
            // no separate selection.
            Assert.True(m_audio.ChangeDefaultOutputDevice(1));
            Assert.EndsWith("000000000004}", WasapiOut.GetDefaultAudioEndpoint().ID);
            Assert.Equal("Sennheiser Stand-in Headset", m_audio.GetCleanedPlaybackDevice());

            // These setters take full device names instead of indexes.
            Assert.True(m_audio.SetDefaultInputDevice("Microphone (Stand-in Audio)"));
            Assert.EndsWith("000000000001}", NAudio.CoreAudioApi.WasapiCapture.GetDefaultCaptureDevice().ID);
            Assert.True(m_audio.SetDefaultPlaybackDevice("Speakers (Stand-in Audio)"));
            Assert.EndsWith("000000000003}", WasapiOut.GetDefaultAudioEndpoint().ID);
        }

        [Fact]
        public void A_Changed_Usb_Device_Is_Noticed_Only_For_Its_Own_Kind()
        {
            m_audio.LoadAudioDevices();
            // The stand-in speakers and microphone are of no known kind: nothing to remediate.
            Assert.False(m_audio.CheckChangedDevice("PowerMic III"));
            Assert.False(m_audio.CheckChangedDevice("Sennheiser SC 660"));

            // With the headset made the default input and output, a change of its kind is noticed:
            // first the input is let go, then the output.
            Assert.True(m_audio.SetDefaultInputDevice("Headset Microphone (2- Sennheiser Stand-in Headset)"));
            // Output index 1 is the headset earphone, so both headset endpoints are now the
            // defaults.
            Assert.True(m_audio.ChangeDefaultOutputDevice(1));
            // A kind other than the headset's is still ignored while the headset is the default.
            Assert.False(m_audio.CheckChangedDevice("PowerMic III"));
            // The headset kind reports true twice, once per let-go step, then false once both
            // endpoints are handled.
            Assert.True(m_audio.CheckChangedDevice("Sennheiser SC 660"));
            Assert.True(m_audio.CheckChangedDevice("Sennheiser SC 660"));
            Assert.False(m_audio.CheckChangedDevice("Sennheiser SC 660"));
        }

        [Fact]
        public void Keep_Alive_Tone_Plays_On_The_Headset_Until_Stopped()
        {
            // Own folder, so play.wav holds only this test's tone.
            string dir = Mic.Folder("headset_tone");
            Environment.SetEnvironmentVariable("AUDIODEVICES_FAST", null);   // real-time pace: the tone never ends
            // The headset microphone (id ending 02) becomes the default for all roles before the
            // tone device is chosen.
            foreach (RALDEREN.Policy.ERole role in Enum.GetValues(typeof(RALDEREN.Policy.ERole)))
                new RALDEREN.Policy.PolicyConfigClient().SetDefaultEndpoint("{0.0.1.00000000}.{5a1d0c01-0000-4000-8000-000000000002}", role);
            Assert.Equal(1, m_audio.GetMatchingPlaybackDevice());   // the headset's earphone

            // Clearing the remembered device makes StartPinkNoise pick the headset from the
            // current default; starting the tone also turns on keep-alive and boost at level 4.5.
            m_audio.ResetPinkNoiseDevice();
            m_audio.StartPinkNoise();
            Assert.True(m_audio.KeepMicAlive && m_audio.MicBoost);
            Assert.Equal(4.5f, m_audio.BoostLevel);
            // About 0.7 s of tone at real-time pace before stopping.
            Thread.Sleep(700);
            m_audio.StopPinkNoise();

            // Pink noise far below hearing, but not silence.
            float[] tone = null;
            // play.wav may still be open or incomplete. Floats then returns an empty array and
            // WaitFor retries for up to 10 s; the lambda keeps the last read in tone.
            Mic.WaitFor(() => (tone = Floats(Path.Combine(dir, "play.wav"))).Length > 0);
            // The floor is 44100/4 = 11025 samples.
            Assert.True(tone.Length >= 44100 / 4, "samples: " + tone.Length);
            float max = 0;
            foreach (float f in tone) max = Math.Max(max, Math.Abs(f));
            // The peak absolute sample must be at least 1e-9 (not silence) and at most 1e-5.
            Assert.InRange(max, 1e-9f, 1e-5f);

            // The headset name is kept until reset, so the tone follows the old default until then.
            m_audio.ResetBoostKeepAlive();
            Assert.False(m_audio.KeepMicAlive || m_audio.MicBoost);
            foreach (RALDEREN.Policy.ERole role in Enum.GetValues(typeof(RALDEREN.Policy.ERole)))
                new RALDEREN.Policy.PolicyConfigClient().SetDefaultEndpoint("{0.0.1.00000000}.{5a1d0c01-0000-4000-8000-000000000001}", role);
            // The default is now the plain microphone, yet StartPinkNoise still uses the
            // remembered headset and turns keep-alive on.
            m_audio.StartPinkNoise();
            Assert.True(m_audio.KeepMicAlive);
            m_audio.StopPinkNoise();
            // After the reset the plain microphone is chosen, and keep-alive stays off.
            m_audio.ResetPinkNoiseDevice();
            m_audio.StartPinkNoise();
            Assert.False(m_audio.KeepMicAlive);
        }

        /// <summary>
        /// Reads play.wav as 32-bit IEEE float samples, n bytes giving n/4 floats. The encoding is
        /// asserted so a wrong format fails instead of being misread.
        /// </summary>
        private static float[] Floats(string wav)
        {
            try
            {
                using (WaveFileReader r = new WaveFileReader(wav))
                {
                    Assert.Equal(WaveFormatEncoding.IeeeFloat, r.WaveFormat.Encoding);
                    byte[] data = new byte[r.Length];
                    int n = r.Read(data, 0, data.Length);
                    float[] f = new float[n / 4];
                    Buffer.BlockCopy(data, 0, f, 0, f.Length * 4);
                    return f;
                }
            }
            catch (Exception e) when (e is IOException || e is FormatException) { return new float[0]; }   // still being written
        }

        [Fact]
        public void Input_Level_Speaker_Volume_And_Mute_Read_Back()
        {
            m_audio.LoadAudioDevices();
            // Input level and speaker volume are percentages that read back exactly;
            // PlaybackVolume is the same value scaled to 0..1, so 63 gives 0.63.
            Assert.True(m_audio.SetInputLevel(42));
            Assert.Equal(42, m_audio.InputMasterVolume());
            Assert.True(m_audio.SetSpeakerVolume(63));
            Assert.Equal(63, m_audio.OutputMasterVolume());
            Assert.Equal(0.63f, m_audio.PlaybackVolume, 2);
            // Mute is checked on the machine's default render endpoint through NAudio, not through
            // clsRaldeRen.
            Assert.True(m_audio.SetSpeakerMute(true));
            Assert.True(WasapiOut.GetDefaultAudioEndpoint().AudioEndpointVolume.Mute);
            Assert.True(m_audio.SetSpeakerMute(false));
            Assert.False(WasapiOut.GetDefaultAudioEndpoint().AudioEndpointVolume.Mute);
        }
    }
}
