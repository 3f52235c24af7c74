// Stands in for the maker's RALDEREN.Vorbis readers: VorbisWaveReader (a file or stream) and VorbisStreamReader (a growing stream), decoding through NVorbis.
using System;
using System.IO;
using NAudio.Wave;
using NVorbis;
using RALDEREN.Opus.Oggfile;

namespace RALDEREN.Vorbis
{
    /// <summary>Ogg Vorbis as a WaveStream of 32-bit float samples.</summary>
    public class VorbisWaveReader : WaveStream
    {
        private readonly VorbisReader m_reader;
        private readonly WaveFormat m_format;
        private float[] m_samples = new float[0];

        public VorbisWaveReader(string fileName)
            : this(new VorbisReader(fileName))
        {
        }

        public VorbisWaveReader(Stream sourceStream)
            : this(OpenStream(sourceStream))
        {
        }

        private VorbisWaveReader(VorbisReader reader)
        {
            m_reader = reader;
            m_format = WaveFormat.CreateIeeeFloatWaveFormat(reader.SampleRate, reader.Channels);
        }

        private static VorbisReader OpenStream(Stream sourceStream)
        {
            if (sourceStream.CanSeek) sourceStream.Position = 0;
            return new VorbisReader(sourceStream, false);
        }

        public override WaveFormat WaveFormat => m_format;

        public override long Length => m_reader.TotalSamples * m_format.BlockAlign;

        public override long Position
        {
            get => m_reader.SamplePosition * m_format.BlockAlign;
            set => m_reader.SamplePosition = value / m_format.BlockAlign;
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            return ReadFloats(m_reader, ref m_samples, buffer, offset, count);
        }

        internal static int ReadFloats(VorbisReader reader, ref float[] samples, byte[] buffer, int offset, int count)
        {
            int wanted = count / 4 / reader.Channels * reader.Channels;
            if (samples.Length < wanted) samples = new float[wanted];
            int total = 0;
            while (total < wanted)
            {
                int n = reader.ReadSamples(samples, total, wanted - total);
                if (n <= 0) break;
                total += n;
            }
            Buffer.BlockCopy(samples, 0, buffer, offset, total * 4);
            return total * 4;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) m_reader.Dispose();
            base.Dispose(disposing);
        }
    }

    /// <summary>
    /// Decodes an Ogg Vorbis stream that is still growing. Only whole pages are taken; AddSamples
    /// takes the pages that have arrived since and opens the reader over them anew, at position 0:
    /// the caller puts m_clsOGGReader.DecodedPosition back to where it had read.
    /// </summary>
    public class VorbisStreamReader : WaveStream
    {
        private readonly MemoryStream m_source;
        private float[] m_samples = new float[0];
        private WaveFormat m_format = WaveFormat.CreateIeeeFloatWaveFormat(16000, 1);

        /// <summary>The NVorbis reader over the whole pages taken so far (null until the headers are in).</summary>
        public VorbisReader m_clsOGGReader;

        public VorbisStreamReader(MemoryStream oggStream)
        {
            m_source = oggStream;
            AddSamples();
        }

        /// <summary>Offset in the stream where the next page not yet taken starts.</summary>
        public long NextPageOffset { get; private set; }

        /// <summary>Takes the whole pages that arrived since the last call; false when there are none.</summary>
        public bool AddSamples()
        {
            byte[] data = m_source.ToArray();
            int end = (int)NextPageOffset;
            while (true)
            {
                int page = OggPages.PageLength(data, end, data.Length - end);
                if (page <= 0) break;
                end += page;
            }
            if (end == NextPageOffset) return false;
            NextPageOffset = end;

            m_clsOGGReader?.Dispose();
            m_clsOGGReader = null;
            try
            {
                m_clsOGGReader = new VorbisReader(new MemoryStream(data, 0, end), true);
                m_format = WaveFormat.CreateIeeeFloatWaveFormat(m_clsOGGReader.SampleRate, m_clsOGGReader.Channels);
            }
            catch (Exception)
            {
                // The three header packets are not all in yet.
                m_clsOGGReader = null;
            }
            return true;
        }

        public override WaveFormat WaveFormat => m_format;

        public override long Length => m_clsOGGReader == null ? 0 : m_clsOGGReader.TotalSamples * m_format.BlockAlign;

        public override long Position
        {
            get => m_clsOGGReader == null ? 0 : m_clsOGGReader.SamplePosition * m_format.BlockAlign;
            set { if (m_clsOGGReader != null) m_clsOGGReader.SamplePosition = value / m_format.BlockAlign; }
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            return m_clsOGGReader == null ? 0 : VorbisWaveReader.ReadFloats(m_clsOGGReader, ref m_samples, buffer, offset, count);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) m_clsOGGReader?.Dispose();
            m_clsOGGReader = null;
            base.Dispose(disposing);
        }
    }
}
