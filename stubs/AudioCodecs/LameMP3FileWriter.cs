// Stands in for the maker's RALDEREN.Lame (MP3 encoding through native LAME): LameMP3FileWriter, here over Debian's libmp3lame.
using System;
using System.IO;
using System.Runtime.InteropServices;
using NAudio.Wave;

namespace RALDEREN.Lame
{
    /// <summary>A write-only stream: 16-bit or 32-bit float PCM written to it is encoded to an MP3 file at a constant bit rate.</summary>
    public class LameMP3FileWriter : Stream
    {
        private const string LameLib = "libmp3lame.so.0";
        private readonly Stream m_output;
        private readonly WaveFormat m_format;
        private IntPtr m_lame;
        private byte[] m_mp3 = new byte[8192];

        public LameMP3FileWriter(string outFileName, WaveFormat format, int bitRate, object id3 = null)
        {
            if (format.Encoding != WaveFormatEncoding.Pcm && format.Encoding != WaveFormatEncoding.IeeeFloat)
                throw new ArgumentException("Only PCM and IEEE float input can be encoded", nameof(format));
            m_format = format;
            m_lame = lame_init();
            lame_set_in_samplerate(m_lame, format.SampleRate);
            lame_set_num_channels(m_lame, format.Channels);
            lame_set_mode(m_lame, format.Channels == 1 ? 3 : 1);
            lame_set_brate(m_lame, bitRate);
            if (lame_init_params(m_lame) < 0)
            {
                lame_close(m_lame);
                m_lame = IntPtr.Zero;
                throw new ArgumentException("LAME cannot encode this format at this bit rate");
            }
            m_output = new FileStream(outFileName, FileMode.Create, FileAccess.Write);
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            int channels = m_format.Channels;
            bool isFloat = m_format.Encoding == WaveFormatEncoding.IeeeFloat;
            int frames = count / m_format.BlockAlign;
            EnsureMp3Buffer(frames);
            int encoded;
            if (isFloat)
            {
                float[] left = new float[frames], right = new float[frames];
                for (int i = 0; i < frames; i++)
                {
                    left[i] = BitConverter.ToSingle(buffer, offset + i * m_format.BlockAlign);
                    right[i] = channels > 1 ? BitConverter.ToSingle(buffer, offset + i * m_format.BlockAlign + 4) : left[i];
                }
                encoded = lame_encode_buffer_ieee_float(m_lame, left, right, frames, m_mp3, m_mp3.Length);
            }
            else
            {
                short[] left = new short[frames], right = new short[frames];
                for (int i = 0; i < frames; i++)
                {
                    left[i] = BitConverter.ToInt16(buffer, offset + i * m_format.BlockAlign);
                    right[i] = channels > 1 ? BitConverter.ToInt16(buffer, offset + i * m_format.BlockAlign + 2) : left[i];
                }
                encoded = lame_encode_buffer(m_lame, left, right, frames, m_mp3, m_mp3.Length);
            }
            if (encoded < 0) throw new IOException("LAME encoding failed: " + encoded);
            m_output.Write(m_mp3, 0, encoded);
        }

        private void EnsureMp3Buffer(int frames)
        {
            int needed = frames * 5 / 4 + 7200;
            if (m_mp3.Length < needed) m_mp3 = new byte[needed];
        }

        protected override void Dispose(bool disposing)
        {
            if (m_lame != IntPtr.Zero)
            {
                EnsureMp3Buffer(0);
                int flushed = lame_encode_flush(m_lame, m_mp3, m_mp3.Length);
                if (flushed > 0) m_output.Write(m_mp3, 0, flushed);
                // The Info tag frame at the start carries the frame count, delay and padding.
                int tag = (int)lame_get_lametag_frame(m_lame, m_mp3, (UIntPtr)m_mp3.Length);
                if (tag > 0 && tag <= m_mp3.Length)
                {
                    m_output.Position = 0;
                    m_output.Write(m_mp3, 0, tag);
                }
                m_output.Dispose();
                lame_close(m_lame);
                m_lame = IntPtr.Zero;
            }
            base.Dispose(disposing);
        }

        public override bool CanRead => false;
        public override bool CanSeek => false;
        public override bool CanWrite => true;
        public override long Length => throw new NotSupportedException();
        public override long Position { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
        public override void Flush() { }
        public override int Read(byte[] buffer, int offset, int count) { throw new NotSupportedException(); }
        public override long Seek(long offset, SeekOrigin origin) { throw new NotSupportedException(); }
        public override void SetLength(long value) { throw new NotSupportedException(); }

        [DllImport(LameLib)] private static extern IntPtr lame_init();
        [DllImport(LameLib)] private static extern int lame_set_in_samplerate(IntPtr gfp, int rate);
        [DllImport(LameLib)] private static extern int lame_set_num_channels(IntPtr gfp, int channels);
        [DllImport(LameLib)] private static extern int lame_set_mode(IntPtr gfp, int mode);
        [DllImport(LameLib)] private static extern int lame_set_brate(IntPtr gfp, int brate);
        [DllImport(LameLib)] private static extern int lame_init_params(IntPtr gfp);
        [DllImport(LameLib)] private static extern int lame_encode_buffer(IntPtr gfp, short[] left, short[] right, int samples, byte[] mp3buf, int size);
        [DllImport(LameLib)] private static extern int lame_encode_buffer_ieee_float(IntPtr gfp, float[] left, float[] right, int samples, byte[] mp3buf, int size);
        [DllImport(LameLib)] private static extern int lame_encode_flush(IntPtr gfp, byte[] mp3buf, int size);
        [DllImport(LameLib)] private static extern UIntPtr lame_get_lametag_frame(IntPtr gfp, byte[] buffer, UIntPtr size);
        [DllImport(LameLib)] private static extern int lame_close(IntPtr gfp);
    }
}
