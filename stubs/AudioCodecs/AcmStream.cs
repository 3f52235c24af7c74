// Stands in for NAudio.WinMM's AcmStream (Windows ACM, not to be had here): 16-bit PCM rate conversion.
using System;
using NAudio.Wave;

namespace NAudio.Wave.Compression
{
    /// <summary>
    /// Converts one buffer at a time between 16-bit PCM formats of the same channel count. SourceBuffer
    /// holds 64 KiB or one second of the source format, whichever is larger; other formats are refused
    /// as ACM refuses a conversion no codec offers. Each buffer is converted on its own (callers make a new stream per
    /// buffer) by a windowed-sinc filter centred on each output sample, so there is no start-up delay to lose and
    /// consecutive buffers join up.
    /// </summary>
    public class AcmStream : IDisposable
    {
        private readonly WaveFormat m_sourceFormat;
        private readonly WaveFormat m_destFormat;

        public AcmStream(WaveFormat sourceFormat, WaveFormat destFormat)
        {
            if (sourceFormat.Encoding != WaveFormatEncoding.Pcm || destFormat.Encoding != WaveFormatEncoding.Pcm ||
                sourceFormat.BitsPerSample != 16 || destFormat.BitsPerSample != 16 || sourceFormat.Channels != destFormat.Channels)
                throw new MmException(MmResult.AcmNotPossible, "acmStreamOpen");
            m_sourceFormat = sourceFormat;
            m_destFormat = destFormat;
            int bytes = Math.Max(65536, sourceFormat.AverageBytesPerSecond);
            SourceBuffer = new byte[bytes - bytes % sourceFormat.BlockAlign];
            long frames = SourceBuffer.Length / sourceFormat.BlockAlign;
            DestBuffer = new byte[(frames * destFormat.SampleRate / sourceFormat.SampleRate + 16) * destFormat.BlockAlign];
        }

        public byte[] SourceBuffer { get; private set; }

        public byte[] DestBuffer { get; private set; }

        /// <summary>Converts the first bytesToConvert bytes of SourceBuffer into DestBuffer; returns the bytes written there.</summary>
        public int Convert(int bytesToConvert, out int sourceBytesConverted)
        {
            sourceBytesConverted = bytesToConvert - bytesToConvert % m_sourceFormat.BlockAlign;
            int channels = m_sourceFormat.Channels, frames = sourceBytesConverted / m_sourceFormat.BlockAlign;
            int outFrames = (int)((long)frames * m_destFormat.SampleRate / m_sourceFormat.SampleRate);
            double step = (double)m_sourceFormat.SampleRate / m_destFormat.SampleRate, cutoff = Math.Min(1, 1 / step), reach = 8 / cutoff;
            for (int k = 0; k < outFrames; k++)
                for (int c = 0; c < channels; c++)
                {
                    // Low-pass at the lower Nyquist frequency (Hann-windowed sinc); the edge sample stands in beyond the buffer.
                    double t = k * step, sum = 0;
                    for (int j = (int)Math.Ceiling(t - reach); j <= t + reach; j++)
                    {
                        double x = (j - t) * cutoff, w = x == 0 ? 1 : Math.Sin(Math.PI * x) / (Math.PI * x) * (0.5 + 0.5 * Math.Cos(Math.PI * (j - t) / reach));
                        sum += cutoff * w * BitConverter.ToInt16(SourceBuffer, (Math.Min(Math.Max(j, 0), frames - 1) * channels + c) * 2);
                    }
                    short s = (short)Math.Max(short.MinValue, Math.Min(short.MaxValue, Math.Round(sum)));
                    DestBuffer[(k * channels + c) * 2] = (byte)s;
                    DestBuffer[(k * channels + c) * 2 + 1] = (byte)(s >> 8);
                }
            return outFrames * m_destFormat.BlockAlign;
        }

        public void Dispose()
        {
        }
    }
}
