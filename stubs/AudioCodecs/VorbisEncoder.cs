// Stands in for the maker's Ogg Vorbis encoder wrapper (RALDEREN.Vorbis.OggVorbis / .Enc): OggVorbisEncoderSetup, AudioEncoderState, VorbisBitrates over OggVorbisEncoder 1.2.2.
using System.IO;
using OggVorbisEncoder;
using RALDEREN.Opus.Oggfile;
using RALDEREN.Vorbis.Enc;

namespace RALDEREN.Vorbis.Enc
{
    public class VorbisComments
    {
        internal readonly Comments m_comments = new Comments();

        /// <summary>Adds a user comment; text without a field name is filed as COMMENT.</summary>
        public void AddComment(string comment)
        {
            m_comments.UserComments.Add(comment.Contains("=") ? comment : "COMMENT=" + comment);
        }
    }
}

namespace RALDEREN.Vorbis.OggVorbis
{
    public class VorbisBitrate
    {
        public float Quality { get; set; }
    }

    public static class VorbisBitrates
    {
        /// <summary>Quality from -0.1 to 1.0.</summary>
        public static VorbisBitrate VariableBitrate(float quality)
        {
            return new VorbisBitrate { Quality = quality };
        }
    }

    public class OggVorbisEncoderSetup
    {
        public int Channels { get; set; } = 1;
        public int SampleRate { get; set; } = 16000;
        public VorbisBitrate BitRate { get; set; } = VorbisBitrates.VariableBitrate(0.5f);
        public int Serial { get; set; }
        public VorbisComments Comments { get; } = new VorbisComments();

        /// <summary>Writes the three header packets to the stream and returns the state that encodes into it.</summary>
        public AudioEncoderState StartEncode(Stream output)
        {
            VorbisInfo info = VorbisInfo.InitVariableBitRate(Channels, SampleRate, BitRate.Quality);
            OggStream ogg = new OggStream(Serial);
            ogg.PacketIn(HeaderPacketBuilder.BuildInfoPacket(info));
            ogg.PacketIn(HeaderPacketBuilder.BuildCommentsPacket(Comments.m_comments));
            ogg.PacketIn(HeaderPacketBuilder.BuildBooksPacket(info));
            AudioEncoderState state = new AudioEncoderState(info, ogg, output);
            state.FlushOgg();
            return state;
        }
    }

    public class AudioEncoderState
    {
        private readonly ProcessingState m_processing;
        private readonly OggStream m_ogg;
        private readonly Stream m_output;
        private readonly int m_channels;
        private readonly int m_longBlock;
        private long m_samples;

        internal AudioEncoderState(VorbisInfo info, OggStream ogg, Stream output)
        {
            m_processing = ProcessingState.Create(info);
            m_ogg = ogg;
            m_output = output;
            m_channels = info.Channels;
            m_longBlock = info.CodecSetup.BlockSizes[1];
        }

        /// <summary>Encodes samples laid out [channel, sample], -1 to 1; full pages go to the stream.</summary>
        public void Write(float[,] samples)
        {
            int length = samples.GetLength(1);
            float[][] buffer = new float[m_channels][];
            for (int c = 0; c < m_channels; c++)
            {
                buffer[c] = new float[length];
                for (int i = 0; i < length; i++) buffer[c][i] = samples[c, i];
            }
            m_processing.WriteData(buffer, length, 0);
            m_samples += length;
            Pump(false);
        }

        /// <summary>Writes out everything encoded so far, ending the current page.</summary>
        public void FlushOgg()
        {
            Pump(true);
        }

        /// <summary>Encodes the tail and writes the last page.</summary>
        public void Finish()
        {
            // A long block of silence makes sure the last samples are encoded; the last page's
            // granule then trims the stream to the samples written.
            float[][] silence = new float[m_channels][];
            for (int c = 0; c < m_channels; c++) silence[c] = new float[m_longBlock];
            m_processing.WriteData(silence, m_longBlock, 0);
            m_processing.WriteEndOfStream();
            Pump(true);
        }

        private void Pump(bool force)
        {
            while (!m_ogg.Finished && m_processing.PacketOut(out OggPacket packet))
            {
                m_ogg.PacketIn(packet);
                WritePages(false);
            }
            WritePages(force);
            m_output.Flush();
        }

        private void WritePages(bool force)
        {
            while (m_ogg.PageOut(out OggPage page, force))
            {
                if ((page.Header[5] & 4) != 0) SetLastGranule(page);
                m_output.Write(page.Header, 0, page.Header.Length);
                m_output.Write(page.Body, 0, page.Body.Length);
            }
        }

        /// <summary>
        /// OggVorbisEncoder ends the last page short of the samples written: the page is given the
        /// real count, and its CRC again.
        /// </summary>
        private void SetLastGranule(OggPage page)
        {
            byte[] h = page.Header;
            for (int i = 0; i < 8; i++) h[6 + i] = (byte)(m_samples >> (8 * i));
            for (int i = 22; i < 26; i++) h[i] = 0;
            byte[] whole = new byte[h.Length + page.Body.Length];
            h.CopyTo(whole, 0);
            page.Body.CopyTo(whole, h.Length);
            uint crc = OggPages.Crc(whole, 0, whole.Length);
            for (int i = 0; i < 4; i++) h[22 + i] = (byte)(crc >> (8 * i));
        }
    }
}
