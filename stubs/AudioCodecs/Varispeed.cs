// Stands in for the maker's RALDEREN.SoundTouch (playback speed): SoundTouchProfile and VarispeedSampleProvider, here a plain resampling varispeed.
using System;
using NAudio.Wave;

namespace RALDEREN.SoundTouch
{
    public class SoundTouchProfile
    {
        public SoundTouchProfile(bool useTempo, bool useAntiAliasing)
        {
            UseTempo = useTempo;
            UseAntiAliasing = useAntiAliasing;
        }

        public bool UseTempo { get; set; }
        public bool UseAntiAliasing { get; set; }
    }

    /// <summary>
    /// Plays its source faster or slower by PlaybackRate (2 plays a minute in 30 s), stepping
    /// through the source frames with linear interpolation; Volume scales the output.
    /// </summary>
    public class VarispeedSampleProvider : ISampleProvider, IDisposable
    {
        private readonly ISampleProvider m_source;
        private readonly int m_channels;
        private float[] m_in;
        private int m_inFrames;
        private double m_pos;
        private bool m_sourceDone;

        public VarispeedSampleProvider(ISampleProvider sourceProvider, int readDurationMilliseconds, SoundTouchProfile soundTouchProfile)
        {
            m_source = sourceProvider;
            m_channels = sourceProvider.WaveFormat.Channels;
            m_in = new float[Math.Max(1, sourceProvider.WaveFormat.SampleRate * readDurationMilliseconds / 1000) * m_channels];
        }

        public float PlaybackRate { get; set; } = 1.0f;

        public float Volume { get; set; } = 1.0f;

        public WaveFormat WaveFormat => m_source.WaveFormat;

        public int Read(float[] buffer, int offset, int count)
        {
            int written = 0;
            double rate = Math.Max(0.1, Math.Min(PlaybackRate, 10.0));
            while (written + m_channels <= count)
            {
                int i = (int)m_pos;
                if (i + 1 >= m_inFrames && !Fill()) break;
                i = (int)m_pos;
                float frac = (float)(m_pos - i);
                for (int c = 0; c < m_channels; c++)
                {
                    float a = m_in[i * m_channels + c];
                    float b = i + 1 < m_inFrames ? m_in[(i + 1) * m_channels + c] : a;
                    buffer[offset + written++] = (a + (b - a) * frac) * Volume;
                }
                m_pos += rate;
            }
            return written;
        }

        /// <summary>Keeps the frame under the read position and reads more source behind it.</summary>
        private bool Fill()
        {
            if (m_sourceDone) return (int)m_pos < m_inFrames;
            int keep = Math.Max(0, m_inFrames - (int)m_pos);
            Array.Copy(m_in, (m_inFrames - keep) * m_channels, m_in, 0, keep * m_channels);
            m_pos -= m_inFrames - keep;
            m_inFrames = keep;
            int read = m_source.Read(m_in, keep * m_channels, m_in.Length - keep * m_channels);
            if (read <= 0) m_sourceDone = true;
            m_inFrames += Math.Max(read, 0) / m_channels;
            return (int)m_pos < m_inFrames;
        }

        public void Dispose()
        {
        }
    }
}
