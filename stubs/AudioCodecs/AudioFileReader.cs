// Stands in for NAudio's AudioFileReader (the umbrella package, not served for net48): WAV, MP3 and what the Media Foundation stand-in reads, as 32-bit float with a volume.
using System;
using System.IO;
using NAudio.Wave.SampleProviders;

namespace NAudio.Wave
{
    public class AudioFileReader : WaveStream, ISampleProvider
    {
        private readonly WaveStream m_reader;
        private readonly SampleChannel m_channel;
        private readonly int m_sourceBytesPerFrame;
        private readonly int m_destBytesPerFrame;
        private float[] m_floats = new float[0];

        /// <summary>forceStereo as in SampleChannel: true plays a mono file on two channels.</summary>
        public AudioFileReader(string fileName, bool forceStereo)
        {
            if (fileName.EndsWith(".wav", StringComparison.OrdinalIgnoreCase))
            {
                WaveStream wav = new WaveFileReader(fileName);
                m_reader = wav.WaveFormat.Encoding == WaveFormatEncoding.IeeeFloat ? wav : WaveFormatConversionStream.CreatePcmStream(wav);
            }
            else if (fileName.EndsWith(".mp3", StringComparison.OrdinalIgnoreCase))
                m_reader = new Mp3FileReader(fileName);
            else
                m_reader = new StreamMediaFoundationReader(new MemoryStream(File.ReadAllBytes(fileName)));
            // NAudio's own AudioFileReader has only a file-name constructor and always builds its
            // SampleChannel with forceStereo false, whereas this stub passes the caller's flag, so
            // a mono file can come out on two channels.
            m_channel = new SampleChannel(m_reader, forceStereo);
            m_sourceBytesPerFrame = m_reader.WaveFormat.BlockAlign;
            m_destBytesPerFrame = 4 * m_channel.WaveFormat.Channels;
        }

        public override WaveFormat WaveFormat => m_channel.WaveFormat;

        public override long Length => m_reader.Length / m_sourceBytesPerFrame * m_destBytesPerFrame;

        public override long Position
        {
            get => m_reader.Position / m_sourceBytesPerFrame * m_destBytesPerFrame;
            set => m_reader.Position = value / m_destBytesPerFrame * m_sourceBytesPerFrame;
        }

        public float Volume
        {
            get => m_channel.Volume;
            set => m_channel.Volume = value;
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            int wanted = count / 4;
            if (m_floats.Length < wanted) m_floats = new float[wanted];
            int read = Read(m_floats, 0, wanted);
            Buffer.BlockCopy(m_floats, 0, buffer, offset, read * 4);
            return read * 4;
        }

        public int Read(float[] buffer, int offset, int count)
        {
            return m_channel.Read(buffer, offset, count);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) m_reader.Dispose();
            base.Dispose(disposing);
        }
    }
}
