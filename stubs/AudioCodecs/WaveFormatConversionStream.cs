// Stands in for NAudio.WinMM's WaveFormatConversionStream (Windows ACM): mu-law and A-law to PCM through NAudio.Core's codecs; no other codec is installed.
using NAudio.Codecs;

namespace NAudio.Wave
{
    /// <summary>Decodes 8-bit mu-law or A-law to 16-bit PCM; any other coded format finds no driver, as on a machine without its ACM codec.</summary>
    public class WaveFormatConversionStream : WaveStream
    {
        private readonly WaveStream m_source;
        private readonly WaveFormat m_format;
        private byte[] m_coded = new byte[0];

        private WaveFormatConversionStream(WaveStream sourceStream)
        {
            WaveFormat f = sourceStream.WaveFormat;
            if ((f.Encoding != WaveFormatEncoding.MuLaw && f.Encoding != WaveFormatEncoding.ALaw) || f.BitsPerSample != 8)
                throw new MmException(MmResult.NoDriver, "acmFormatSuggest");
            m_source = sourceStream;
            m_format = new WaveFormat(f.SampleRate, 16, f.Channels);
        }

        public static WaveStream CreatePcmStream(WaveStream sourceStream)
        {
            if (sourceStream.WaveFormat.Encoding == WaveFormatEncoding.Pcm) return sourceStream;
            return new WaveFormatConversionStream(sourceStream);
        }

        public override WaveFormat WaveFormat => m_format;

        public override long Length => m_source.Length * 2;

        public override long Position
        {
            get => m_source.Position * 2;
            set => m_source.Position = value / 2;
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            int want = count / 2;
            if (m_coded.Length < want) m_coded = new byte[want];
            int read = m_source.Read(m_coded, 0, want);
            bool muLaw = m_source.WaveFormat.Encoding == WaveFormatEncoding.MuLaw;
            for (int i = 0; i < read; i++)
            {
                short s = muLaw ? MuLawDecoder.MuLawToLinearSample(m_coded[i]) : ALawDecoder.ALawToLinearSample(m_coded[i]);
                buffer[offset + 2 * i] = (byte)s;
                buffer[offset + 2 * i + 1] = (byte)(s >> 8);
            }
            return read * 2;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) m_source.Dispose();
            base.Dispose(disposing);
        }
    }
}
