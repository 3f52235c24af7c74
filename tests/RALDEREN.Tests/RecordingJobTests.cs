/*
 * Tests dictation recording end to end: each test opens the named input device through the shared
 * Open helper, records for a fixed time, and then reads back what was written to disk, handed out
 * in chunks, or kept in memory. The Record helper sets the order every recording needs:
 * InitializeNewRecording, optionally StartDictation, StartRecording, and StopRecording, followed
 * by a wait until the device leaves RequestedStop. Expected durations are derived from the
 * wall-clock time measured around recording, with byte rates of 32000 per second for 16 kHz 16-bit
 * PCM and 8000 per second for 8 kHz u-law. Other tests cover the remote encoded input, listening,
 * insert and delete editing, microphone tuning, silence reports, keep-alive handling and the
 * refusals of calls that do not fit the current state, with one test reading two private streams
 * by reflection.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using Xunit;

namespace RALDEREN.Tests
{
    /// <summary>Dictations recorded from the stand-in microphone, which plays flite speech; what is written is read back.</summary>
    [Collection("AudioDevices")]
    public class RecordingJobTests : IDisposable
    {
        private readonly clsRaldeRen m_audio = new clsRaldeRen(Audio.Logger);
        /// <summary>
        /// Every exception reported through ErrorCondition; the standard test requires none.
        /// </summary>
        private readonly List<Exception> m_lstErrors = new List<Exception>();
        private string m_strDir;

        public RecordingJobTests()
        {
            m_audio.ErrorCondition += e => m_lstErrors.Add(e);
        }

        public void Dispose()
        {
            m_audio.Dispose();
        }

        /// <summary>Selects the stand-in microphone and opens it; dictations go to a fresh folder.</summary>
        private void Open(string name)
        {
            // Each test records into its own folder, so files left by other tests do not affect
            // it.
            m_strDir = Mic.Folder(name);
            Assert.True(m_audio.LoadAudioDevices());
            // Devices must be loaded before the input can be picked by its exact name, and the
            // input must be picked before CreateWaveInDevice.
            Assert.True(m_audio.GetInputDevice("Microphone (Stand-in Audio)"));
            m_audio.CreateWaveInDevice();
        }

        /// <summary>Records for about ms milliseconds, calling during() every 250 ms; returns the seconds between start and stop.</summary>
        private double Record(Globals.DictationType type, string file, int ms, Action during = null, bool final = true, bool startDictation = true)
        {
            // InitializeNewRecording must come first: StartDictation without it throws, as the
            // states test shows.
            Assert.True(m_audio.InitializeNewRecording(type, file));
            if (startDictation) Assert.True(m_audio.StartDictation((int)type));
            Stopwatch sw = Stopwatch.StartNew();
            Assert.True(m_audio.StartRecording());
            // The loop only checks the time every 250 ms, so recording runs until the first
            // multiple of 250 ms at or past ms, for example 5500 ms when ms is 5300.
            while (sw.ElapsedMilliseconds < ms)
            {
                Thread.Sleep(250);
                during?.Invoke();
            }
            // The time is taken before StopRecording, so stopping and writing do not count towards
            // the expected duration.
            double d = sw.Elapsed.TotalSeconds;
            // final false leaves the dictation open, so later steps can rewind, insert or delete
            // before a final StopRecording(true).
            Assert.True(m_audio.StopRecording(final));
            // The device hands over its last buffer and reports stopped.
            Mic.WaitFor(() => m_audio.DeviceAudioState != Globals.AudioState.RequestedStop);
            return d;
        }

        private static string Save(string dir, string name, byte[] data)
        {
            string file = Path.Combine(dir, name);
            File.WriteAllBytes(file, data);
            return file;
        }

        [Fact]
        public void Standard_Dictation_Holds_The_Microphone_Audio_And_Its_Ogg()
        {
            Open("standard");
            int intPos = -1, intLen = -1;
            m_audio.PositionChange += (p, l) => { intPos = p; intLen = l; };
            int intLevel = 0, intEvents = 0;
            m_audio.MicLevelChange += l => intEvents++;
            double d = Record(Globals.DictationType.Standard, "standard.wav", 2000, () => intLevel = Math.Max(intLevel, m_audio.MicrophoneLevel));
            // The highest level sampled every 250 ms must reach at least 5.
            Assert.InRange(intLevel, 5, 100);
            Assert.True(intEvents >= 10);                          // every 100 ms
            string wav = Path.Combine(m_strDir, "standard.wav");
            // The WAV may be up to 0.3 s shorter than the measured time, because the device
            // delivers audio in buffers after recording starts.
            Assert.InRange(Audio.Duration(wav), d - 0.3, d + 0.05);
            // An offset of 0 means the recording begins exactly where the speech sample begins.
            Assert.Equal(0, Mic.Offset(Mic.Samples(Mic.Speech()), Mic.Samples(wav)));
            string ogg = Path.Combine(m_strDir, "standard.ogg");
            Assert.Equal("vorbis,16000", Audio.Stream(ogg));
            Assert.InRange(Audio.Duration(ogg), d - 0.3, d + 0.1);
            // The last reported length, in ms, must agree with the measured time as the WAV does.
            Assert.InRange(intLen, (int)(d * 1000) - 300, (int)(d * 1000) + 50);
            Assert.Equal(Globals.AudioState.Stopped, m_audio.DeviceAudioState);
            Assert.False(m_audio.InDictation);
            Assert.Empty(m_lstErrors);
        }

        [Fact]
        public void RealTime_Dictation_Hands_Out_Its_Ogg_In_Chunks()
        {
            Open("realtime");
            MemoryStream chunks = new MemoryStream();
            int intChunks = 0;
            // A real-time dictation is started by the recording itself (StartDictation(0) only marks the next job).
            double d = Record(Globals.DictationType.RealTime, "realtime.wav", 2000, () =>
            {
                byte[] b = m_audio.GetData(2000);
                // A chunk is either empty or exactly the 2000 bytes asked for; GetData(0) later
                // returns whatever remains, however short.
                if (b.Length > 0) { Assert.Equal(2000, b.Length); intChunks++; }
                chunks.Write(b, 0, b.Length);
            }, startDictation: false);
            byte[] rest = m_audio.GetData(0);
            chunks.Write(rest, 0, rest.Length);
            // Once the rest has been taken, nothing more is left to hand out.
            Assert.Empty(m_audio.GetData(2000));
            Assert.True(intChunks > 1);
            // Joined in order, the chunks must form a complete Ogg Vorbis stream at 16 kHz.
            string ogg = Save(m_strDir, "realtime_chunks.ogg", chunks.ToArray());
            Assert.Equal("vorbis,16000", Audio.Stream(ogg));
            // 0.1 s of silence leads and ends the stream.
            Assert.InRange(Audio.Duration(ogg), d - 0.2, d + 0.3);
        }

        [Fact]
        public void Shortcut_Dictation_Hands_Out_ULaw_And_Plays_Back()
        {
            Open("shortcut");
            MemoryStream ulaw = new MemoryStream();
            double d = Record(Globals.DictationType.Shortcut, "shortcut.wav", 1500, () =>
            {
                byte[] b = m_audio.GetShortcutData(2000);
                ulaw.Write(b, 0, b.Length);
            });
            byte[] rest = m_audio.GetShortcutData(0);
            ulaw.Write(rest, 0, rest.Length);
            // u-law at 8 kHz: one byte a sample.
            Assert.InRange(ulaw.Length / 8000.0, d - 0.3, d + 0.05);

            m_audio.PlayLastRecording();
            Mic.WaitFor(() => m_audio.DeviceAudioState != Globals.AudioState.Playing);
            // PlayLastRecording writes its output to play.wav in the test folder, which must last
            // as long as the recording.
            Assert.InRange(Audio.Duration(Path.Combine(m_strDir, "play.wav")), d - 0.3, d + 0.1);
        }

        [Theory]
        [InlineData("opus", "opus,48000")]
        [InlineData("webm", "opus,48000")]
        public void Expert_Dictation_Is_Kept_As_Opus(string kind, string stream)
        {
            Open("expert" + kind);
            // The two flags are set so that only one is true for each case.
            m_audio.UseOPUS = kind == "opus";
            m_audio.UseWebmAudio = kind == "webm";
            double d = Record(Globals.DictationType.Expert, "expert.wav", 1500);
            string file = Path.Combine(m_strDir, "expert." + kind);
            Assert.Equal(stream, Audio.Stream(file));
            // The in-memory data must be the exact bytes of the file that was written.
            Assert.Equal(File.ReadAllBytes(file), m_audio.GetOPUSAudioData());
            double wav = Audio.Duration(Path.Combine(m_strDir, "expert.wav"));
            Assert.InRange(wav, d - 0.5, d + 0.05);
            // The stop adds silence: 3200 bytes (0.1 s) to both, and 9600 bytes more (0.3 s at 16 kHz) to WebM.
            Assert.InRange(Audio.Duration(file) - wav, kind == "webm" ? 0.35 : 0.05, kind == "webm" ? 0.45 : 0.15);
        }

        [Fact]
        public void Expert_Dictation_Without_Opus_Is_Kept_As_Ogg_In_Memory()
        {
            Open("expertogg");
            MemoryStream chunks = new MemoryStream();
            double d = Record(Globals.DictationType.Expert, "expert.wav", 1500, () =>
            {
                byte[] b = m_audio.GetData(1000);
                chunks.Write(b, 0, b.Length);
            });
            Assert.True(chunks.Length > 0);
            string ogg = Save(m_strDir, "expert_memory.ogg", m_audio.GetOPUSAudioData());
            // The chunks handed out during recording must be the start of the complete in-memory
            // stream, byte for byte.
            Assert.Equal(chunks.ToArray(), m_audio.GetOPUSAudioData().Take((int)chunks.Length).ToArray());
            Assert.Equal("vorbis,16000", Audio.Stream(ogg));
            Assert.InRange(Audio.Duration(ogg), d - 0.3, d + 0.3);

            m_audio.PlayLastRecording();
            Mic.WaitFor(() => m_audio.DeviceAudioState != Globals.AudioState.Playing);
            Assert.InRange(Audio.Duration(Path.Combine(m_strDir, "play.wav")), d - 0.3, d + 0.3);

            // ResetBufferData clears both the complete stream and any chunk not yet handed out.
            m_audio.ResetBufferData();
            Assert.Empty(m_audio.GetOPUSAudioData());
            Assert.Empty(m_audio.GetData(0));
        }

        [Fact]
        public void Local_Shortcut_Streaming_Keeps_The_Last_Shortcut()
        {
            Open("localshortcut");
            double d = Record(Globals.DictationType.LocalShortcutStreaming, "local.wav", 1500);
            MemoryStream last = m_audio.GetLastShortcutStream();
            // 46 bytes are excluded from the stream length, and the rest is divided by 32000 bytes
            // per second to give seconds of audio.
            Assert.InRange((last.Length - 46) / 32000.0, d - 0.3, d + 0.05);
            byte[] asr = m_audio.GetShortcutASRData(0);
            Assert.InRange(asr.Length / 32000.0, d - 0.3, d + 0.05);
            // The ASR data must be exactly as long as the kept shortcut stream, header included.
            Assert.Equal(m_audio.GetASRAudioData().Length, last.Length);
        }

        [Fact]
        public void Listening_Feeds_Listen_Data_And_Records_Dictations_Inside_It()
        {
            Open("listening");
            // BeginRecording is refused while the device is not listening.
            Assert.False(m_audio.BeginRecording(Globals.DictationType.Standard, "refused.wav"));   // not listening yet
            Assert.True(m_audio.InitializeNewRecording(Globals.DictationType.Listening, "listen.wav"));
            Assert.True(m_audio.StartListening());
            // A second StartListening must not put the device into Recording.
            Assert.False(m_audio.StartListening() && m_audio.DeviceAudioState == Globals.AudioState.Recording);
            Thread.Sleep(800);
            Assert.Equal(Globals.AudioState.Listening, m_audio.DeviceAudioState);
            // 3200 bytes is 0.1 s of 16 kHz 16-bit audio, already available after 800 ms of
            // listening.
            Assert.Equal(3200, m_audio.GetListenData(3200).Length);

            // A standard dictation inside listening: the recording goes through BeginRecording.
            Assert.True(m_audio.InitializeNewRecording(Globals.DictationType.Standard, "inside.wav"));
            Stopwatch sw = Stopwatch.StartNew();
            Assert.True(m_audio.StartRecording());
            Thread.Sleep(1500);
            Assert.True(m_audio.StopRecording(true));                  // stays listening: only this dictation ends
            double d = sw.Elapsed.TotalSeconds;
            Assert.InRange(Audio.Duration(Path.Combine(m_strDir, "inside.wav")), d - 0.3, d + 0.05);
            Assert.True(File.Exists(Path.Combine(m_strDir, "inside.ogg")));
            // The listen data keeps growing during the dictation: more than 32000 bytes means more
            // than one second.
            Assert.True(m_audio.GetListenData(0).Length > 32000);

            // A shortcut inside listening, ended by StopRecordingWhileListening.
            Assert.True(m_audio.InitializeNewRecording(Globals.DictationType.Shortcut, "inside2.wav"));
            Assert.True(m_audio.StartRecording());
            Thread.Sleep(1000);
            Assert.True(m_audio.StopRecordingWhileListening());
            // The u-law bytes divided by 8000 give 0.7 to 1.1 s for about a second of shortcut.
            Assert.InRange(m_audio.GetShortcutData(0).Length / 8000.0, 0.7, 1.1);

            // The listening data is reset before listening stops, and the device then returns to
            // Stopped.
            m_audio.ResetListeningData();
            Assert.True(m_audio.StopListening());
            Assert.Equal(Globals.AudioState.Stopped, m_audio.DeviceAudioState);
        }

        [Fact]
        public void Recognizer_Streams_Are_Fed_Silence_And_Audio()
        {
            Open("feed");
            // The private fields are looked up by these exact names; if either is renamed,
            // GetField returns null and the test fails with an exception.
            FieldInfo fiCmd = typeof(clsRaldeRen).GetField("m_memCmdStrm", BindingFlags.NonPublic | BindingFlags.Instance);
            FieldInfo fiListen = typeof(clsRaldeRen).GetField("m_memAlwyLstnStrm", BindingFlags.NonPublic | BindingFlags.Instance);
            long before = ((Stream)fiCmd.GetValue(m_audio)).Length;
            m_audio.AddStreamSilence(2);
            // AddStreamSilence(2) must add 6400 bytes to the command stream.
            Assert.Equal(before + 6400, ((Stream)fiCmd.GetValue(m_audio)).Length);

            m_audio.StartFeedingStream("test");
            Thread.Sleep(300);
            m_audio.StopFeedingStream("test");
            Thread.Sleep(100);
            long fed = ((Stream)fiListen.GetValue(m_audio)).Length;
            // 300 ms of feeding must put at least three 3200-byte blocks into the listening
            // stream.
            Assert.True(fed >= 3 * 3200);
            Thread.Sleep(200);
            // A length that does not change over 200 ms shows that feeding really stopped.
            Assert.Equal(fed, ((Stream)fiListen.GetValue(m_audio)).Length);    // stopped
        }

        [Fact]
        public void Insert_Mode_Puts_New_Audio_At_The_Position()
        {
            Open("insert");
            Record(Globals.DictationType.Standard, "insert.wav", 2000, final: false);
            int first = m_audio.Length;
            Assert.True(m_audio.Rewind(1));
            int at = m_audio.Position;
            // The position after rewinding by 1 s must be within 10 ms of first - 1000.
            Assert.InRange(at, first - 1010, first - 990);
            m_audio.InsertMode = true;
            Stopwatch sw = Stopwatch.StartNew();
            Assert.True(m_audio.StartRecording());
            Thread.Sleep(1000);
            // Only the inserted part is timed, so the file is expected to last first plus ins
            // seconds.
            double ins = sw.Elapsed.TotalSeconds;
            Assert.True(m_audio.StopRecording(true));
            m_audio.InsertMode = false;

            string wav = Path.Combine(m_strDir, "insert.wav");
            Assert.InRange(Audio.Duration(wav), first / 1000.0 + ins - 0.4, first / 1000.0 + ins + 0.05);
            short[] speech = Mic.Samples(Mic.Speech());
            short[] rec = Mic.Samples(wav);
            // before the insert: the first recording; just after: the microphone from its start; at the end: the rest of the first recording
            Assert.Equal(0, Mic.Offset(speech, rec, at * 16 - 4000));
            // Just after the insert point, the new audio lines up with the speech sample shifted
            // back by the insert position, within 200 samples.
            Assert.InRange(Mic.Offset(speech, rec, at * 16 + 2000), -at * 16 - 200, -at * 16 + 200);
        }

        [Fact]
        public void Citrix_Standard_Dictation_Takes_Remote_Ogg()
        {
            m_strDir = Mic.Folder("citrix");
            // 32000 samples at 16 kHz are 2 s of speech, turned into 64000 little-endian bytes and
            // then encoded to Ogg.
            byte[] pcm = Mic.Samples(Mic.Speech()).Take(32000).SelectMany(BitConverter.GetBytes).ToArray();
            byte[] ogg = m_audio.EncodeOggBuffer(pcm, pcm.Length);
            // This test uses the encoded remote input only, so it does not open a local device.
            m_audio.IsCitrixAudio = true;
            Assert.True(m_audio.InitializeNewRecording(Globals.DictationType.Standard, "citrix.wav"));
            Assert.True(m_audio.StartCitrixDictation());
            Assert.False(m_audio.StartCitrixDictation());       // already in one
            // The Ogg bytes arrive in chunks of 2010; the pause comes when the offset reaches
            // 8040, at the fifth chunk.
            for (int offset = 0; offset < ogg.Length; offset += 2010)
            {
                byte[] chunk = ogg.Skip(offset).Take(2010).ToArray();
                m_audio.EncodedDataAvailable(chunk, chunk.Length);
                if (offset == 2010 * 4) Assert.True(m_audio.StopCitrixRecording(false));   // paused part-way, the rest still comes in
            }
            Assert.True(m_audio.StopCitrixRecording(false));
            // An insert at the end has nothing to move aside: it leaves a short silence for the bookmark.
            Assert.True(m_audio.StartCitrixStandardInsert());
            Assert.True(m_audio.StopCitrixDictation(true));
            Assert.Equal(Globals.AudioState.Stopped, m_audio.DeviceAudioState);
            string wav = Path.Combine(m_strDir, "citrix.wav");
            // 2 s of audio plus the short silence left by the insert gives 2.1 to 2.2 s.
            Assert.InRange(Audio.Duration(wav), 2.1, 2.2);
            Assert.Equal("vorbis,16000", Audio.Stream(Path.Combine(m_strDir, "citrix.ogg")));

            // Reloaded: the remote side sends the dictation again, and it is taken from the start.
            Assert.True(m_audio.InitializeNewRecording(Globals.DictationType.Standard, "citrix.wav", true));
            Assert.True(m_audio.StartCitrixDictation());
            Assert.True(m_audio.StartCitrixStandardReload());
            for (int offset = 0; offset < ogg.Length; offset += 2010)
            {
                byte[] chunk = ogg.Skip(offset).Take(2010).ToArray();
                m_audio.EncodedDataAvailable(chunk, chunk.Length);
            }
            Assert.True(m_audio.StopCitrixDictation(true));
            // Sending the dictation again must not add to the first one: the file lasts 1.9 to 2.1
            // s, not twice that.
            Assert.InRange(Audio.Duration(wav), 1.9, 2.1);
        }

        [Fact]
        public void Microphone_Tuning_Raises_The_Level_And_Reports_Tuned()
        {
            Open("tuning");
            int level = 0, tuned = -1;
            m_audio.MicLevelChange += l => level = Math.Max(level, l);
            m_audio.MicrophoneTuned += t => tuned = t;
            // The level is set to 40 first, so reading 100 once monitoring has started shows that
            // tuning raised it.
            Assert.True(m_audio.SetInputLevel(40));
            Assert.True(m_audio.BeginMonitoring(0));
            Assert.Equal(Globals.AudioState.Monitoring, m_audio.DeviceAudioState);
            Assert.Equal(100, m_audio.InputMasterVolume());        // tuning starts at full level
            // While monitoring, winding is refused with a state exception.
            Assert.Throws<RaldeRenStateException>(() => m_audio.Rewind(1));
            Mic.WaitFor(() => tuned != -1, 7000);                  // the level is checked after 5 s
            // The speech sample is loud enough for the tuning result to be GAIN_GOOD.
            Assert.Equal((int)Microphone_Tuning_Constants.GAIN_GOOD, tuned);
            Assert.InRange(level, 10, 100);
            m_audio.StopMonitoring(0);
            Assert.Equal(Globals.AudioState.Stopped, m_audio.DeviceAudioState);
        }

        [Fact]
        public void Silence_Is_Reported_After_Its_Time()
        {
            Open("silence");
            // Clearing this variable leaves the process without it for the rest of the run; it is
            // not restored afterwards.
            Environment.SetEnvironmentVariable("AUDIODEVICES_INPUT_WAV", null);   // a silent microphone
            List<int> silence = new List<int>();
            Stopwatch sw = Stopwatch.StartNew();
            double at = 0;
            m_audio.SilenceDetected += t => { silence.Add(t); at = sw.Elapsed.TotalSeconds; };
            // 5300 ms of silence leaves a margin past the 5 s after which silence is reported.
            Record(Globals.DictationType.Standard, "silence.wav", 5300);
            // The silence is reported only once during the whole recording, with the value 1.
            Assert.Equal(new[] { 1 }, silence);                    // after 5 s at the start
            Assert.InRange(at, 4.9, 5.3);

            // A shortcut ends on 3 s of silence.
            silence.Clear();
            sw.Restart();
            Record(Globals.DictationType.Shortcut, "silence_shortcut.wav", 3300);
            // A shortcut reports 3 instead of 1, about 3 s after it starts.
            Assert.Equal(new[] { 3 }, silence);
            Assert.InRange(at, 2.9, 3.3);
        }

        [Fact]
        public void Keep_Alive_Tone_Follows_The_Headset_Kind()
        {
            Open("keepalive");
            // The three device names lead to three cases: keep-alive without boost, both with
            // BoostLevel 4.5, and boost without keep-alive.
            m_audio.CheckHeadSetProcessing("Headset (Jabra EVOLVE 20)");
            Assert.True(m_audio.KeepMicAlive);
            Assert.False(m_audio.MicBoost);
            m_audio.CheckHeadSetProcessing("Microphone (Sennheiser SC 660)");
            Assert.True(m_audio.KeepMicAlive && m_audio.MicBoost);
            Assert.Equal(4.5f, m_audio.BoostLevel);
            m_audio.CheckHeadSetProcessing("Microphone (Gooseneck GN-USB)");
            Assert.False(m_audio.KeepMicAlive);
            Assert.True(m_audio.MicBoost);
            m_audio.ResetBoostKeepAlive();
            Assert.False(m_audio.KeepMicAlive || m_audio.MicBoost);

            // The stand-in microphone is of no kind that needs the tone: starting it plays nothing.
            m_audio.ResetPinkNoiseDevice();
            m_audio.StartPinkNoise();
            Assert.False(m_audio.KeepMicAlive);
            Thread.Sleep(300);
            m_audio.StopPinkNoise();
            // No play.wav in the folder shows that nothing was sent to the speakers.
            Assert.False(File.Exists(Path.Combine(m_strDir, "play.wav")));
        }

        [Fact]
        public void Recording_States_Refuse_What_Does_Not_Fit()
        {
            Open("states");
            // Starting a dictation before any file is named throws instead of returning false.
            Assert.Throws<RaldeRenException>(() => m_audio.StartDictation(1));   // no file named yet
            Assert.False(m_audio.InDictation);
            Assert.False(m_audio.StopRecording(false));            // idle
            Assert.True(m_audio.InitializeNewRecording(Globals.DictationType.Standard, "states.wav"));
            Assert.True(m_audio.StartDictation(1));
            // StartDictation is not refused while a dictation is already under way, whereas
            // StartRecording is refused a second time.
            Assert.True(m_audio.StartDictation(1));                // already in a dictation: nothing changes
            Assert.True(m_audio.StartRecording());
            Assert.False(m_audio.StartRecording());
            // A new recording cannot be set up while one is running; other.wav must therefore
            // never be created.
            Assert.False(m_audio.InitializeNewRecording(Globals.DictationType.Standard, "other.wav"));
            Assert.Throws<RaldeRenStateException>(() => m_audio.FastForward(1));
            Assert.False(m_audio.StartListening());
            Thread.Sleep(300);
            Assert.True(m_audio.StopRecording(true));
            Assert.True(File.Exists(Path.Combine(m_strDir, "states.wav")));
            Assert.False(File.Exists(Path.Combine(m_strDir, "other.wav")));
        }

        [Fact]
        public void Delete_From_To_Takes_Out_The_Section_And_Keeps_The_Rest()
        {
            Open("delete");
            Record(Globals.DictationType.Standard, "delete.wav", 3000, final: false);
            int first = m_audio.Length;
            // a section in the middle: 500 ms from 1 s on
            Assert.True(m_audio.DeleteFromTo(1000, 500));
            Assert.InRange(m_audio.Length, first - 550, first - 450);
            // the rest from the position to the end
            Assert.True(m_audio.Rewind(1));
            int at = m_audio.Position;
            // Deleting from the position to the end leaves the Length at about the position.
            Assert.True(m_audio.DeleteFromTo(at, m_audio.Length - at));
            Assert.InRange(m_audio.Length, at - 50, at + 50);
            Assert.True(m_audio.StopRecording(true));
            string wav = Path.Combine(m_strDir, "delete.wav");
            Assert.InRange(Audio.Duration(wav), (at - 50) / 1000.0, (at + 50) / 1000.0);
            // before the section the microphone's audio is where it was; after it, 500 ms (8000 samples) further on
            short[] speech = Mic.Samples(Mic.Speech());
            short[] rec = Mic.Samples(wav);
            // Sample 12000 is at 750 ms, before the cut made at 16000 samples (1000 ms), so the
            // audio there is not shifted.
            Assert.Equal(0, Mic.Offset(speech, rec, 12000));
            // Sample 18000 is at 1125 ms, after the cut, so the audio there has moved on by 8000
            // samples.
            Assert.Equal(8000, Mic.Offset(speech, rec, 18000));
        }
    }
}
