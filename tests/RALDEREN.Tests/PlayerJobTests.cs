/*
 * Tests dictation playback and simple playback against the audio devices the test setup provides,
 * whose speaker output is written to play.wav in each test's folder so what was played can be
 * measured afterwards. xUnit creates a new instance for every test, so each test gets its own
 * clsRaldeRen and its own folder; Dispose releases the instance afterwards. The "AudioDevices"
 * collection keeps these tests from running in parallel with other tests of that collection, which
 * share the devices and the process environment variables some tests clear. Each test copies the
 * speech sample into the folder, opens or plays it, waits for playback to stop, and then checks
 * the lengths, positions, samples or levels it reads back.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using NAudio.Wave;
using Xunit;

namespace RALDEREN.Tests
{
    /// <summary>The dictation player and simple playback; the stand-in speakers write what they play to play.wav.</summary>
    [Collection("AudioDevices")]
    public class PlayerJobTests : IDisposable
    {
        private readonly clsRaldeRen m_audio = new clsRaldeRen(Audio.Logger);
        /// <summary>
        /// Every position reported by PositionChange during a test; the lock keeps additions from
        /// the event serialized.
        /// </summary>
        private readonly List<int> m_lstPositions = new List<int>();
        private string m_strDir;
        private string m_strPlayed;

        public PlayerJobTests()
        {
            m_strDir = Mic.Folder("player");
            m_strPlayed = Path.Combine(m_strDir, "play.wav");
            // Subscribed before the devices are loaded so that no position report from this
            // instance is missed.
            m_audio.PositionChange += (p, l) => { lock (m_lstPositions) m_lstPositions.Add(p); };
            m_audio.LoadAudioDevices();
        }

        public void Dispose()
        {
            m_audio.Dispose();
        }

        /// <summary>
        /// Copies the speech sample over any earlier file of the same name, so a test always starts
        /// from the unchanged sample.
        /// </summary>
        private string Copy(string name)
        {
            string file = Path.Combine(m_strDir, name);
            File.Copy(Mic.Speech(), file, true);
            return file;
        }

        /// <summary>
        /// Playback counts as over once the state leaves Playing; the extra 100 ms gives the output
        /// file time to be finished before it is measured.
        /// </summary>
        private void WaitPlayed()
        {
            Mic.WaitFor(() => m_audio.DeviceAudioState != Globals.AudioState.Playing);
            Thread.Sleep(100);
        }

        [Fact]
        public void Opened_Wav_Plays_From_The_Start_As_It_Was()
        {
            string wav = Copy("open.wav");
            double d = Audio.Duration(wav);
            m_audio.OpenFile(wav);
            // An opened dictation is positioned at its end, ready to go on recording.
            Assert.InRange(m_audio.Length, (int)(d * 1000) - 30, (int)(d * 1000) + 5);
            Assert.Equal(m_audio.Length, m_audio.Position);
            Assert.True(m_audio.Rewind(0));
            Assert.Equal(0, m_audio.Position);
            Assert.True(m_audio.Play());
            Assert.Equal(Globals.AudioState.Playing, m_audio.DeviceAudioState);
            WaitPlayed();
            Assert.Equal(Globals.AudioState.Stopped, m_audio.DeviceAudioState);
            // The output must last as long as the source, from 50 ms shorter to 10 ms longer.
            Assert.InRange(Audio.Duration(m_strPlayed), d - 0.05, d + 0.01);
            Assert.Contains(m_lstPositions, p => p > 0);

            // What was played is the file, sample for sample (as float), after the skipped start.
            short[] speech = Mic.Samples(wav);
            using (WaveFileReader r = new WaveFileReader(m_strPlayed))
            {
                // The whole output is read as floats and scaled by 32768 back to 16-bit values, so
                // that it can be compared with the source samples.
                float[] played = new float[r.SampleCount];
                ISampleProvider sp = r.ToSampleProvider();
                sp.Read(played, 0, played.Length);
                short[] pcm = played.Select(f => (short)Math.Round(f * 32768)).ToArray();
                // The output must match the file once it is shifted by between 200 and 300
                // samples.
                Assert.InRange(Mic.Offset(speech, pcm), 200, 300);
            }
            Assert.True(m_audio.ClosePlayer());
        }

        [Theory]
        [InlineData(".ogg")]
        [InlineData(".opus")]
        [InlineData(".webm")]
        [InlineData(".mp3")]
        public void Encoded_Dictations_Open_And_Play(string ext)
        {
            // OpenFile finds the decoded file by a pattern in which '.' is any letter: keep the extension's letters out of the name.
            string wav = Copy("encoded" + ext.Length + ".wav");
            double d = Audio.Duration(wav);
            string file = Path.ChangeExtension(wav, ext);
            if (ext == ".ogg") Assert.True(m_audio.EncodeOGGFile(wav));
            if (ext == ".opus") Assert.True(m_audio.EncodeOPUSFile(wav));
            if (ext == ".webm") Assert.True(m_audio.EncodeWebmFile(wav));
            // Unlike the other three encoders, the MP3 conversion returns the path it wrote, and
            // that path must sit beside the WAV with the new extension.
            if (ext == ".mp3") Assert.Equal(file, m_audio.ConvertWavetoMP3(wav));
            // The source WAV is deleted so that the check after OpenFile shows that opening the
            // encoded file decoded it again.
            File.Delete(wav);
            m_audio.OpenFile(file);
            Assert.True(File.Exists(wav));                          // decoded beside it
            // Encoding allows more drift than WAV does: from 0.1 s shorter to 0.2 s longer than
            // the source.
            Assert.InRange(m_audio.Length / 1000.0, d - 0.1, d + 0.2);
            Assert.True(m_audio.Rewind(0));
            m_audio.Play();
            WaitPlayed();
            Assert.InRange(Audio.Duration(m_strPlayed), d - 0.1, d + 0.2);
        }

        [Fact]
        public void Rewind_And_Fast_Forward_Move_By_Seconds()
        {
            string wav = Copy("wind.wav");
            m_audio.OpenFile(wav);
            // The file opens at its end, so every expected position below counts back from this
            // Length.
            int end = m_audio.Length;
            Assert.True(m_audio.Rewind(2));
            // Each step is checked to within 1 ms: end - 2000, then 500 ms further back, then
            // forward by 1000 ms and by 250 ms, ending at end - 1250.
            Assert.InRange(m_audio.Position, end - 2001, end - 1999);
            Assert.True(m_audio.Rewind(0.5));
            Assert.InRange(m_audio.Position, end - 2501, end - 2499);
            Assert.True(m_audio.FastForward(1));
            Assert.InRange(m_audio.Position, end - 1501, end - 1499);
            Assert.True(m_audio.FastForward(0.25));
            Assert.InRange(m_audio.Position, end - 1251, end - 1249);
            Assert.True(m_audio.FastForward(0));                    // to the end
            Assert.Equal(end, m_audio.Position);
            Assert.True(m_audio.FastForward(1));                    // already there
            Assert.Equal(Globals.AudioState.Stopped, m_audio.DeviceAudioState);
            // Rewinding by more than the position still moves to 0 but reports false.
            Assert.False(m_audio.Rewind(60));                       // past the start: stops at 0
            Assert.Equal(0, m_audio.Position);
            Assert.False(m_audio.Rewind(1));                        // already there
        }

        [Fact]
        public void Winding_Moves_Until_Stopped()
        {
            string wav = Copy("winding.wav");
            m_audio.OpenFile(wav);
            int end = m_audio.Length;
            Assert.True(m_audio.BeginRewind());
            Assert.Equal(Globals.AudioState.Winding, m_audio.DeviceAudioState);
            // Winding starts with a one-second step and adds another after 500 ms, so 700 ms of
            // winding moves the position back 2000 ms.
            Thread.Sleep(700);                                      // a second now, another after 500 ms
            Assert.True(m_audio.StopRewind());
            Assert.Equal(Globals.AudioState.Stopped, m_audio.DeviceAudioState);
            Assert.InRange(m_audio.Position, end - 2001, end - 1999);
            Assert.False(m_audio.StopRewind());

            Assert.True(m_audio.BeginFastForward());
            // 200 ms is shorter than the 500 ms between steps, so only the first one-second step
            // forward happens.
            Thread.Sleep(200);
            Assert.True(m_audio.StopFastForward());
            Assert.InRange(m_audio.Position, end - 1001, end - 999);
        }

        [Fact]
        public void Speed_And_Volume_Change_What_Is_Played()
        {
            string wav = Copy("speed.wav");
            double d = Audio.Duration(wav);
            // Speed and volume are set before the file is opened, and the test expects them to
            // apply to the playback that follows.
            m_audio.PlaybackSpeed = 2.0f;
            m_audio.PlaybackVolume = 0.5f;
            m_audio.OpenFile(wav);
            Assert.True(m_audio.Rewind(0));
            m_audio.Play();
            WaitPlayed();
            // At double speed the output should last half as long as the source, within 0.15 s.
            Assert.InRange(Audio.Duration(m_strPlayed), d / 2 - 0.15, d / 2 + 0.15);
            double rms = 0;
            using (WaveFileReader r = new WaveFileReader(m_strPlayed))
            {
                float[] buf = new float[r.SampleCount];
                int n = r.ToSampleProvider().Read(buf, 0, buf.Length);
                // Only the n samples the reader actually returned are averaged, giving the RMS of
                // the output on the float scale.
                rms = Math.Sqrt(buf.Take(n).Average(f => (double)f * f));
            }
            // The source RMS is divided by 32768 to put it on the same float scale as the output;
            // at volume 0.5 the output is expected at 0.4 to 0.65 times that value.
            double source = Math.Sqrt(Mic.Samples(wav).Average(s => (double)s * s)) / 32768;
            Assert.InRange(rms, source * 0.4, source * 0.65);
        }

        [Fact]
        public void Playing_Can_Be_Stopped_And_Resumed()
        {
            // Clearing the variable removes it from this process's environment for the rest of the
            // run, not only for this test.
            Environment.SetEnvironmentVariable("AUDIODEVICES_FAST", null);   // real-time pace
            string wav = Copy("pause.wav");
            m_audio.OpenFile(wav);
            m_audio.Rewind(0);
            m_audio.Play();
            Thread.Sleep(600);
            Assert.True(m_audio.StopPlaying());
            Thread.Sleep(200);                                      // a position tick already under way may still land
            int at = m_audio.Position;
            // After about 600 ms of playback the position should lie between 300 and 1200 ms.
            Assert.InRange(at, 300, 1200);
            Assert.NotEqual(Globals.AudioState.Playing, m_audio.DeviceAudioState);
            Thread.Sleep(300);
            // After 300 ms more, an unchanged position shows that playback stopped rather than
            // only reporting that it did.
            Assert.Equal(at, m_audio.Position);
            Assert.True(m_audio.Play());                            // resumes where it stopped
            Thread.Sleep(400);
            Assert.True(m_audio.Position > at);
            Assert.True(m_audio.ClosePlayer());
            Assert.NotEqual(Globals.AudioState.Playing, m_audio.DeviceAudioState);
        }

        [Fact]
        public void Simple_Playback_Of_A_File_And_A_Stream()
        {
            string wav = Copy("simple.wav");
            double d = Audio.Duration(wav);
            m_audio.PlayFile(wav);
            WaitPlayed();
            Assert.Equal(Globals.AudioState.Stopped, m_audio.DeviceAudioState);
            Assert.InRange(Audio.Duration(m_strPlayed), d - 0.05, d + 0.05);

            // A stream is raw 44.1 kHz 16-bit stereo.
            byte[] raw = new byte[44100 * 4];
            for (int n = 0; n < raw.Length / 4; n++)
            {
                // A sine of amplitude 8000 with a step of 0.05 radians; the same two bytes are
                // written into both channels of the frame.
                byte[] s = BitConverter.GetBytes((short)(8000 * Math.Sin(n * 0.05)));
                s.CopyTo(raw, n * 4);
                s.CopyTo(raw, n * 4 + 2);
            }
            m_audio.PlayStream(new MemoryStream(raw));
            WaitPlayed();
            Assert.InRange(Audio.Duration(m_strPlayed), 0.95, 1.05);

            // At real-time pace, stopping after 300 ms must leave an output of 0.2 to 1.0 s,
            // shorter than the whole file.
            Environment.SetEnvironmentVariable("AUDIODEVICES_FAST", null);
            m_audio.PlayFile(wav);
            Thread.Sleep(300);
            m_audio.StopPlayback();
            Thread.Sleep(300);
            Assert.NotEqual(Globals.AudioState.Playing, m_audio.DeviceAudioState);
            Assert.InRange(Audio.Duration(m_strPlayed), 0.2, 1.0);
        }

        [Fact]
        public void Command_Cues_Report_Their_Length()
        {
            foreach (Globals.CommandType c in Enum.GetValues(typeof(Globals.CommandType)))
            {
                // Every CommandType value is checked, so a new value needs a cue whose length lies
                // between 50 and 1000.
                Assert.InRange(m_audio.InsertAudioResource(c), 50, 1000);
            }
        }
    }
}
