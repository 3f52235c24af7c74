// The part of clsRaldeRen that none of the files holds: its constructor, fields, properties and events,
// the timer, playback and level handlers, SelectDefaultRecordDevice and Dispose.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Timers;
using NAudio.CoreAudioApi;
using NAudio.Wave;
using NAudio.Wave.SampleProviders;
using Concentus.Structs;
using RALDEREN.Opus.Oggfile;
using RALDEREN.Opus.WebmFile;
using RALDEREN.SoundTouch;
using RALDEREN.Vorbis;
using RALDEREN.Vorbis.OggVorbis;

namespace RALDEREN
{
    public partial class clsRaldeRen : IDisposable
    {
        #region Fields

        /// <summary>
        /// Not a constant, unlike UPPERRMS below, so the interval between gain checks can be
        /// changed on a live instance.
        /// </summary>
        private double AGCBASECHECK = 20;                 // seconds of audio between automatic gain checks
        private const double UPPERRMS = 2700;             // RMS above which a tuned level counts as too loud
        private Queue<int> qNonVocalQueue = new Queue<int>();   // command cues waiting to be mixed into the audio

        private Globals.DictationType m_CurrRecType;
        private Globals.AudioState m_stPrevious = Globals.AudioState.Idle;
        private Globals.AudioState m_stDeviceAudioState = Globals.AudioState.Idle;
        private int m_intOrigRecType = -1;

        private WaveInEvent m_waveIn;
        private MMDevice m_waveInDevice;
        private IntPtr m_iptWaveInHandle = IntPtr.Zero;
        private MMDeviceEnumerator m_enuDeviceEnumerator;
        private DeviceItem m_RecordDevice;
        private DeviceItem m_PlaybackDevice;
        private DeviceItem m_itmInputDevice;
        private DeviceItem m_itmOutputDevice;
        /// <summary>
        /// Both device lists start empty rather than null, so SelectDefaultRecordDevice can loop
        /// over the input list before any devices are added; on an empty list it returns null with
        /// index 0.
        /// </summary>
        private List<DeviceItem> m_lstInputDevices = new List<DeviceItem>();
        private List<DeviceItem> m_lstOutputDevices = new List<DeviceItem>();
        private int m_intInpElementNum;
        private int m_intPlayElementNum;
        private string m_strLastDeviceName = "";

        private MemoryStream m_memWavStream;
        private MemoryStream m_memOGGStream = new MemoryStream();
        private MemoryStream m_memTmpOGGStream = new MemoryStream();
        private MemoryStream m_memULawStream;
        private MemoryStream m_memRemnantStream;
        private MemoryStream m_memLstnStream;
        private MemoryStream m_memLastLocalShortcut = new MemoryStream();
        private SpeechStream m_memAlwyLstnStrm = new SpeechStream(100000);
        private SpeechStream m_memCmdStrm = new SpeechStream(100000);
        private SpeechStream m_memCmboBxStrm = new SpeechStream(100000);
        private SpeechStream m_memSpellingStrm = new SpeechStream(100000);
        private WaveFileWriter m_memWriter;
        private WaveFileWriter m_memRemWriter;
        private WaveFileWriter m_memLstnWriter;
        private WaveFileWriter m_wavLstnWriter;
        private WaveFileWriter m_waveWriter;
        private BufferedWaveProvider m_bufferedWaveProvider;
        private VolumeWaveProvider16 m_volumeWaveProvider16;

        private OggVorbisEncoderSetup m_encoderSetup;
        private AudioEncoderState m_encoderState;
        private VorbisStreamReader m_vorbis;
        private OpusEncoder m_stOpusEncode;
        private OpusEncoder m_OpusWebmEncode;
        private OpusOggWriteStream m_OggOpusOut;
        private OpusWebmWriteStream m_WebmOpusOut;
        /// <summary>
        /// Field initializers run before the constructor body, so this 0.4 is already set when the
        /// constructor builds the Vorbis variable-bitrate setup from it; changing it later does not
        /// change that setup.
        /// </summary>
        private float m_fDefault_Quality = 0.4f;

        private WaveOutEvent m_wavePlayer;
        private WaveOutEvent m_simpleWavePlayer;
        private WaveOutEvent m_pinkNoisePlayer;
        private SignalGenerator m_sigPinkNoise;
        private RawSourceWaveStream m_rawSource;
        private RawSourceWaveStream m_simplerawstream;
        private AudioFileReader m_audioFileReader;
        private SampleChannel m_volSample;
        private VarispeedSampleProvider m_spdPlaybackControl;
        private EqualizerSampleProvider m_eqPlayback;

        private System.Timers.Timer m_tmrPosition;
        private System.Timers.Timer m_tmrRecLevel;
        private System.Timers.Timer m_tmrListenData;
        private System.Timers.Timer m_tmrTuningCheck;
        private System.Timers.Timer m_tmrTuningLength;
        private Thread m_thrRecord;
        private Thread m_thrFeedStream;
        private Thread m_thrPinkNoise;
        private Thread m_thrRewinder;
        private Thread m_thrFastForward;
        /// <summary>
        /// Both stopwatches are created once with the object and kept for its lifetime, not
        /// allocated per recording.
        /// </summary>
        private Stopwatch m_stpSilenceWatch = new Stopwatch();
        private Stopwatch m_stpVocalDecay = new Stopwatch();

        private string m_strOutFilename = "";
        private DateTime m_datStartingRecordingTimeStamp = DateTime.MinValue;
        private Version m_clsLastTuned = new Version(0, 0);
        private List<double> m_lstRMS = new List<double>();
        private List<double> m_lstAGCRMS = new List<double>();

        private bool m_blnBoost;
        private bool m_blnChunkingDone;
        private bool m_blnDefaultInputDeviceChanged;
        private bool m_blnEncoderFinished = true;
        private bool m_blnEncodingData;
        private bool m_blnIsCitrixAudio;
        private bool m_blnListenActive;
        private bool m_blnLoading;
        private bool m_blnLocalShortcuts;
        private bool m_blnLockMode;
        private bool m_blnPinkNoise;
        private bool m_blnPinkStarting;
        private bool m_blnSoundDetected;
        private bool m_blnStartingRecord;
        private bool m_blnStartofBuffer = true;
        private bool m_blnStopFeed;
        private bool m_blnTimeLimitReached;
        private bool m_blnTuningFirstPass;
        private bool m_blnUseExpertOGG;
        private bool m_blnUseOPUS;
        private bool m_blnUseWebmAudio;
        private bool m_blnVariablePlayback;
        private bool m_blnWaveInClosing;

        private double m_dblAGCcounter;
        private double m_dblPrvAGCcounter;
        private double m_dblRMSTotals;
        private double m_dblTotalMilliseconds;
        private float m_fltBoostLevel;
        /// <summary>
        /// Volume and speed start at 1.0, meaning unchanged playback; their property setters push
        /// each new value through ProcessVolumeChange and ProcessSpeedChange.
        /// </summary>
        private float m_fltPlaybackVolume = 1.0f;
        private float m_fltPlaybackSpeed = 1.0f;
        private float m_fltToneLevel;
        private float m_fltRewindSeconds = 0.5f;
        private float m_fltFastForwardSeconds = 0.5f;
        private int m_intRewindSeconds = 1;
        private int m_intFastForwardSeconds = 1;
        private int m_intWindDir;

        private int m_intCitrixInputVol;
        private int m_intClippingCount;
        private int m_intCurPosition;
        private int m_intGoodCount;
        private int m_intQuietCount;
        private int m_intSilenceCount;
        private int m_intInitialSilenceMSMsg1 = 5000;
        private int m_intInitialSilenceMSMsg2 = 10000;
        private int m_intMaxInitialSilenceMS = 15000;
        private int m_intMaxSilenceMS = 30000;
        private int m_intInputLevel = 50;
        private int m_intMicrophoneLevel;
        private int m_intLength;
        private int m_intListenPosition;
        private int m_intOggBufferLen;
        private int m_intPosition;
        private int m_intSpeakerLevel;
        private int m_intTmpSpeakerLevel;
        private int m_intTmpOggbytes;
        private int m_intTuningVol;
        private long m_lngInsPos;
        private long m_lngLastDecodePosition;
        private long m_lngLastPagePosition;
        private long m_lngPosition;
        private long m_lngSampleCount;
        /// <summary>
        /// Set by its initializer before the constructor runs, so the position timer is created
        /// with a 100 ms interval unless PositionChangeFrequency is set afterwards.
        /// </summary>
        private double m_dblPositionChangeFrequency = 100;

        #endregion

        /// <summary>
        /// Creates the audio object. Everything it does is logged through v_clsLogging.
        /// </summary>
        public clsRaldeRen(MXLOGGING.clsLogging v_clsLogging)
        {
            // The logger is stored through a static path, not in this instance, so creating a
            // second instance replaces the logger for every instance.
            global::Globals.clsMxLogging.Logger = v_clsLogging;
            // The aggregator is wired first: its MaximumCalculated handler keeps
            // m_intMicrophoneLevel current, and the level timer created below publishes that
            // cached value.
            VolumeAggregator = new SampleAggregator();
            VolumeAggregator.MaximumCalculated += OnRecorderMaximumCalculated;
            VolumeAggregator.FftCalculated += OnFFTCalculated;
            // Mono, 16 kHz, variable bitrate at m_fDefault_Quality; the setup object is only built
            // here, and no encoder is started.
            m_encoderSetup = new OggVorbisEncoderSetup
            {
                Channels = 1,
                SampleRate = 16000,
                BitRate = VorbisBitrates.VariableBitrate(m_fDefault_Quality),
                Serial = 0
            };
            // The level timer repeats; the position timer runs once per start (its handler restarts it).
            m_tmrRecLevel = new System.Timers.Timer { Interval = RecordLevelChangeFrequency };
            // The interval is copied from RecordLevelChangeFrequency once, here; that property is
            // a plain auto-property, so setting it later does not change this timer.
            m_tmrRecLevel.Elapsed += tmrRecLevel_Elapsed;
            // With AutoReset false each Elapsed fires once, and tmrPosition_Elapsed re-arms the
            // timer only after its work is done, so position updates never overlap even when one
            // takes longer than the interval.
            m_tmrPosition = new System.Timers.Timer { Interval = PositionChangeFrequency, AutoReset = false };
            m_tmrPosition.Elapsed += tmrPosition_Elapsed;
        }

        /// <summary>
        /// All teardown is left to Deinitialize; Dispose adds nothing of its own.
        /// </summary>
        public void Dispose()
        {
            Deinitialize();
        }

        #region Events

        /// <summary>
        /// No SynchronizingObject is set on the timers, so events raised from their handlers reach
        /// subscribers on thread-pool threads; a UI subscriber must marshal to its own thread.
        /// </summary>
        public event Action<Exception> ErrorCondition;
        public event Action<int, int> PositionChange;
        public event Action<int> SilenceDetected;
        public event Action<int> InputLevel;
        public event Action<double> AGCLevelChange;
        public event Action<int> MicLevelChange;
        public event Action<int> MicrophoneTuned;
        public event Action<float> Playback_VolumeLevel;
        public event Action RecordingSlow;
        public event Action<int> StandardJobLengthNotice;
        public event Action<int> StandardJobReloaded;
        public event Action ToneChange;
        public event Action VolumeChange;

        /// <summary>
        /// Each helper reads the delegate once through ?., so an event with no subscribers is a
        /// no-op, and a handler removed on another thread cannot cause a null reference between the
        /// check and the call.
        /// </summary>
        private void RaiseErrorCondition(Exception ex) { ErrorCondition?.Invoke(ex); }
        private void RaisePositionChange(int intPosition, int intLength) { PositionChange?.Invoke(intPosition, intLength); }
        private void RaiseSilenceDetected(int intType) { SilenceDetected?.Invoke(intType); }
        private void RaiseInputLevel(int intLevel) { InputLevel?.Invoke(intLevel); }
        private void RaiseAGCLevelChange(double dblLevel) { AGCLevelChange?.Invoke(dblLevel); }
        private void RaiseMicLevelChange(int intLevel) { MicLevelChange?.Invoke(intLevel); }
        private void RaiseMicrophoneTuned(int intResult) { MicrophoneTuned?.Invoke(intResult); }
        private void RaiseRecordingSlow() { RecordingSlow?.Invoke(); }
        private void RaiseStandardJobLengthNotice(int intNotice) { StandardJobLengthNotice?.Invoke(intNotice); }
        private void RaiseStandardJobReloaded(int intReloaded) { StandardJobReloaded?.Invoke(intReloaded); }
        private void RaiseToneChange() { ToneChange?.Invoke(); }
        private void RaiseVolumeChange() { VolumeChange?.Invoke(); }

        /// <summary>
        /// The (sender, StreamVolumeEventArgs) signature lets this attach directly to a
        /// volume-metering event. It reduces the per-channel peaks to one number. For example,
        /// stereo peaks [0.2, 0.7] report 0.7. Starting at 0 means an empty array reports 0.
        /// </summary>
        private void RaisePlayback_VolumeLevel(object sender, StreamVolumeEventArgs e)
        {
            float fltMax = 0;
            foreach (float f in e.MaxSampleValues)
            {
                fltMax = Math.Max(fltMax, f);
            }
            Playback_VolumeLevel?.Invoke(fltMax);
        }

        #endregion

        #region Properties

        /// <summary>
        /// A plain setter with no notification or side effect; the timer and stop handlers read
        /// this value to decide what to publish and whether to keep running.
        /// </summary>
        public Globals.AudioState DeviceAudioState
        {
            get { return m_stDeviceAudioState; }
            set { m_stDeviceAudioState = value; }
        }

        public bool InDictation { get; set; }
        public bool InsertMode { get; set; }
        public bool Reloading { get; set; }
        public bool IsCitrix { get; set; }
        public bool ExpertStandardMode { get; set; }
        public bool KeepMicAlive { get; set; }
        public bool StopPressed { get; set; }
        public double PositionChangeFrequency
        {
            get { return m_dblPositionChangeFrequency; }
            // Changes the live timer's interval as well as the field; the null check lets the
            // property be set even when no timer exists.
            set { m_dblPositionChangeFrequency = value; if (m_tmrPosition != null) m_tmrPosition.Interval = value; }
        }
        /// <summary>
        /// Read only by the constructor, so only its value at construction time matters.
        /// </summary>
        public double RecordLevelChangeFrequency { get; set; } = 100;
        private SampleAggregator VolumeAggregator { get; set; }

        public bool IsCitrixAudio
        {
            get { return m_blnIsCitrixAudio; }
            set { m_blnIsCitrixAudio = value; }
        }

        public bool MicBoost
        {
            get { return m_blnBoost; }
            set { m_blnBoost = value; }
        }

        public float BoostLevel
        {
            get { return m_fltBoostLevel; }
            set { m_fltBoostLevel = value; }
        }

        public int CitrixInputVol
        {
            get { return m_intCitrixInputVol; }
            set { m_intCitrixInputVol = value; }
        }

        /// <summary>Current position in milliseconds.</summary>
        public int Position
        {
            get { return m_intPosition; }
            set { m_intPosition = value; }
        }

        /// <summary>Length of the dictation in milliseconds.</summary>
        public int Length
        {
            get { return m_intLength; }
            set { m_intLength = value; }
        }

        /// <summary>0 none, 1 rewinding, 2 fast forwarding.</summary>
        public int WindDirection
        {
            get { return m_intWindDir; }
            set { m_intWindDir = value; }
        }

        public float PlaybackVolume
        {
            get { return m_fltPlaybackVolume; }
            // The setter calls ProcessVolumeChange on every assignment, even when the value is
            // unchanged; the speed and tone setters below work the same way.
            set { m_fltPlaybackVolume = value; ProcessVolumeChange(); }
        }

        public float PlaybackSpeed
        {
            get { return m_fltPlaybackSpeed; }
            set { m_fltPlaybackSpeed = value; ProcessSpeedChange(); }
        }

        public float ToneLevel
        {
            get { return m_fltToneLevel; }
            set { m_fltToneLevel = value; ProcessToneChange(); }
        }

        /// <summary>Peak level of the microphone, 0 to 100, over the last tenth of a second.</summary>
        public int MicrophoneLevel
        {
            // Read-only. It is written only in OnRecorderMaximumCalculated, and
            // tmrRecLevel_Elapsed publishes it through MicLevelChange.
            get { return m_intMicrophoneLevel; }
        }

        public DateTime StartingRecordingTimeStamp
        {
            get { return m_datStartingRecordingTimeStamp; }
            set { m_datStartingRecordingTimeStamp = value; }
        }

        public bool ChunkingDone
        {
            get { return m_blnChunkingDone; }
            set { m_blnChunkingDone = value; }
        }

        /// <summary>Expert recordings are kept as Ogg Opus.</summary>
        public bool UseOPUS
        {
            get { return m_blnUseOPUS; }
            set { m_blnUseOPUS = value; }
        }

        /// <summary>Recordings are kept as WebM Opus.</summary>
        public bool UseWebmAudio
        {
            get { return m_blnUseWebmAudio; }
            set { m_blnUseWebmAudio = value; }
        }

        #endregion

        #region Handlers

        /// <summary>
        /// Publishes the position while playing or recording; the timer runs once per start, so it is restarted
        /// here as long as audio is moving.
        /// </summary>
        private void tmrPosition_Elapsed(object sender, ElapsedEventArgs e)
        {
            // Playback and winding take their position from the player; every other state,
            // recording included, uses the recording position path below.
            if (DeviceAudioState == Globals.AudioState.Playing || DeviceAudioState == Globals.AudioState.Winding)
            {
                ProcessPlayingPosition();
            }
            else if (m_memWriter == null || m_memWriter.Length > 0)
            {
                // Nothing is published before the first buffer is written, so that buffer's
                // silence check still sees position 0 (the stream's WAV header is not audio).
                ProcessPositionInformation(false);
            }

            // Re-arms the one-shot timer only while audio is moving or a recording has been
            // requested. In Idle or Stopped it stays off until something starts it again.
            if (m_tmrPosition != null && (DeviceAudioState == Globals.AudioState.Playing || DeviceAudioState == Globals.AudioState.Winding ||
                DeviceAudioState == Globals.AudioState.Recording || DeviceAudioState == Globals.AudioState.RequestedStart))
            {
                m_tmrPosition.Start();
            }
        }

        private void tmrRecLevel_Elapsed(object sender, ElapsedEventArgs e)
        {
            // Publishes on every tick whatever the device state, so listeners keep receiving the
            // last measured level after input stops.
            RaiseMicLevelChange(m_intMicrophoneLevel);
        }

        private void OnRecorderMaximumCalculated(object sender, MaxSampleEventArgs e)
        {
            // Takes the larger of the positive peak and the negative trough and scales it to a
            // percentage. For example, max 0.30 and min -0.459 give 0.459 × 100 = 45.9, which the
            // cast truncates to 45.
            m_intMicrophoneLevel = (int)(Math.Max(e.MaxSample, Math.Abs(e.MinSample)) * 100);
        }

        private void OnFFTCalculated(object sender, FftEventArgs e)
        {
        }

        private void OnPlaybackStopped(object sender, StoppedEventArgs e)
        {
            Globals.clsMxLogging.UpdateActivityLog(940366, "Player Stopped", 3, 4);
            // The player's exception is passed to subscribers, but the rest of the stop handling
            // still runs.
            if (e.Exception != null)
            {
                RaiseErrorCondition(e.Exception);
            }

            if (m_tmrPosition != null)
            {
                m_tmrPosition.Stop();
            }
            // Only Playing becomes Stopped; a Winding or any other state is left as it is when the
            // player stops.
            if (DeviceAudioState == Globals.AudioState.Playing)
            {
                DeviceAudioState = Globals.AudioState.Stopped;
            }
            // Publishes the final position after the stop, so listeners see where playback ended.
            ProcessPlayingPosition();
        }

        #endregion

        /// <summary>
        /// Select record device based on provided name
        /// </summary>
        /// <param name="strDevice">name of device to select</param>
        /// <param name="intDeviceNum">Element number of selected device</param>
        DeviceItem SelectDefaultRecordDevice(string strDevice, out int intDeviceNum)
        {
            // Counts list positions so that the index of the matching device can be returned
            // through intDeviceNum.
            int i = 0;
            try
            {
                foreach (DeviceItem d in m_lstInputDevices)
                {
                    // The first device in list order wins. A device matches if its cleaned name
                    // contains strDevice as given, or equals strDevice trimmed. For example, "USB
                    // Mic " fails Contains because of the trailing space but matches a device
                    // named exactly "USB Mic" through the trimmed comparison. An empty strDevice
                    // matches the first device, and a null one throws inside the try.
                    if (CleanDeviceName(d.Device.FriendlyName).Contains(strDevice) || CleanDeviceName(d.Device.FriendlyName).Equals(strDevice.Trim()))
                    {
                        intDeviceNum = i;
                        return d;
                    }
                    i++;
                }
            }
            catch { /* unexpected */ }
            // Reached when nothing matches or an exception was swallowed. The index is 0, which is
            // also the first device's index, so callers must test the returned item for null
            // rather than rely on the index.
            intDeviceNum = 0;
            return null;
        }
    }
}
