// Stands in for the Ogg container code the maker kept beside its Opus and Vorbis wrappers: Ogg pages (RFC 3533), their CRC, writing and reading.
using System.Collections.Generic;
using System.IO;

namespace RALDEREN.Opus.Oggfile
{
    internal static class OggPages
    {
        private static readonly uint[] s_crcTable = MakeTable();

        private static uint[] MakeTable()
        {
            uint[] table = new uint[256];
            for (uint i = 0; i < 256; i++)
            {
                uint r = i << 24;
                for (int j = 0; j < 8; j++)
                    r = (r & 0x80000000) != 0 ? (r << 1) ^ 0x04C11DB7 : r << 1;
                table[i] = r;
            }
            return table;
        }

        internal static uint Crc(byte[] data, int offset, int count)
        {
            uint crc = 0;
            for (int i = offset; i < offset + count; i++)
                crc = (crc << 8) ^ s_crcTable[((crc >> 24) ^ data[i]) & 0xFF];
            return crc;
        }

        /// <summary>Lacing values a packet of this length takes.</summary>
        internal static int Segments(int length)
        {
            return length / 255 + 1;
        }

        /// <summary>Writes whole packets as one page. Flags: 2 first page, 4 last page.</summary>
        internal static void Write(Stream output, int serial, int sequence, long granule, byte flags, List<byte[]> packets)
        {
            List<byte> lacing = new List<byte>();
            int bodyLength = 0;
            foreach (byte[] packet in packets)
            {
                for (int n = packet.Length; ; n -= 255)
                {
                    lacing.Add((byte)(n >= 255 ? 255 : n));
                    if (n < 255) break;
                }
                bodyLength += packet.Length;
            }

            byte[] page = new byte[27 + lacing.Count + bodyLength];
            page[0] = (byte)'O'; page[1] = (byte)'g'; page[2] = (byte)'g'; page[3] = (byte)'S';
            page[5] = flags;
            for (int i = 0; i < 8; i++) page[6 + i] = (byte)(granule >> (8 * i));
            for (int i = 0; i < 4; i++) page[14 + i] = (byte)(serial >> (8 * i));
            for (int i = 0; i < 4; i++) page[18 + i] = (byte)(sequence >> (8 * i));
            page[26] = (byte)lacing.Count;
            lacing.CopyTo(page, 27);
            int pos = 27 + lacing.Count;
            foreach (byte[] packet in packets)
            {
                System.Buffer.BlockCopy(packet, 0, page, pos, packet.Length);
                pos += packet.Length;
            }
            uint crc = Crc(page, 0, page.Length);
            for (int i = 0; i < 4; i++) page[22 + i] = (byte)(crc >> (8 * i));
            output.Write(page, 0, page.Length);
        }

        /// <summary>
        /// Length of the whole page starting at offset, 0 if it is not all there yet, -1 if no page starts there.
        /// </summary>
        internal static int PageLength(byte[] data, int offset, int count)
        {
            if (count < 27) return count >= 4 && !IsCapture(data, offset) ? -1 : 0;
            if (!IsCapture(data, offset)) return -1;
            int nSegs = data[offset + 26];
            if (count < 27 + nSegs) return 0;
            int length = 27 + nSegs;
            for (int i = 0; i < nSegs; i++) length += data[offset + 27 + i];
            return count < length ? 0 : length;
        }

        private static bool IsCapture(byte[] data, int offset)
        {
            return data[offset] == 'O' && data[offset + 1] == 'g' && data[offset + 2] == 'g' && data[offset + 3] == 'S';
        }

        /// <summary>Granule position of the page at offset.</summary>
        internal static long Granule(byte[] data, int offset)
        {
            long g = 0;
            for (int i = 7; i >= 0; i--) g = (g << 8) | data[offset + 6 + i];
            return g;
        }
    }

    /// <summary>Reads the packets of one logical Ogg stream in order, joining packets that span pages.</summary>
    internal class OggPacketReader
    {
        private readonly Stream m_stream;
        private readonly Queue<byte[]> m_packets = new Queue<byte[]>();
        private readonly MemoryStream m_partial = new MemoryStream();
        private int m_serial;
        private bool m_serialKnown;

        internal OggPacketReader(Stream stream)
        {
            m_stream = stream;
        }

        /// <summary>Granule position of the last page read; on the last page, the end of the stream.</summary>
        internal long LastGranule { get; private set; }

        /// <summary>True once the page flagged as the last one has been read.</summary>
        internal bool EndOfStream { get; private set; }

        internal bool HasPacket
        {
            get
            {
                while (m_packets.Count == 0 && !EndOfStream && ReadPage()) { }
                return m_packets.Count > 0;
            }
        }

        internal byte[] NextPacket()
        {
            return HasPacket ? m_packets.Dequeue() : null;
        }

        private bool ReadPage()
        {
            byte[] header = new byte[27];
            if (ReadFully(header, 27) < 27) return false;
            if (header[0] != 'O' || header[1] != 'g' || header[2] != 'g' || header[3] != 'S')
                throw new InvalidDataException("Not an Ogg page");
            byte[] lacing = new byte[header[26]];
            if (ReadFully(lacing, lacing.Length) < lacing.Length) return false;
            int bodyLength = 0;
            foreach (byte b in lacing) bodyLength += b;
            byte[] body = new byte[bodyLength];
            if (ReadFully(body, bodyLength) < bodyLength) return false;

            int serial = header[14] | header[15] << 8 | header[16] << 16 | header[17] << 24;
            if (!m_serialKnown) { m_serial = serial; m_serialKnown = true; }
            if (serial != m_serial) return true;

            if ((header[5] & 1) == 0) m_partial.SetLength(0);
            int pos = 0;
            foreach (byte b in lacing)
            {
                m_partial.Write(body, pos, b);
                pos += b;
                if (b < 255)
                {
                    m_packets.Enqueue(m_partial.ToArray());
                    m_partial.SetLength(0);
                }
            }
            LastGranule = OggPages.Granule(header, 0);
            if ((header[5] & 4) != 0) EndOfStream = true;
            return true;
        }

        private int ReadFully(byte[] buffer, int count)
        {
            int total = 0;
            while (total < count)
            {
                int n = m_stream.Read(buffer, total, count - total);
                if (n <= 0) break;
                total += n;
            }
            return total;
        }
    }
}
