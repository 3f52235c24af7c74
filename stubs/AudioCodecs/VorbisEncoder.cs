// Stands in for the maker's Ogg Vorbis encoder wrapper (RALDEREN.Vorbis.OggVorbis / .Enc): OggVorbisEncoderSetup, AudioEncoderState, VorbisBitrates over OggVorbisEncoder 1.2.2.
using System.IO;
using OggVorbisEncoder;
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

        internal AudioEncoderState(VorbisInfo info, OggStream ogg, Stream output)
        {
            m_processing = ProcessingState.Create(info);
            m_ogg = ogg;
            m_output = output;
            m_channels = info.Channels;
            // OggVorbisEncoder leaves the first half long block out of what decoders give back: it
            // is fed silence, so the stream starts with the first sample written.
            int lead = info.CodecSetup.BlockSizes[1] / 2;
            float[][] silence = new float[m_channels][];
            for (int c = 0; c < m_channels; c++) silence[c] = new float[lead];
            m_processing.WriteData(silence, lead, 0);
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
                m_output.Write(page.Header, 0, page.Header.Length);
                m_output.Write(page.Body, 0, page.Body.Length);
            }
        }
    }
}
