// Stands in for NAudio.Wasapi's StreamMediaFoundationReader (Windows Media Foundation): MP3 (alone or in WAV) through NLayer and WAV through NAudio.Core, as 16-bit PCM.
using System.IO;
using System.Runtime.InteropServices;

namespace NAudio.Wave
{
    public class StreamMediaFoundationReader : WaveStream
    {
        private readonly WaveStream m_reader;

        /// <summary>Reads MP3 or WAV from the stream; other containers fail as Media Foundation fails without a source for them.</summary>
        public StreamMediaFoundationReader(Stream stream, object settings = null)
        {
            byte[] head = new byte[4];
            stream.Position = 0;
            int n = stream.Read(head, 0, 4);
            stream.Position = 0;
            if (n == 4 && head[0] == 'R' && head[1] == 'I' && head[2] == 'F' && head[3] == 'F')
            {
                WaveFileReader wav = new WaveFileReader(stream);
                if (wav.WaveFormat.Encoding == WaveFormatEncoding.MpegLayer3)
                {
                    // MP3 frames in a WAV file
                    MemoryStream frames = new MemoryStream();
                    byte[] block = new byte[wav.WaveFormat.BlockAlign * 16];
                    for (int read; (read = wav.Read(block, 0, block.Length)) > 0; ) frames.Write(block, 0, read);
                    frames.Position = 0;
                    m_reader = new Mp3FileReader(frames);
                }
                else
                    m_reader = WaveFormatConversionStream.CreatePcmStream(wav);
            }
            else if (n >= 3 && ((head[0] == 'I' && head[1] == 'D' && head[2] == '3') || (head[0] == 0xFF && (head[1] & 0xE0) == 0xE0)))
                m_reader = new Mp3FileReader(stream);
            else
                throw new COMException("MF_E_UNSUPPORTED_BYTESTREAM_TYPE", unchecked((int)0xC00D36C4));
        }

        public override WaveFormat WaveFormat => m_reader.WaveFormat;

        public override long Length => m_reader.Length;

        public override long Position
        {
            get => m_reader.Position;
            set => m_reader.Position = value;
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            return m_reader.Read(buffer, offset, count);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) m_reader.Dispose();
            base.Dispose(disposing);
        }
    }
}
