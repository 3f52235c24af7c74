// Stands in for NAudio.WinMM's Mp3FileReader (MP3 through the Windows ACM decoder): decodes through NLayer to 16-bit PCM.
using System.IO;
using NLayer;

namespace NAudio.Wave
{
    public class Mp3FileReader : WaveStream
    {
        private readonly MpegFile m_mpeg;
        private readonly WaveFormat m_format;

        public Mp3FileReader(string mp3FileName)
            : this(new MpegFile(mp3FileName))
        {
        }

        public Mp3FileReader(Stream inputStream)
            : this(new MpegFile(inputStream))
        {
        }

        private Mp3FileReader(MpegFile mpeg)
        {
            m_mpeg = mpeg;
            m_format = new WaveFormat(mpeg.SampleRate, 16, mpeg.Channels);
        }

        public override WaveFormat WaveFormat => m_format;

        // NLayer counts its length and position in bytes of 32-bit float samples.
        public override long Length => m_mpeg.Length / 2;

        public override long Position
        {
            get => m_mpeg.Position / 2;
            set => m_mpeg.Position = value * 2;
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            return m_mpeg.ReadSamplesInt16(buffer, offset, count - count % m_format.BlockAlign);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) m_mpeg.Dispose();
            base.Dispose(disposing);
        }
    }
}
