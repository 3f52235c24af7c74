// Stands in for the maker's RALDEREN.SoundTouch (playback speed): SoundTouchProfile and VarispeedSampleProvider, changing tempo by overlap-add (WSOLA).
using System;
using System.Collections.Generic;
using NAudio.Wave;

namespace RALDEREN.SoundTouch
{
    /// <summary>Both callers ask for tempo changes without anti-aliasing, the only kind the provider makes.</summary>
    public class SoundTouchProfile
    {
        public SoundTouchProfile(bool useTempo, bool useAntiAliasing)
        {
        }
    }

    /// <summary>
    /// Plays its source faster or slower by PlaybackRate (2 plays a minute in 30 s) at the same
    /// pitch: 40 ms pieces of the source are laid end to end with 10 ms cross-fades, each piece
    /// taken where it best continues the last one (within 15 ms of where the rate puts it).
    /// Volume scales the output.
    /// </summary>
    public class VarispeedSampleProvider : ISampleProvider, IDisposable
    {
        private readonly ISampleProvider m_source;
        private readonly int m_channels;
        private readonly int m_piece;
        private readonly int m_overlap;
        private readonly int m_seek;
        private readonly float[] m_readBuffer;
        private readonly List<float> m_in = new List<float>();
        private readonly Queue<float> m_out = new Queue<float>();
        private float[] m_tail;
        private double m_inPos;
        private long m_inEnd = -1;
        private long m_inDropped;

        public VarispeedSampleProvider(ISampleProvider sourceProvider, int readDurationMilliseconds, SoundTouchProfile soundTouchProfile)
        {
            m_source = sourceProvider;
            m_channels = sourceProvider.WaveFormat.Channels;
            int rate = sourceProvider.WaveFormat.SampleRate;
            m_piece = rate * 40 / 1000;
            m_overlap = rate * 10 / 1000;
            m_seek = rate * 15 / 1000;
            m_readBuffer = new float[Math.Max(1, rate * readDurationMilliseconds / 1000) * m_channels];
        }

        public float PlaybackRate { get; set; } = 1.0f;

        public float Volume { get; set; } = 1.0f;

        public WaveFormat WaveFormat => m_source.WaveFormat;

        public int Read(float[] buffer, int offset, int count)
        {
            while (m_out.Count < count && NextPiece()) { }
            int n = Math.Min(count, m_out.Count);
            for (int i = 0; i < n; i++) buffer[offset + i] = m_out.Dequeue() * Volume;
            return n;
        }

        /// <summary>Adds one piece to the output; false once the source is used up.</summary>
        private bool NextPiece()
        {
            long start = (long)m_inPos;
            if (m_inEnd >= 0 && start >= m_inEnd)
            {
                if (m_tail == null) return false;
                foreach (float f in m_tail) m_out.Enqueue(f);
                m_tail = null;
                return true;
            }
            if (!Have(start + m_seek + m_piece)) return NextPiece();

            int best = 0;
            if (m_tail != null)
            {
                double bestScore = double.MinValue;
                for (int k = 0; k < m_seek; k++)
                {
                    double dot = 0, energy = 1e-9;
                    for (int i = 0; i < m_overlap * m_channels; i++)
                    {
                        float x = In(start + k, i);
                        dot += m_tail[i] * x;
                        energy += x * x;
                    }
                    double score = dot / Math.Sqrt(energy);
                    if (score > bestScore) { bestScore = score; best = k; }
                }
            }
            long from = start + best;
            for (int i = 0; i < m_overlap * m_channels; i++)
            {
                float fade = (float)(i / m_channels) / m_overlap;
                m_out.Enqueue(m_tail == null ? In(from, i) : m_tail[i] * (1 - fade) + In(from, i) * fade);
            }
            for (int i = m_overlap * m_channels; i < (m_piece - m_overlap) * m_channels; i++) m_out.Enqueue(In(from, i));
            m_tail = new float[m_overlap * m_channels];
            for (int i = 0; i < m_tail.Length; i++) m_tail[i] = In(from + m_piece - m_overlap, i);

            m_inPos += (m_piece - m_overlap) * Math.Max(0.25, Math.Min(PlaybackRate, 4.0));
            Drop((long)m_inPos);
            return true;
        }

        private float In(long frame, int i)
        {
            return m_in[(int)((frame - m_inDropped) * m_channels) + i];
        }

        /// <summary>Reads the source until frame 'end' is held; past its end silence is added.</summary>
        private bool Have(long end)
        {
            while (m_inDropped + m_in.Count / m_channels < end)
            {
                int read = m_inEnd < 0 ? m_source.Read(m_readBuffer, 0, m_readBuffer.Length) : 0;
                if (read > 0)
                {
                    for (int i = 0; i < read; i++) m_in.Add(m_readBuffer[i]);
                    continue;
                }
                if (m_inEnd < 0)
                {
                    m_inEnd = m_inDropped + m_in.Count / m_channels;
                    return false;
                }
                m_in.AddRange(new float[(end - m_inDropped) * m_channels - m_in.Count]);
            }
            return true;
        }

        private void Drop(long frame)
        {
            int frames = (int)(frame - m_inDropped);
            if (frames <= 0) return;
            m_in.RemoveRange(0, Math.Min(frames * m_channels, m_in.Count));
            m_inDropped = frame;
        }

        public void Dispose()
        {
        }
    }
}
