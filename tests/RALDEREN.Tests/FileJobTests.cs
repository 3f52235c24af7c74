/*
 * Runs the file and buffer conversions of clsRaldeRen on a spoken sentence from Audio.Speech and
 * checks the results with ffprobe. Audio.Stream gives codec and sample rate, and SameLength
 * compares duration with the source. Most tests encode a WAV, delete the source, then decode back
 * to the same path, so the read-back can only see the decoder's output. The two remote tests cut
 * an Ogg stream into 2010-byte chunks and feed them in order; the second does so through a
 * real-time dictation that is initialized and started before data arrives and stopped afterward.
 */
using System;
using System.IO;
using System.Linq;
using NAudio.Wave;
using Xunit;

namespace RALDEREN.Tests
{
    /// <summary>The file jobs of clsRaldeRen on speech made with espeak-ng; what they write is read back by ffprobe.</summary>
    public class FileJobTests
    {
        /// <summary>
        /// A new instance per test, sharing the process-wide logger.
        /// </summary>
        private readonly clsRaldeRen m_clsRaldeRen = new clsRaldeRen(Audio.Logger);

        private static void SameLength(double dblSeconds, string strFile)
        {
            // Accepts 0.1 s shorter to 0.3 s longer than the source; a 3.20 s sentence passes from
            // 3.10 to 3.50 s.
            Assert.InRange(Audio.Duration(strFile), dblSeconds - 0.1, dblSeconds + 0.3);
        }

        private static byte[] Pcm(string strWav)
        {
            // WaveFileReader.Length is the data chunk size, so this returns raw PCM without the
            // header; the byte count read is not checked.
            using (WaveFileReader r = new WaveFileReader(strWav))
            {
                byte[] data = new byte[r.Length];
                r.Read(data, 0, data.Length);
                return data;
            }
        }

        /// <summary>A stereo copy of the file, in a folder whose name holds "_wav".</summary>
        private static string Stereo(string strWav)
        {
            // Same file name as the source but inside Audio.Dir/stereo_wav; ffmpeg's -ac 2 copies
            // the mono channel into both, so the duration is unchanged.
            string stereo = Path.Combine(Directory.CreateDirectory(Path.Combine(Audio.Dir, "stereo_wav")).FullName, Path.GetFileName(strWav));
            Audio.Run("ffmpeg", "-nostdin -y -loglevel error -i \"" + strWav + "\" -ac 2 \"" + stereo + "\"");
            return stereo;
        }

        [Fact]
        public void OggVorbis_File_Encode_And_Decode()
        {
            string wav = Audio.Speech("vorbis", 16000);
            double d = Audio.Duration(wav);
            // EncodeOGGFile writes name.ogg beside the WAV and keeps 16000 Hz.
            Assert.True(m_clsRaldeRen.EncodeOGGFile(wav));
            string ogg = Path.ChangeExtension(wav, ".ogg");
            Assert.Equal("vorbis,16000", Audio.Stream(ogg));
            SameLength(d, ogg);

            // The source is deleted first so the WAV read next can only be the decoder's.
            File.Delete(wav);
            Assert.True(m_clsRaldeRen.DecodeOGGFile(ogg));
            Assert.Equal("pcm_s16le,16000", Audio.Stream(wav));
            SameLength(d, wav);
        }

        [Fact]
        public void OggVorbis_Buffers_Encode_And_Decode()
        {
            string wav = Audio.Speech("vorbisbuffer", 16000);
            double d = Audio.Duration(wav);
            string ogg1 = Path.Combine(Audio.Dir, "vorbisbuffer1.ogg");
            // EncodeOggBuffer takes either a whole WAV file image with its header, or raw PCM with
            // an explicit length; both must give the same codec, rate and duration.
            File.WriteAllBytes(ogg1, m_clsRaldeRen.EncodeOggBuffer(File.ReadAllBytes(wav)));
            string ogg2 = Path.Combine(Audio.Dir, "vorbisbuffer2.ogg");
            byte[] pcm = Pcm(wav);
            File.WriteAllBytes(ogg2, m_clsRaldeRen.EncodeOggBuffer(pcm, pcm.Length));
            foreach (string ogg in new[] { ogg1, ogg2 })
            {
                Assert.Equal("vorbis,16000", Audio.Stream(ogg));
                SameLength(d, ogg);
            }

            // DecodeOGGBuffer with a path returns a complete WAV image that WaveFileReader parses
            // from memory as 16000 Hz, 16-bit, mono.
            using (WaveFileReader r = new WaveFileReader(new MemoryStream(m_clsRaldeRen.DecodeOGGBuffer(ogg2))))
            {
                Assert.Equal(new WaveFormat(16000, 16, 1), r.WaveFormat);
                Assert.InRange(r.TotalTime.TotalSeconds, d - 0.1, d + 0.3);
            }
        }

        [Fact]
        public void ConvertInputFile_Brings_Other_Rates_To_16k_Ogg()
        {
            string wav = Audio.Speech("convert", 22050);
            double d = Audio.Duration(wav);
            // 22050 Hz input comes out as 16000 Hz Vorbis in name.ogg.
            Assert.True(m_clsRaldeRen.ConvertInputFile(wav));
            string ogg = Path.ChangeExtension(wav, ".ogg");
            Assert.Equal("vorbis,16000", Audio.Stream(ogg));
            SameLength(d, ogg);
            // The intermediate name_conv.wav must be gone after conversion.
            Assert.False(File.Exists(Path.Combine(Audio.Dir, "convert_conv.wav")));
        }

        [Fact]
        public void Opus_Encode_Convert_And_Decode()
        {
            string wav = Audio.Speech("opus", 16000);
            double d = Audio.Duration(wav);
            string opus = Path.ChangeExtension(wav, ".opus");
            Assert.True(m_clsRaldeRen.EncodeOPUSFile(wav));
            // The Opus stream reports 48000 Hz even though the input is 16000 Hz.
            Assert.Equal("opus,48000", Audio.Stream(opus));
            SameLength(d, opus);

            Assert.True(m_clsRaldeRen.EncodeOGGFile(wav));
            File.Delete(opus);
            // ConvertOGGtoOPUS writes name.opus from name.ogg; the old .opus was deleted, so the
            // length check reads the new file.
            Assert.True(m_clsRaldeRen.ConvertOGGtoOPUS(Path.ChangeExtension(wav, ".ogg")));
            SameLength(d, opus);

            byte[] pcm = Pcm(wav);
            // Given a target ending in .ogg, EncodeOPUSBuffer writes to the same name with .opus,
            // which is the file measured.
            Assert.True(m_clsRaldeRen.EncodeOPUSBuffer(pcm, Path.Combine(Audio.Dir, "opusbuffer.ogg")));
            SameLength(d, Path.Combine(Audio.Dir, "opusbuffer.opus"));

            string stereo = Stereo(wav);
            // Stereo input is accepted and written as stereo_wav/name.opus.
            Assert.True(m_clsRaldeRen.EncodeOPUSFile(stereo));
            SameLength(d, Path.ChangeExtension(stereo, ".opus"));

            File.Delete(wav);
            // Decoding writes name.wav as 16000 Hz 16-bit PCM, not at the 48000 Hz reported for
            // the Opus stream.
            Assert.True(m_clsRaldeRen.DecodeOPUSFile(opus));
            Assert.Equal("pcm_s16le,16000", Audio.Stream(wav));
            SameLength(d, wav);
        }

        [Fact]
        public void Webm_Encode_Convert_And_Decode()
        {
            string wav = Audio.Speech("webm", 16000);
            double d = Audio.Duration(wav);
            string webm = Path.ChangeExtension(wav, ".webm");
            // The WebM file also carries Opus, reported at 48000 Hz.
            Assert.True(m_clsRaldeRen.EncodeWebmFile(wav));
            Assert.Equal("opus,48000", Audio.Stream(webm));
            SameLength(d, webm);

            Assert.True(m_clsRaldeRen.EncodeOGGFile(wav));
            File.Delete(webm);
            Assert.True(m_clsRaldeRen.ConvertOGGtoWebm(Path.ChangeExtension(wav, ".ogg")));
            SameLength(d, webm);

            byte[] pcm = Pcm(wav);
            // As with Opus, the .ogg target name becomes .webm.
            Assert.True(m_clsRaldeRen.EncodeWebmBuffer(pcm, Path.Combine(Audio.Dir, "webmbuffer.ogg")));
            SameLength(d, Path.Combine(Audio.Dir, "webmbuffer.webm"));

            string stereo = Stereo(wav);
            Assert.True(m_clsRaldeRen.EncodeWebmFile(stereo));
            SameLength(d, Path.ChangeExtension(stereo, ".webm"));

            File.Delete(wav);
            Assert.True(m_clsRaldeRen.DecodeWebmFile(webm));
            Assert.Equal("pcm_s16le,16000", Audio.Stream(wav));
            SameLength(d, wav);
        }

        [Fact]
        public void Mp3_Encode_And_Decode()
        {
            string wav = Audio.Speech("mp3", 16000);
            double d = Audio.Duration(wav);
            // ConvertWavetoMP3 returns the path it wrote, name.mp3 beside the source; only the
            // codec is checked, not the rate.
            string mp3 = m_clsRaldeRen.ConvertWavetoMP3(wav);
            Assert.Equal(Path.ChangeExtension(wav, ".mp3"), mp3);
            Assert.StartsWith("mp3,", Audio.Stream(mp3));
            SameLength(d, mp3);

            File.Delete(wav);
            // ConvertMP3toWave returns the WAV path, recreated after the delete above.
            Assert.Equal(wav, m_clsRaldeRen.ConvertMP3toWave(mp3));
            Assert.StartsWith("pcm_s16le,", Audio.Stream(wav));
            SameLength(d, wav);

            // DecodeMP3File takes MP3 data kept under a .wav name and writes name_copy.wav.
            string mp3InWav = Path.Combine(Audio.Dir, "mp3data.wav");
            File.Copy(mp3, mp3InWav, true);
            Assert.True(m_clsRaldeRen.DecodeMP3File(mp3InWav));
            Assert.StartsWith("pcm_s16le,", Audio.Stream(Path.Combine(Audio.Dir, "mp3data_copy.wav")));
            SameLength(d, Path.Combine(Audio.Dir, "mp3data_copy.wav"));
        }

        [Fact]
        public void ConvertAudioStream_Takes_8k_To_16k()
        {
            byte[] pcm = Pcm(Audio.Speech("stream8k", 8000));       // longer than a second
            byte[] converted = m_clsRaldeRen.ConvertAudioStream(pcm);
            // Doubling the rate doubles the byte count, with up to 1000 bytes lost; 64000 bytes in
            // (4 s at 8 kHz, 16-bit) must give 127000 to 128000 bytes.
            Assert.InRange(converted.Length, pcm.Length * 2 - 1000, pcm.Length * 2);
        }

        [Fact]
        public void GetWaveInfo_Reads_The_Format_Tag()
        {
            // GetWaveInfo returns the header's format tag: Pcm for the plain file, MuLaw for
            // pcm_mulaw at 8000 Hz, and Unknown for a file with no WAV header.
            Assert.Equal(WaveFormatEncoding.Pcm, m_clsRaldeRen.GetWaveInfo(Audio.Speech("infopcm", 16000)));
            Assert.Equal(WaveFormatEncoding.MuLaw, m_clsRaldeRen.GetWaveInfo(Audio.Speech("infomulaw", 8000, "pcm_mulaw")));
            string text = Path.Combine(Audio.Dir, "info.txt");
            File.WriteAllText(text, "not audio");
            Assert.Equal(WaveFormatEncoding.Unknown, m_clsRaldeRen.GetWaveInfo(text));
        }

        [Fact]
        public void Celp_And_TrueSpeech_Fail_Without_Their_Codec()
        {
            // The file holds only a header with this tag and silence; GetWaveInfo reports the tag
            // as written, and each converter and loader returns false instead of throwing.
            string celp = Coded("celp", (WaveFormatEncoding)0x0120);
            Assert.Equal((WaveFormatEncoding)0x0120, m_clsRaldeRen.GetWaveInfo(celp));
            Assert.False(m_clsRaldeRen.ConvertPhilipsCelp(celp, Path.Combine(Audio.Dir, "celp_pcm.wav")));
            Assert.False(m_clsRaldeRen.LoadPhilipsCelp(celp));
            Assert.False(m_clsRaldeRen.LoadTrueSpeech(Coded("truespeech", WaveFormatEncoding.DspGroupTrueSpeech)));
        }

        private static string Coded(string strName, WaveFormatEncoding encoding)
        {
            string file = Path.Combine(Audio.Dir, strName + ".wav");
            // Custom header: 8000 Hz, one channel, 1000 average bytes per second, block align 32,
            // zero bits per sample; the 320 zero bytes are ten blocks.
            using (WaveFileWriter w = new WaveFileWriter(file, WaveFormat.CreateCustomFormat(encoding, 8000, 1, 1000, 32, 0)))
            {
                w.Write(new byte[320], 0, 320);
            }
            return file;
        }

        [Fact]
        public void Remote_Ogg_Audio_Decodes_Chunk_By_Chunk()
        {
            byte[] pcm = Pcm(Audio.Speech("remote", 16000));
            // The fixed 2010-byte chunks take no account of Ogg page boundaries.
            byte[] ogg = m_clsRaldeRen.EncodeOggBuffer(pcm, pcm.Length);
            MemoryStream decoded = new MemoryStream();
            // A 25000-byte stream gives 13 chunks, the last one 880 bytes.
            for (int offset = 0; offset < ogg.Length; offset += 2010)
            {
                byte[] chunk = ogg.Skip(offset).Take(2010).ToArray();
                byte[] part = m_clsRaldeRen.DecodeOGGBuffer(chunk, chunk.Length);
                // A chunk may yield no PCM yet; a null result is skipped.
                if (part != null) decoded.Write(part, 0, part.Length);
            }
            // Ends the chunked decoding after the last chunk.
            m_clsRaldeRen.DecodeOGGBufferDone();
            // The decoded total may be 20% short to 5% long of the original PCM.
            Assert.InRange(decoded.Length, pcm.Length * 0.8, pcm.Length * 1.05);
        }
    
        [Fact]
        public void Remote_Audio_In_Through_EncodedDataAvailable()
        {
            byte[] pcm = Pcm(Audio.Speech("remotert", 16000));
            byte[] ogg = m_clsRaldeRen.EncodeOggBuffer(pcm, pcm.Length);
            // The remote-audio flag is set before the recording is initialized and started;
            // EncodedDataAvailable then receives the same 2010-byte chunks.
            m_clsRaldeRen.IsCitrixAudio = true;
            Assert.True(m_clsRaldeRen.InitializeNewRecording(Globals.DictationType.RealTime, "remotert_out.wav"));
            Assert.True(m_clsRaldeRen.StartCitrixDictation());
            for (int offset = 0; offset < ogg.Length; offset += 2010)
            {
                byte[] chunk = ogg.Skip(offset).Take(2010).ToArray();
                m_clsRaldeRen.EncodedDataAvailable(chunk, chunk.Length);
            }
            // The encoded data returned is exactly the bytes fed, concatenated in order, while the
            // ASR data holds their decoded PCM within the same 80–105% range.
            Assert.Equal(ogg, m_clsRaldeRen.GetOPUSAudioData());
            Assert.InRange(m_clsRaldeRen.GetASRAudioData().Length, pcm.Length * 0.8, pcm.Length * 1.05);
            // Stopping with true succeeds and leaves the device state Stopped.
            Assert.True(m_clsRaldeRen.StopCitrixDictation(true));
            Assert.Equal(Globals.AudioState.Stopped, m_clsRaldeRen.DeviceAudioState);
        }
    }
}
