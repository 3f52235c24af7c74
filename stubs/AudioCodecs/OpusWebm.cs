// Stands in for the maker's RALDEREN.Opus.WebmFile (WebM/Matroska Opus): OpusWebmWriteStream, OpusWebmReadStream over Concentus.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using Concentus;

namespace RALDEREN.Opus.WebmFile
{
    /// <summary>
    /// Encodes 16-bit PCM into WebM Opus: 20 ms SimpleBlocks in one-second clusters. Segment and
    /// clusters start with unknown sizes so the bytes can be streamed as written; on a seekable
    /// stream the sizes and the duration are filled in when a cluster closes and on Finish.
    /// </summary>
    public class OpusWebmWriteStream
    {
        private const int PacketsPerCluster = 50;
        private readonly IOpusEncoder m_encoder;
        private readonly Stream m_output;
        private readonly int m_inputRate;
        private readonly int m_frameSize;
        private readonly short[] m_frame;
        private int m_frameFill;
        private readonly byte[] m_packet = new byte[4000];
        private readonly long m_segmentData;
        private readonly long m_durationPos;
        private long m_clusterStart = -1;
        private long m_clusterTime;
        private int m_clusterPackets;
        private long m_packetsOut;
        private long m_samplesIn;

        public OpusWebmWriteStream(IOpusEncoder encoder, Stream outputStream, int inputSampleRate = 48000)
        {
            m_encoder = encoder;
            m_output = outputStream;
            m_inputRate = inputSampleRate;
            m_frameSize = inputSampleRate / 50 * encoder.NumChannels;
            m_frame = new short[m_frameSize];
            int preSkip = encoder.Lookahead * 48000 / encoder.SampleRate;

            Ebml.Master(m_output, 0x1A45DFA3, Ebml.UInt(0x4286, 1) + Ebml.UInt(0x42F7, 1) + Ebml.UInt(0x42F2, 4) + Ebml.UInt(0x42F3, 8)
                + Ebml.Text(0x4282, "webm") + Ebml.UInt(0x4287, 4) + Ebml.UInt(0x4285, 2));
            Ebml.Id(m_output, 0x18538067);
            m_segmentData = Ebml.UnknownSize(m_output);

            byte[] head = new byte[19];
            Encoding.ASCII.GetBytes("OpusHead").CopyTo(head, 0);
            head[8] = 1;
            head[9] = (byte)encoder.NumChannels;
            head[10] = (byte)preSkip; head[11] = (byte)(preSkip >> 8);
            BitConverter.GetBytes((uint)inputSampleRate).CopyTo(head, 12);

            string info = Ebml.UInt(0x2AD7B1, 1000000) + Ebml.Text(0x4D80, "Concentus") + Ebml.Text(0x5741, "RALDEREN");
            Ebml.Id(m_output, 0x1549A966);
            Ebml.Size(m_output, Ebml.Length(info) + 11);
            Ebml.Raw(m_output, info);
            Ebml.Id(m_output, 0x4489);
            Ebml.Size(m_output, 8);
            m_durationPos = m_output.CanSeek ? m_output.Position : -1;
            m_output.Write(new byte[8], 0, 8);

            string audio = Ebml.Float(0xB5, 48000) + Ebml.UInt(0x9F, (ulong)encoder.NumChannels);
            string track = Ebml.UInt(0xD7, 1) + Ebml.UInt(0x73C5, 1) + Ebml.UInt(0x83, 2) + Ebml.Text(0x86, "A_OPUS")
                + Ebml.Bytes(0x63A2, head) + Ebml.UInt(0x56AA, (ulong)preSkip * 1000000000UL / 48000) + Ebml.UInt(0x56BB, 80000000)
                + Ebml.Element(0xE1, audio);
            Ebml.Master(m_output, 0x1654AE6B, Ebml.Element(0xAE, track));
        }

        public bool IsFinalized { get; private set; }

        /// <summary>Takes 16-bit little-endian PCM bytes.</summary>
        public void WriteSamples(byte[] data, int offset, int count)
        {
            if (IsFinalized) throw new InvalidOperationException("The WebM stream is finalized");
            // The recorder's capture thread and its stop can both write: one call at a time.
            lock (m_frame)
            {
                for (int i = offset; i + 1 < offset + count; i += 2)
                {
                    m_frame[m_frameFill++] = (short)(data[i] | data[i + 1] << 8);
                    m_samplesIn++;
                    if (m_frameFill == m_frameSize) EncodeFrame(0);
                }
            }
        }

        /// <summary>Encodes what is left (padded with silence, marked as discard padding) and closes the file.</summary>
        public void Finish()
        {
            if (IsFinalized) return;
            // Silence after the end lets the decoder's delay (codec delay) bring the last samples
            // out; the last block says how much of it to drop.
            int perChannel = m_frameSize / m_encoder.NumChannels;
            long needed = m_samplesIn / m_encoder.NumChannels + m_encoder.Lookahead;
            long frames = (needed + perChannel - 1) / perChannel;
            while (m_packetsOut < frames)
            {
                Array.Clear(m_frame, m_frameFill, m_frameSize - m_frameFill);
                m_frameFill = m_frameSize;
                EncodeFrame(m_packetsOut + 1 == frames ? (frames * perChannel - needed) * 1000000000L / m_inputRate : 0);
            }
            CloseCluster();
            if (m_output.CanSeek)
            {
                long end = m_output.Position;
                m_output.Position = m_segmentData - 8;
                Ebml.SizeOf8(m_output, end - m_segmentData);
                m_output.Position = m_durationPos;
                double ms = m_samplesIn / m_encoder.NumChannels * 1000.0 / m_inputRate;
                byte[] d = BitConverter.GetBytes(ms);
                Array.Reverse(d);
                m_output.Write(d, 0, 8);
                m_output.Position = end;
            }
            m_output.Flush();
            IsFinalized = true;
        }

        private void EncodeFrame(long discardPaddingNs)
        {
            int perChannel = m_frameSize / m_encoder.NumChannels;
            int len = m_encoder.Encode(m_frame, perChannel, m_packet, m_packet.Length);
            m_frameFill = 0;

            long time = m_packetsOut * 20;
            if (m_clusterStart < 0 || m_clusterPackets >= PacketsPerCluster)
            {
                CloseCluster();
                Ebml.Id(m_output, 0x1F43B675);
                m_clusterStart = Ebml.UnknownSize(m_output);
                m_clusterTime = time;
                m_clusterPackets = 0;
                Ebml.Raw(m_output, Ebml.UInt(0xE7, (ulong)time));
            }
            byte[] block = new byte[4 + len];
            block[0] = 0x81;
            block[1] = (byte)((time - m_clusterTime) >> 8);
            block[2] = (byte)(time - m_clusterTime);
            block[3] = (byte)(discardPaddingNs > 0 ? 0 : 0x80);
            Buffer.BlockCopy(m_packet, 0, block, 4, len);
            if (discardPaddingNs > 0)
            {
                // The last block carries the padding to drop, in a BlockGroup.
                string group = Ebml.Bytes(0xA1, block) + Ebml.SInt(0x75A2, discardPaddingNs);
                Ebml.Raw(m_output, Ebml.Element(0xA0, group));
            }
            else
            {
                Ebml.Id(m_output, 0xA3);
                Ebml.Size(m_output, block.Length);
                m_output.Write(block, 0, block.Length);
            }
            m_clusterPackets++;
            m_packetsOut++;
        }

        private void CloseCluster()
        {
            if (m_clusterStart < 0 || !m_output.CanSeek) return;
            long end = m_output.Position;
            m_output.Position = m_clusterStart - 8;
            Ebml.SizeOf8(m_output, end - m_clusterStart);
            m_output.Position = end;
        }
    }

    /// <summary>Decodes the Opus blocks of a WebM stream to 16-bit PCM, trimming pre-skip and discard padding.</summary>
    public class OpusWebmReadStream : IDisposable
    {
        private readonly IOpusDecoder m_decoder;
        private readonly Queue<KeyValuePair<byte[], long>> m_blocks = new Queue<KeyValuePair<byte[], long>>();
        private readonly short[] m_pcm;
        private long m_skip;

        public OpusWebmReadStream(IOpusDecoder decoder, Stream webmFileInput)
        {
            m_decoder = decoder;
            m_pcm = new short[decoder.SampleRate * 120 / 1000 * decoder.NumChannels];
            if (webmFileInput.CanSeek) webmFileInput.Position = 0;
            MemoryStream ms = new MemoryStream();
            webmFileInput.CopyTo(ms);
            Parse(ms.ToArray());
        }

        public bool HasNextPacket => m_blocks.Count > 0;

        /// <summary>Next block decoded to 16-bit little-endian PCM bytes (may be empty where trimmed).</summary>
        public byte[] DecodeNextPacket()
        {
            if (m_blocks.Count == 0) return null;
            KeyValuePair<byte[], long> block = m_blocks.Dequeue();
            int channels = m_decoder.NumChannels;
            int n = m_decoder.Decode(block.Key, m_pcm, m_pcm.Length / channels, false);
            int first = (int)Math.Min(m_skip, n);
            m_skip -= first;
            int last = n - (int)(block.Value * m_decoder.SampleRate / 1000000000L);
            int count = Math.Max(last - first, 0);
            byte[] result = new byte[count * channels * 2];
            Buffer.BlockCopy(m_pcm, first * channels * 2, result, 0, result.Length);
            return result;
        }

        public void Dispose()
        {
            m_blocks.Clear();
        }

        private void Parse(byte[] data)
        {
            int pos = 0;
            byte[] pendingBlock = null;
            long pendingPadding = 0;
            while (pos < data.Length)
            {
                long id = Ebml.ReadVInt(data, ref pos, false);
                long size = Ebml.ReadVInt(data, ref pos, true);
                if (id < 0 || size == -2) break;
                // Master elements are entered in place (their sizes may be unknown).
                if (id == 0x18538067 || id == 0x1654AE6B || id == 0xAE || id == 0x1F43B675 || id == 0xA0)
                {
                    if (id == 0xA0 || id == 0x1F43B675) FlushBlock(ref pendingBlock, ref pendingPadding);
                    continue;
                }
                if (size < 0 || pos + size > data.Length) break;
                int start = pos;
                pos += (int)size;
                if (id == 0xA3 || id == 0xA1)
                {
                    FlushBlock(ref pendingBlock, ref pendingPadding);
                    int p = start;
                    long track = Ebml.ReadVInt(data, ref p, true);
                    if (track != 1) continue;
                    p += 3;
                    pendingBlock = new byte[start + size - p];
                    Buffer.BlockCopy(data, p, pendingBlock, 0, pendingBlock.Length);
                }
                else if (id == 0x75A2)
                {
                    long v = 0;
                    for (int i = 0; i < size; i++) v = (v << 8) | data[start + i];
                    if (size > 0 && size < 8 && (data[start] & 0x80) != 0) v -= 1L << (int)(8 * size);
                    pendingPadding = v;
                }
                else if (id == 0x63A2 && size >= 19)
                {
                    // OpusHead: its pre-skip (48 kHz samples) is what decoders drop at the start.
                    m_skip = (data[start + 10] | data[start + 11] << 8) * m_decoder.SampleRate / 48000;
                }
            }
            FlushBlock(ref pendingBlock, ref pendingPadding);
        }

        private void FlushBlock(ref byte[] block, ref long padding)
        {
            if (block != null) m_blocks.Enqueue(new KeyValuePair<byte[], long>(block, padding));
            block = null;
            padding = 0;
        }
    }

    /// <summary>EBML element writing and reading (elements built as Latin-1 strings of bytes).</summary>
    internal static class Ebml
    {
        private static readonly Encoding s_bytes = Encoding.GetEncoding(28591);

        internal static string Element(uint id, string content)
        {
            return IdText(id) + SizeText(s_bytes.GetByteCount(content)) + content;
        }

        internal static string UInt(uint id, ulong value)
        {
            int n = 1;
            while (n < 8 && (value >> (8 * n)) != 0) n++;
            char[] b = new char[n];
            for (int i = 0; i < n; i++) b[i] = (char)((value >> (8 * (n - 1 - i))) & 0xFF);
            return Element(id, new string(b));
        }

        internal static string SInt(uint id, long value)
        {
            char[] b = new char[8];
            for (int i = 0; i < 8; i++) b[i] = (char)((value >> (8 * (7 - i))) & 0xFF);
            return Element(id, new string(b));
        }

        internal static string Float(uint id, double value)
        {
            byte[] d = BitConverter.GetBytes(value);
            Array.Reverse(d);
            return Element(id, s_bytes.GetString(d));
        }

        internal static string Text(uint id, string value)
        {
            return Element(id, s_bytes.GetString(Encoding.UTF8.GetBytes(value)));
        }

        internal static string Bytes(uint id, byte[] value)
        {
            return Element(id, s_bytes.GetString(value));
        }

        internal static int Length(string element)
        {
            return s_bytes.GetByteCount(element);
        }

        internal static void Raw(Stream s, string bytes)
        {
            byte[] b = s_bytes.GetBytes(bytes);
            s.Write(b, 0, b.Length);
        }

        internal static void Master(Stream s, uint id, string content)
        {
            Raw(s, Element(id, content));
        }

        internal static void Id(Stream s, uint id)
        {
            Raw(s, IdText(id));
        }

        internal static void Size(Stream s, long size)
        {
            Raw(s, SizeText(size));
        }

        /// <summary>Writes the 8-byte unknown size and returns where the element's data starts.</summary>
        internal static long UnknownSize(Stream s)
        {
            s.Write(new byte[] { 0x01, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF }, 0, 8);
            return s.CanSeek ? s.Position : -1;
        }

        internal static void SizeOf8(Stream s, long size)
        {
            byte[] b = new byte[8];
            b[0] = 0x01;
            for (int i = 1; i < 8; i++) b[i] = (byte)(size >> (8 * (7 - i)));
            s.Write(b, 0, 8);
        }

        private static string IdText(uint id)
        {
            string t = "";
            for (uint v = id; v != 0; v >>= 8) t = (char)(v & 0xFF) + t;
            return t;
        }

        private static string SizeText(long size)
        {
            int n = 1;
            while (n < 8 && size >= (1L << (7 * n)) - 1) n++;
            char[] b = new char[n];
            for (int i = 0; i < n; i++) b[i] = (char)((size >> (8 * (n - 1 - i))) & 0xFF);
            b[0] = (char)(b[0] | (0x80 >> (n - 1)));
            return new string(b);
        }

        /// <summary>
        /// Reads an element id (marker kept) or a size (marker removed, -1 for unknown); -2 when the data ends first.
        /// </summary>
        internal static long ReadVInt(byte[] data, ref int pos, bool isSize)
        {
            if (pos >= data.Length) return -2;
            int first = data[pos];
            int n = 1;
            while (n <= 8 && (first & (0x80 >> (n - 1))) == 0) n++;
            if (n > 8 || pos + n > data.Length) return -2;
            long v = isSize ? first & (0xFF >> n) : first;
            bool allOnes = v == (0xFF >> n);
            for (int i = 1; i < n; i++)
            {
                v = (v << 8) | data[pos + i];
                allOnes &= data[pos + i] == 0xFF;
            }
            pos += n;
            return isSize && allOnes ? -1 : v;
        }
    }
}
