// Stands in for NAudio.WinMM's wave-in recording (WaveIn, WaveInCapabilities, the maker's WaveInEvent): the microphone plays the WAV file named by AUDIODEVICES_INPUT_WAV at real-time pace, silence where none.
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using NAudio.CoreAudioApi;
using NAudio.Wave.SampleProviders;

namespace NAudio.Wave
{
    public struct WaveInCapabilities
    {
        /// <summary>
        /// Only ProductName is filled in; NAudio's WaveInCapabilities also reports the channel
        /// count and the product, manufacturer and name GUIDs.
        /// </summary>
        public string ProductName { get; internal set; }
    }

    public static class WaveIn
    {
        public static int DeviceCount => StandInEndpoints.Of(DataFlow.Capture).Count;

        public static WaveInCapabilities GetCapabilities(int devNumber)
        {
            if (devNumber < 0 || devNumber >= DeviceCount) throw new MmException(MmResult.BadDeviceId, "waveInGetDevCaps");
            // winmm keeps at most 31 characters of the endpoint name.
            string strName = StandInEndpoints.Of(DataFlow.Capture)[devNumber].FriendlyName;
            return new WaveInCapabilities { ProductName = strName.Length > 31 ? strName.Substring(0, 31) : strName };
        }
    }

    public class WaveInEvent : IDisposable
    {
        private static int s_intNextHandle;
        private IntPtr m_iptHandle = IntPtr.Zero;
        private Thread m_thrCapture;
        private readonly ManualResetEvent m_evtStop = new ManualResetEvent(false);

        public bool blnOpenSlow;
        public volatile bool blnProcessing;

        public event EventHandler<WaveInEventArgs> DataAvailable;
        public event EventHandler<StoppedEventArgs> RecordingStopped;

        public int DeviceNumber { get; set; }
        public WaveFormat WaveFormat { get; set; } = new WaveFormat(8000, 16, 1);
        public int BufferMilliseconds { get; set; } = 100;

        public void OpenWaveInDevice()
        {
            if (m_iptHandle != IntPtr.Zero) return;
            var sw = Stopwatch.StartNew();
            if (DeviceNumber < -1 || DeviceNumber >= WaveIn.DeviceCount) throw new MmException(MmResult.BadDeviceId, "waveInOpen");
            if (WaveFormat.Encoding != WaveFormatEncoding.Pcm || WaveFormat.BitsPerSample != 16) throw new MmException(MmResult.WaveBadFormat, "waveInOpen");
            m_iptHandle = new IntPtr(Interlocked.Increment(ref s_intNextHandle));
            blnOpenSlow = sw.ElapsedMilliseconds > 1000;
        }

        public void CloseWaveInDevice()
        {
            StopRecording(m_iptHandle);
            m_iptHandle = IntPtr.Zero;
        }

        /// <summary>Opens the device if needed and starts capturing; returns the device handle.</summary>
        public IntPtr StartRecording()
        {
            OpenWaveInDevice();
            if (m_thrCapture != null && m_thrCapture.IsAlive)
            {
                if (!m_evtStop.WaitOne(0)) return m_iptHandle;
                if (m_thrCapture != Thread.CurrentThread) m_thrCapture.Join();
            }
            m_evtStop.Reset();
            m_thrCapture = new Thread(DoRecording) { IsBackground = true, Name = "WaveInEvent" };
            m_thrCapture.Start();
            return m_iptHandle;
        }

        public void StopRecording(IntPtr hWaveIn)
        {
            if (hWaveIn != IntPtr.Zero && hWaveIn == m_iptHandle) m_evtStop.Set();
        }

        private void DoRecording()
        {
            Exception exception = null;
            WaveFileReader reader = null;
            try
            {
                WaveFormat format = WaveFormat;
                IWaveProvider source = null;
                string strInput = Environment.GetEnvironmentVariable("AUDIODEVICES_INPUT_WAV");
                if (!string.IsNullOrEmpty(strInput) && File.Exists(strInput))
                {
                    reader = new WaveFileReader(strInput);
                    source = reader.WaveFormat.Equals(format) ? (IWaveProvider)reader : Convert(reader, format);
                }

                int intBytes = BufferMilliseconds * format.AverageBytesPerSecond / 1000;
                intBytes -= intBytes % format.BlockAlign;
                var sw = Stopwatch.StartNew();
                for (long n = 1; ; n++)
                {
                    // A stop hands over the part of the buffer recorded so far, as waveInStop does.
                    int intCount = intBytes;
                    long lngWait = n * BufferMilliseconds - sw.ElapsedMilliseconds;
                    bool blnStopped = lngWait > 0 ? m_evtStop.WaitOne((int)lngWait) : m_evtStop.WaitOne(0);
                    if (blnStopped)
                    {
                        long lngMs = sw.ElapsedMilliseconds - (n - 1) * BufferMilliseconds;
                        intCount = (int)Math.Min(intBytes, lngMs * format.AverageBytesPerSecond / 1000);
                        intCount -= intCount % format.BlockAlign;
                    }
                    if (intCount > 0)
                    {
                        byte[] buffer = new byte[intCount];
                        int intRead = 0, intGot = -1;
                        while (source != null && intRead < intCount && intGot != 0)
                        {
                            intGot = source.Read(buffer, intRead, intCount - intRead);
                            intRead += intGot;
                        }
                        blnProcessing = true;
                        try { DataAvailable?.Invoke(this, new WaveInEventArgs(buffer, intCount)); }
                        finally { blnProcessing = false; }
                    }
                    if (blnStopped) break;
                }
            }
            catch (Exception e)
            {
                exception = e;
            }
            finally
            {
                reader?.Dispose();
            }
            RecordingStopped?.Invoke(this, new StoppedEventArgs(exception));
        }

        // The file's format is brought to the one the caller set: channels, rate, 16-bit.
        private static IWaveProvider Convert(WaveFileReader reader, WaveFormat format)
        {
            ISampleProvider samples = reader.ToSampleProvider();
            if (samples.WaveFormat.Channels == 2 && format.Channels == 1) samples = new StereoToMonoSampleProvider(samples);
            else if (samples.WaveFormat.Channels == 1 && format.Channels == 2) samples = new MonoToStereoSampleProvider(samples);
            if (samples.WaveFormat.SampleRate != format.SampleRate) samples = new WdlResamplingSampleProvider(samples, format.SampleRate);
            return new SampleToWaveProvider16(samples);
        }

        public void Dispose()
        {
            CloseWaveInDevice();
        }
    }
}
