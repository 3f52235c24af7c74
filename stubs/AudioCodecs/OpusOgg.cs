// Stands in for the maker's RALDEREN.Opus.Oggfile (Ogg Opus files, RFC 7845): OpusTags, OpusOggWriteStream, OpusOggReadStream over Concentus.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using Concentus;

namespace RALDEREN.Opus.Oggfile
{
    public class OpusTags
    {
        /// <summary>Field name the code files its comment under.</summary>
        public string Comment { get; set; } = "COMMENT";

        public IDictionary<string, string> Fields { get; } = new Dictionary<string, string>();

        internal byte[] ToPacket()
        {
            MemoryStream ms = new MemoryStream();
            BinaryWriter w = new BinaryWriter(ms);
            byte[] vendor = Encoding.UTF8.GetBytes("Concentus");
            w.Write(Encoding.ASCII.GetBytes("OpusTags"));
            w.Write(vendor.Length);
            w.Write(vendor);
            w.Write(Fields.Count);
            foreach (KeyValuePair<string, string> field in Fields)
            {
                byte[] entry = Encoding.UTF8.GetBytes(field.Key + "=" + field.Value);
                w.Write(entry.Length);
                w.Write(entry);
            }
            return ms.ToArray();
        }
    }

    /// <summary>Encodes 16-bit PCM into Ogg Opus: 20 ms packets, a page every half second, or on Flush.</summary>
    public class OpusOggWriteStream
    {
        private const int PacketsPerPage = 25;
        private readonly IOpusEncoder m_encoder;
        private readonly Stream m_output;
        private readonly int m_inputRate;
        private readonly int m_frameSize;
        private readonly short[] m_frame;
        private int m_frameFill;
        private readonly byte[] m_packet = new byte[4000];
        private readonly List<byte[]> m_pagePackets = new List<byte[]>();
        private readonly int m_serial = new Random().Next();
        private int m_sequence;
        private readonly int m_preSkip;
        private long m_granule;
        private long m_samplesIn;
        private long m_packetsOut;

        public OpusOggWriteStream(IOpusEncoder encoder, Stream outputStream, OpusTags fileTags = null, int inputSampleRate = 48000)
        {
            m_encoder = encoder;
            m_output = outputStream;
            m_inputRate = inputSampleRate;
            m_frameSize = inputSampleRate / 50 * encoder.NumChannels;
            m_frame = new short[m_frameSize];
            m_preSkip = encoder.Lookahead * 48000 / encoder.SampleRate;

            byte[] head = new byte[19];
            Encoding.ASCII.GetBytes("OpusHead").CopyTo(head, 0);
            head[8] = 1;
            head[9] = (byte)encoder.NumChannels;
            head[10] = (byte)m_preSkip; head[11] = (byte)(m_preSkip >> 8);
            BitConverter.GetBytes((uint)inputSampleRate).CopyTo(head, 12);
            OggPages.Write(m_output, m_serial, m_sequence++, 0, 2, new List<byte[]> { head });
            OggPages.Write(m_output, m_serial, m_sequence++, 0, 0, new List<byte[]> { (fileTags ?? new OpusTags()).ToPacket() });
        }

        public bool IsFinalized { get; private set; }

        /// <summary>Takes 16-bit little-endian PCM bytes.</summary>
        public void WriteSamples(byte[] data, int offset, int count)
        {
            if (IsFinalized) throw new InvalidOperationException("The Opus stream is finalized");
            // The recorder's capture thread and its stop can both write: one call at a time.
            lock (m_frame)
            {
                for (int i = offset; i + 1 < offset + count; i += 2)
                {
                    m_frame[m_frameFill++] = (short)(data[i] | data[i + 1] << 8);
                    m_samplesIn++;
                    if (m_frameFill == m_frameSize) EncodeFrame();
                }
            }
        }

        /// <summary>Writes the packets encoded so far as a page.</summary>
        public void Flush()
        {
            WritePage(0);
            m_output.Flush();
        }

        /// <summary>Encodes what is left (padded with silence) and writes the last page.</summary>
        public void Finish()
        {
            if (IsFinalized) return;
            // Silence after the end lets the decoder's delay (pre-skip) bring the last samples out.
            int perChannel = m_frameSize / m_encoder.NumChannels;
            long needed = m_samplesIn / m_encoder.NumChannels + m_encoder.Lookahead;
            while ((long)m_packetsOut * perChannel < needed)
            {
                Array.Clear(m_frame, m_frameFill, m_frameSize - m_frameFill);
                m_frameFill = m_frameSize;
                EncodeFrame();
            }
            // The last page's granule ends the stream at the real sample count (RFC 7845 4.4).
            m_granule = m_preSkip + m_samplesIn / m_encoder.NumChannels * 48000 / m_inputRate;
            WritePage(4);
            m_output.Flush();
            IsFinalized = true;
        }

        private void EncodeFrame()
        {
            int perChannel = m_frameSize / m_encoder.NumChannels;
            int len = m_encoder.Encode(m_frame, perChannel, m_packet, m_packet.Length);
            byte[] packet = new byte[len];
            Buffer.BlockCopy(m_packet, 0, packet, 0, len);
            m_frameFill = 0;

            int lacing = 0;
            foreach (byte[] p in m_pagePackets) lacing += OggPages.Segments(p.Length);
            if (lacing + OggPages.Segments(len) > 255) WritePage(0);
            m_pagePackets.Add(packet);
            m_packetsOut++;
            m_granule += perChannel * 48000 / m_inputRate;
            if (m_pagePackets.Count >= PacketsPerPage) WritePage(0);
        }

        private void WritePage(byte flags)
        {
            if (m_pagePackets.Count == 0 && flags == 0) return;
            OggPages.Write(m_output, m_serial, m_sequence++, m_granule, flags, m_pagePackets);
            m_pagePackets.Clear();
        }
    }

    /// <summary>Decodes the packets of an Ogg Opus stream to 16-bit PCM, trimming pre-skip and end padding.</summary>
    public class OpusOggReadStream
    {
        private readonly IOpusDecoder m_decoder;
        private readonly OggPacketReader m_reader;
        private readonly short[] m_pcm;
        private int m_preSkip;
        private long m_pos48;

        public OpusOggReadStream(IOpusDecoder decoder, Stream oggFileInput)
        {
            m_decoder = decoder;
            if (oggFileInput.CanSeek) oggFileInput.Position = 0;
            m_reader = new OggPacketReader(oggFileInput);
            m_pcm = new short[decoder.SampleRate * 120 / 1000 * decoder.NumChannels];

            byte[] head = m_reader.NextPacket();
            if (head == null || head.Length < 19 || Encoding.ASCII.GetString(head, 0, 8) != "OpusHead")
                throw new InvalidDataException("Not an Ogg Opus stream");
            m_preSkip = head[10] | head[11] << 8;
            m_reader.NextPacket();   // OpusTags
        }

        public bool HasNextPacket => m_reader.HasPacket;

        /// <summary>Next packet decoded to 16-bit little-endian PCM bytes (may be empty where trimmed).</summary>
        public byte[] DecodeNextPacket()
        {
            byte[] packet = m_reader.NextPacket();
            if (packet == null) return null;
            int channels = m_decoder.NumChannels;
            int n = m_decoder.Decode(packet, m_pcm, m_pcm.Length / channels, false);

            long start = m_pos48;
            m_pos48 += (long)n * 48000 / m_decoder.SampleRate;
            long from = Math.Max(start, m_preSkip);
            long to = m_reader.EndOfStream ? Math.Min(m_pos48, m_reader.LastGranule) : m_pos48;
            int first = (int)((from - start) * m_decoder.SampleRate / 48000);
            int count = to > from ? (int)((to - from) * m_decoder.SampleRate / 48000) : 0;
            count = Math.Min(count, n - first);

            byte[] result = new byte[Math.Max(count, 0) * channels * 2];
            Buffer.BlockCopy(m_pcm, first * channels * 2, result, 0, result.Length);
            return result;
        }
    }
}
