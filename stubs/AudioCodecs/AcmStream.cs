// Stands in for NAudio.WinMM's AcmStream (Windows ACM, not to be had here): 16-bit PCM rate conversion through NAudio.Core's WDL resampler.
using System;
using System.IO;
using NAudio.Wave;
using NAudio.Wave.SampleProviders;

namespace NAudio.Wave.Compression
{
    /// <summary>
    /// Converts one buffer at a time between 16-bit PCM formats of the same channel count. Like an
    /// ACM stream, SourceBuffer holds one second of the source format; other formats are refused
    /// as ACM refuses a conversion no codec offers.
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
            SourceBuffer = new byte[sourceFormat.AverageBytesPerSecond - sourceFormat.AverageBytesPerSecond % sourceFormat.BlockAlign];
            long frames = SourceBuffer.Length / sourceFormat.BlockAlign;
            DestBuffer = new byte[(frames * destFormat.SampleRate / sourceFormat.SampleRate + 16) * destFormat.BlockAlign];
        }

        public byte[] SourceBuffer { get; private set; }

        public byte[] DestBuffer { get; private set; }

        /// <summary>Converts the first bytesToConvert bytes of SourceBuffer into DestBuffer; returns the bytes written there.</summary>
        public int Convert(int bytesToConvert, out int sourceBytesConverted)
        {
            sourceBytesConverted = bytesToConvert - bytesToConvert % m_sourceFormat.BlockAlign;
            IWaveProvider source = new RawSourceWaveStream(new MemoryStream(SourceBuffer, 0, sourceBytesConverted), m_sourceFormat);
            IWaveProvider converted = m_sourceFormat.SampleRate == m_destFormat.SampleRate ? source
                : new SampleToWaveProvider16(new WdlResamplingSampleProvider(source.ToSampleProvider(), m_destFormat.SampleRate));
            int total = 0;
            while (total < DestBuffer.Length)
            {
                int n = converted.Read(DestBuffer, total, DestBuffer.Length - total);
                if (n <= 0) break;
                total += n;
            }
            return total;
        }

        public void Dispose()
        {
        }
    }
}
