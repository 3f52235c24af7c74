// Stands in for the forms of the maker's own NAudio copy that the files call and NAudio.Core 2.2.1 holds in another form:
// WaveStream.SetPosition(bytes), WaveStream.Seek(seconds) and SampleToWaveProvider8.
using System;
using NAudio.Wave;

namespace RALDEREN
{
    public static class WaveStreamForms
    {
        /// <summary>Moves to a byte position, kept on a block boundary.</summary>
        public static void SetPosition(this WaveStream stream, long lngPosition)
        {
            lngPosition = Math.Max(0, Math.Min(lngPosition, stream.Length));
            stream.Position = lngPosition - lngPosition % stream.BlockAlign;
        }

        /// <summary>Moves by a number of seconds, forwards or (negative) backwards, within the stream.</summary>
        public static void Seek(this WaveStream stream, double dblSeconds)
        {
            stream.SetPosition(stream.Position + (long)(dblSeconds * stream.WaveFormat.AverageBytesPerSecond));
        }
    }

    /// <summary>Samples to 8-bit unsigned PCM.</summary>
    public class SampleToWaveProvider8 : IWaveProvider
    {
        private readonly ISampleProvider m_source;
        private float[] m_buffer = new float[0];

        public SampleToWaveProvider8(ISampleProvider source)
        {
            m_source = source;
            WaveFormat = new WaveFormat(source.WaveFormat.SampleRate, 8, source.WaveFormat.Channels);
        }

        public WaveFormat WaveFormat { get; private set; }

        public int Read(byte[] buffer, int offset, int count)
        {
            if (m_buffer.Length < count) m_buffer = new float[count];
            int samples = m_source.Read(m_buffer, 0, count);
            for (int n = 0; n < samples; n++)
            {
                buffer[offset + n] = (byte)(Math.Max(-1f, Math.Min(1f, m_buffer[n])) * 127 + 128);
            }
            return samples;
        }
    }
}
