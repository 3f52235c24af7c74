// Stands in for NAudio.WinMM's WaveOut, WaveOutCapabilities and WaveOutEvent and NAudio.Wasapi's WasapiOut default endpoint: playback pulls its provider at real-time pace (AUDIODEVICES_FAST=1: at once, up to 10 s ahead) and writes it to the WAV file named by AUDIODEVICES_OUTPUT_WAV, or drops it.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading;
using NAudio.CoreAudioApi;

namespace NAudio.Wave
{
    public struct WaveOutCapabilities
    {
        public string ProductName { get; internal set; }
    }

    public static class WaveOut
    {
        public static int DeviceCount => StandInEndpoints.Of(DataFlow.Render).Count;

        public static WaveOutCapabilities GetCapabilities(int devNumber)
        {
            if (devNumber < 0 || devNumber >= DeviceCount) throw new MmException(MmResult.BadDeviceId, "waveOutGetDevCaps");
            // winmm keeps at most 31 characters of the endpoint name.
            string strName = StandInEndpoints.Of(DataFlow.Render)[devNumber].FriendlyName;
            return new WaveOutCapabilities { ProductName = strName.Length > 31 ? strName.Substring(0, 31) : strName };
        }
    }

    public static class WasapiOut
    {
        public static MMDevice GetDefaultAudioEndpoint() => StandInEndpoints.GetDefault(DataFlow.Render, Role.Console);
    }

    public class WaveOutEvent : IWavePlayer
    {
        private static readonly HashSet<string> s_hsOpenFiles = new HashSet<string>();
        private readonly object m_objLock = new object();
        private IWaveProvider m_provider;
        private PlaybackState m_state = PlaybackState.Stopped;
        private int m_intRun;

        public event EventHandler<StoppedEventArgs> PlaybackStopped;

        /// <summary>
        /// DeviceNumber starts at 0 here, the first render device, whereas NAudio's WaveOutEvent
        /// starts at -1, the wave mapper.
        /// </summary>
        public int DeviceNumber { get; set; }
        public int DesiredLatency { get; set; } = 300;
        /// <summary>
        /// Any value is stored here, whereas NAudio's setter throws ArgumentOutOfRangeException for
        /// a volume below 0 or above 1.
        /// </summary>
        public float Volume { get; set; } = 1f;
        public PlaybackState PlaybackState => m_state;
        public WaveFormat OutputWaveFormat => m_provider?.WaveFormat;

        public void Init(IWaveProvider waveProvider)
        {
            if (m_state != PlaybackState.Stopped) throw new InvalidOperationException("Can't re-initialize during playback");
            if (DeviceNumber < -1 || DeviceNumber >= WaveOut.DeviceCount) throw new MmException(MmResult.BadDeviceId, "waveOutOpen");
            m_provider = waveProvider;
        }

        public void Play()
        {
            if (m_provider == null) throw new InvalidOperationException("Must call Init first");
            lock (m_objLock)
            {
                if (m_state == PlaybackState.Playing) return;
                bool blnStart = m_state == PlaybackState.Stopped;
                m_state = PlaybackState.Playing;
                Monitor.PulseAll(m_objLock);
                if (!blnStart) return;
                int intRun = ++m_intRun;
                new Thread(() => DoPlayback(intRun)) { IsBackground = true, Name = "WaveOutEvent" }.Start();
            }
        }

        public void Pause()
        {
            lock (m_objLock)
            {
                if (m_state == PlaybackState.Playing) m_state = PlaybackState.Paused;
            }
        }

        // Once Stop returns, the provider is no longer read.
        public void Stop()
        {
            lock (m_objLock)
            {
                if (m_state == PlaybackState.Stopped) return;
                m_state = PlaybackState.Stopped;
                Monitor.PulseAll(m_objLock);
            }
        }

        private void DoPlayback(int intRun)
        {
            Exception exception = null;
            WaveFileWriter writer = null;
            string strFile = null;
            try
            {
                WaveFormat format = m_provider.WaveFormat;
                bool blnFast = Environment.GetEnvironmentVariable("AUDIODEVICES_FAST") == "1";
                strFile = OpenOutputFile();
                if (strFile != null) writer = new WaveFileWriter(strFile, format);

                int intBytes = format.AverageBytesPerSecond * DesiredLatency / 2 / 1000;
                intBytes = Math.Max(format.BlockAlign, intBytes - intBytes % format.BlockAlign);
                byte[] buffer = new byte[intBytes];
                long lngPlayed = 0;
                var sw = Stopwatch.StartNew();
                lock (m_objLock)
                {
                    while (true)
                    {
                        // A Stop followed by a new Play ends this run too.
                        while (m_state == PlaybackState.Paused && intRun == m_intRun) { sw.Stop(); Monitor.Wait(m_objLock); sw.Start(); }
                        if (m_state == PlaybackState.Stopped || intRun != m_intRun) break;

                        // Ahead of the clock by at most the latency, as the device's queued buffers are.
                        long lngAhead = lngPlayed * 1000 / format.AverageBytesPerSecond - sw.ElapsedMilliseconds;
                        // Fast playback of an endless provider (a keep-alive tone) still stops 10 s ahead.
                        int intAhead = blnFast ? 10000 : DesiredLatency;
                        if (lngAhead > intAhead) { Monitor.Wait(m_objLock, (int)(lngAhead - intAhead)); continue; }

                        int intRead = m_provider.Read(buffer, 0, intBytes);
                        if (intRead == 0)
                        {
                            // The end of the provider: the queued audio still plays out.
                            if (blnFast || lngAhead <= 0) break;
                            Monitor.Wait(m_objLock, (int)lngAhead);
                            if (m_state != PlaybackState.Paused || intRun != m_intRun) break;
                            continue;
                        }
                        ApplyVolume(buffer, intRead, format);
                        writer?.Write(buffer, 0, intRead);
                        lngPlayed += intRead;
                    }
                    if (intRun == m_intRun) m_state = PlaybackState.Stopped;
                }
            }
            catch (Exception e)
            {
                exception = e;
                lock (m_objLock) { if (intRun == m_intRun) m_state = PlaybackState.Stopped; }
            }
            finally
            {
                writer?.Dispose();
                if (strFile != null) lock (s_hsOpenFiles) { s_hsOpenFiles.Remove(strFile); }
            }
            // Raised on the playback thread, whereas NAudio posts PlaybackStopped to the
            // SynchronizationContext that was current when the player was created, if there was
            // one.
            PlaybackStopped?.Invoke(this, new StoppedEventArgs(exception));
        }

        // Each playback rewrites the file; a player that finds it in use by another takes name-2.wav, name-3.wav, ...
        private static string OpenOutputFile()
        {
            string strPath = Environment.GetEnvironmentVariable("AUDIODEVICES_OUTPUT_WAV");
            if (string.IsNullOrEmpty(strPath)) return null;
            lock (s_hsOpenFiles)
            {
                string strFile = Path.GetFullPath(strPath);
                for (int n = 2; s_hsOpenFiles.Contains(strFile); n++)
                {
                    strFile = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(strPath)), Path.GetFileNameWithoutExtension(strPath) + "-" + n + Path.GetExtension(strPath));
                }
                s_hsOpenFiles.Add(strFile);
                return strFile;
            }
        }

        private void ApplyVolume(byte[] buffer, int count, WaveFormat format)
        {
            float fltVolume = Volume;
            if (fltVolume == 1f) return;
            var wb = new WaveBuffer(buffer);
            // Volume scales only 16-bit PCM and IEEE float samples, so any other format plays at
            // full level, whereas NAudio sets the device volume whatever the format.
            if (format.Encoding == WaveFormatEncoding.Pcm && format.BitsPerSample == 16)
            {
                for (int i = 0; i < count / 2; i++) wb.ShortBuffer[i] = (short)(wb.ShortBuffer[i] * fltVolume);
            }
            else if (format.Encoding == WaveFormatEncoding.IeeeFloat)
            {
                for (int i = 0; i < count / 4; i++) wb.FloatBuffer[i] *= fltVolume;
            }
        }

        public void Dispose()
        {
            Stop();
        }
    }
}
