/*
 * Converts audio files between formats and starts microphone capture in several dictation modes
 * for clsRaldeRen. The loaders decode a file into the shared in-memory stream m_memWavStream
 * through a new m_memWriter and expose it as m_rawSource. The converters read a file, transform it
 * with NAudio resampling, ACM, Media Foundation, the LAME writer or the OGG/Opus/WebM helpers, and
 * write a new file or buffer. The Record methods share instance state: they call StartDictation
 * when there is no device or no running dictation, prepare an optional volume boost chain, the
 * output encoder or an insert-point split, then call m_waveIn.StartRecording and update
 * DeviceAudioState. Conversion failures are logged and return a failure value. Recording failures
 * rethrow RaldeRenException and report any other exception through RaiseErrorCondition.
 */
using System;
using System.IO;
using RALDEREN.Lame;
using RALDEREN.Opus.Oggfile;
using RALDEREN.Opus.WebmFile;
using NAudio.Wave.SampleProviders;
using Concentus.Structs; using Concentus.Enums;
using NAudio.Utils;
using MXLOGGING;
using NAudio.Wave.Compression;

using RALDEREN.Vorbis;
using RALDEREN.Vorbis.OggVorbis;

namespace RALDEREN
{
    public partial class clsRaldeRen
    {
        /// <summary>
        /// Decodes the input file with Media Foundation and copies the decoded bytes after the
        /// first 512 through a new WaveFileWriter into m_memWavStream. It then creates m_rawSource
        /// over that stream in the decoder's format. Returns true on success and false on any
        /// exception. m_memWavStream must already exist, because the writer wraps it.
        /// </summary>
        private bool LoadMp3Wav(string v_strInputFileName)
        {
            NAudio.Wave.Mp3FileReader mp3Reader = null;
            NAudio.Wave.WaveStream converted = null;
            MemoryStream memMP3EncodedData = null;
            byte[] bytMp3Buffer = null;

            Globals.clsMxLogging.UpdateActivityLog(940682, "Enter", Globals.cnsLevelWeight0);   
            
            try
            {                
                // The whole file is read into memory first, so the Media Foundation reader works
                // on a MemoryStream and does not hold the file open while decoding.
                using (MemoryStream memInBuff = new MemoryStream(System.IO.File.ReadAllBytes(v_strInputFileName)))
                {
                    using (NAudio.Wave.StreamMediaFoundationReader readerInput = new NAudio.Wave.StreamMediaFoundationReader(memInBuff))
                    {
                        // The buffer is sized to the reader's reported decoded length in bytes of
                        // readerInput.WaveFormat, and a single Read call is used to fill it.
                        bytMp3Buffer = new byte[readerInput.Length];
                        readerInput.Position = 0;
                        readerInput.Read(bytMp3Buffer, 0, bytMp3Buffer.Length);
                        
                        memMP3EncodedData = new MemoryStream();
                        // IgnoreDisposeStream keeps m_memWavStream open when m_memWriter is
                        // disposed, so the same memory stream can go on backing m_rawSource.
                        m_memWriter = new NAudio.Wave.WaveFileWriter(new NAudio.Utils.IgnoreDisposeStream(m_memWavStream), readerInput.WaveFormat);
                        memMP3EncodedData.Write(bytMp3Buffer, 0, bytMp3Buffer.Length);

                        //It takes some wav format info from the beginning of the mp3 file, which we need to take out
                        memMP3EncodedData.Position= 512;
                        // CopyTo pushes the bytes from position 512 to the end through the
                        // WaveFileWriter, which writes them as sample data and adds them to its
                        // data length. For example, a 100,000-byte decode leaves 99,488 bytes in
                        // the writer.
                        memMP3EncodedData.CopyTo(m_memWriter);
                        memMP3EncodedData.Flush();

                        // m_rawSource reads m_memWavStream as raw samples in the decoded format;
                        // RecordStandard later relies on its TotalTime and SetPosition.
                        m_rawSource = new NAudio.Wave.RawSourceWaveStream(m_memWavStream, readerInput.WaveFormat);

                        return true;
                    }
                }
            }
            catch (NAudio.MmException ex)
            {
                // Only NoDriver gets a log entry; any other MmException also returns false, but
                // without logging.
                if (ex.Result == NAudio.MmResult.NoDriver)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940683, "There is no driver for the conversion available", Globals.cnsLevelWeight1, 4);
                    return false;
                }
                return false;
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940684, "Exception loading MP3 encoded WAV file", Globals.cnsLevelWeight1, ex);
                return false;
            }
            finally
            {
                if (converted != null)
                {
                    converted.Dispose();
                    converted = null;
                }
                if (mp3Reader != null)
                {
                    mp3Reader.Dispose();
                    mp3Reader = null;
                }
                if (memMP3EncodedData != null)
                {
                    memMP3EncodedData.Dispose();
                    memMP3EncodedData = null;
                }
                if (bytMp3Buffer != null)
                {
                    bytMp3Buffer = null;
                }
            }

            return true;
        }        

        /// <summary>
        /// Converts a WAV file to PCM with WaveFormatConversionStream.CreatePcmStream and loads it
        /// the way LoadMp3Wav does. All converted bytes are read, the first 512 are skipped, the
        /// rest go through a new m_memWriter over m_memWavStream, and m_rawSource is created over
        /// that stream. Returns false on any failure.
        /// </summary>
        public bool LoadTrueSpeech(string v_strInputFileName)
        {
            NAudio.Wave.WaveStream mss = null;
            NAudio.Wave.WaveStream converted = null;
            byte[] bytTSBuffer;
            // Both the writer and m_rawSource use this fixed 8000 Hz, 16-bit, mono format rather
            // than converted.WaveFormat, so the PCM bytes are read as 16,000 bytes per second.
            NAudio.Wave.WaveFormat outFormat = new NAudio.Wave.WaveFormat(8000, 16, 1);

            Globals.clsMxLogging.UpdateActivityLog(940444, "Enter", Globals.cnsLevelWeight0);
            
            try
            {
                mss = new NAudio.Wave.WaveFileReader(v_strInputFileName);
                // CreatePcmStream asks ACM for a PCM form of the source format; when no codec is
                // installed for it, an MmException with NoDriver is raised and handled below.
                converted = NAudio.Wave.WaveFormatConversionStream.CreatePcmStream(mss);

                bytTSBuffer = new byte[converted.Length];
                converted.Position = 0;
                converted.Read(bytTSBuffer, 0, bytTSBuffer.Length);

                MemoryStream tsTestData = new MemoryStream();
                // A new writer replaces m_memWriter, wrapped in IgnoreDisposeStream so that
                // m_memWavStream outlives it.
                m_memWriter = new NAudio.Wave.WaveFileWriter(new NAudio.Utils.IgnoreDisposeStream(m_memWavStream), outFormat);

                tsTestData.Write(bytTSBuffer, 0, bytTSBuffer.Length);

                //It takes some wav format info from the beginning of the mp3 file, which we need to take out
                tsTestData.Position = 512;
                tsTestData.CopyTo(m_memWriter);
                tsTestData.Flush();

                m_rawSource = new NAudio.Wave.RawSourceWaveStream(m_memWavStream, outFormat);
                
                return true;
            }
            catch (NAudio.MmException ex)
            {
                if (ex.Result == NAudio.MmResult.NoDriver)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940442, "There is no driver for the TrueSpeech conversion available", Globals.cnsLevelWeight1, 4);
                    return false;
                }
                return false;
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940443, "Exception converting TrueSpeech file", Globals.cnsLevelWeight1, ex);
                return false;
            }
            finally
            {
                outFormat = null;
                // The finally block runs on every path, including after the return in try. It
                // disposes only the file reader and the conversion stream, while m_memWavStream,
                // m_memWriter and m_rawSource stay alive for later use.
                if (mss != null)
                {
                    mss.Dispose();
                    mss = null;
                }
                if (converted != null)
                {
                    converted.Dispose();
                    converted = null;
                }

            }

            return true;
        }

        /// <summary>
        /// Resample the given wav file to 8k or 16k where needed and encode it to OGG
        /// </summary>
        /// <param name="v_strInputFileName"></param>
        /// <returns></returns>
        public bool ConvertInputFile(string v_strInputFileName)
        {
            bool blnResampleFile;
            bool blnEncodeFile;
            bool blnFormatWav;
            bool blnGood8k;
            int intSampleRate;
            int intBitRate;
            string strTempFilename;

            Globals.clsMxLogging.UpdateActivityLog(940196, "Enter", Globals.cnsLevelWeight0);

            // The defaults assume a 16 kHz, 16-bit file that needs resampling. The header read
            // below overwrites the rate and bit depth, and the branches then clear blnResampleFile
            // where no work is needed.
            blnResampleFile = true;
            blnEncodeFile = true;
            blnFormatWav = true;
            blnGood8k = false;

            intSampleRate = 16000;
            intBitRate = 16;

            // The temp file sits next to the input, so rec\note.wav gives rec\note_conv.wav. A
            // file already at that path is overwritten by the writer and deleted after encoding.
            strTempFilename = Path.Combine(Path.GetDirectoryName(v_strInputFileName), Path.GetFileNameWithoutExtension(v_strInputFileName) + "_conv.wav");

            try
            {
                using (NAudio.Wave.WaveFileReader incoming = new NAudio.Wave.WaveFileReader(v_strInputFileName))
                {
                    // Only the encoding tag is tested, and any non-PCM encoding clears
                    // blnFormatWav. That flag matters only on the 8 kHz branch.
                    if (incoming.WaveFormat.Encoding != NAudio.Wave.WaveFormatEncoding.Pcm)
                    {
                        blnFormatWav = false;
                    }
                    intSampleRate = incoming.WaveFormat.SampleRate;
                    intBitRate = incoming.WaveFormat.BitsPerSample;

                    int intNumChannels = incoming.WaveFormat.Channels;
                }

                // At 8000 Hz, a 16-bit PCM file is used as it is, and any other 8 kHz file is
                // resampled to 8000 Hz through SampleToWaveProvider8. At 16000 Hz the file is used
                // as it is, whatever its encoding or bit depth. Every other rate, such as 44100
                // Hz, is resampled to 16000 Hz, 16-bit. blnGood8k stays true for every 8 kHz
                // input, whether resampled or not.
                if (intSampleRate == 8000)
                {
                    blnGood8k = true;
                    
                    if ((blnFormatWav) && (intBitRate == 16))
                    {
                        //We are done, no need to do anything
                        blnResampleFile = false;
                    }
                    else
                    {
                        //Convert it to 8 bit 8k
                        Globals.clsMxLogging.UpdateActivityLog(940238, "ReSample file", Globals.cnsLevelWeight0);
                        // AudioFileReader yields float samples, which WdlResamplingSampleProvider
                        // converts to the target rate before SampleToWaveProvider8 packs them into
                        // bytes.
                        using (NAudio.Wave.AudioFileReader incomingFile = new NAudio.Wave.AudioFileReader(v_strInputFileName, false))
                        {
                            SampleToWaveProvider8 swp = new SampleToWaveProvider8(new NAudio.Wave.SampleProviders.WdlResamplingSampleProvider(incomingFile, 8000));

                            using (NAudio.Wave.WaveFileWriter waveWriter = new NAudio.Wave.WaveFileWriter(strTempFilename, swp.WaveFormat))
                            {
                                // Each read asks for one second of output. For a mono source at
                                // 8000 Hz and 8 bits, that is 8000 bytes.
                                byte[] bytWAVBuffer = new byte[swp.WaveFormat.AverageBytesPerSecond];
                                while (true)
                                {
                                    // Read returns 0 only when the resampled source is exhausted,
                                    // which ends the loop; leaving the using blocks then completes
                                    // the WAV header and closes the temp file.
                                    int bytecount = swp.Read(bytWAVBuffer, 0, bytWAVBuffer.Length);
                                    if (bytecount > 0)
                                    {
                                        waveWriter.Write(bytWAVBuffer, 0, bytecount);
                                    }
                                    else
                                    {
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }
                else
                {
                    if (intSampleRate != 16000)
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940197, "ReSample file", Globals.cnsLevelWeight0);
                        using (NAudio.Wave.AudioFileReader incomingFile = new NAudio.Wave.AudioFileReader(v_strInputFileName, false))
                        {
                            // SampleToWaveProvider16 turns the resampled floats into 16-bit PCM.
                            // For a mono source, each read below then asks for 32,000 bytes, one
                            // second at 16 kHz.
                            SampleToWaveProvider16 swp = new SampleToWaveProvider16(new   NAudio.Wave.SampleProviders.WdlResamplingSampleProvider(incomingFile, 16000));

                            using (NAudio.Wave.WaveFileWriter waveWriter = new NAudio.Wave.WaveFileWriter(strTempFilename, swp.WaveFormat))
                            {
                                byte[] bytWAVBuffer = new byte[swp.WaveFormat.AverageBytesPerSecond];
                                while (true)
                                {
                                    int bytecount = swp.Read(bytWAVBuffer, 0, bytWAVBuffer.Length);
                                    if (bytecount > 0)
                                    {
                                        waveWriter.Write(bytWAVBuffer, 0, bytecount);
                                    }
                                    else
                                    {
                                        break;
                                    }
                                }
                            }

                        }
                    }
                    else
                    {
                        // sample rate is 16000, we don't need to resample
                        blnResampleFile = false;
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure while reading the header or resampling returns false before encoding
                // begins.
                Globals.clsMxLogging.UpdateActivityLog(940188, "Exception converting audio file.", Globals.cnsLevelWeight1, ex);
                return false;
            }

            try
            {
                // When a temp file was written, it is encoded and the original path is passed as
                // the second argument. Otherwise the original file is encoded with null in that
                // place. blnGood8k is passed through in both cases.
                if (blnResampleFile)
                {
                    EncodeOGGFile(strTempFilename, v_strInputFileName, blnGood8k);
                }
                else
                {
                    EncodeOGGFile(v_strInputFileName, null, blnGood8k);
                }
                // The temp file is deleted only after EncodeOGGFile returns. When no resampling
                // happened, the file does not exist and nothing is deleted.
                if (System.IO.File.Exists(strTempFilename))
                {
                    System.IO.File.Delete(strTempFilename);
                }
            }
            catch(Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940189, "Exception encoding converted file to OGG.", Globals.cnsLevelWeight1, ex);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Decodes the OGG file to a PCM byte array with DecodeOGGBuffer and hands it, with the
        /// same path, to EncodeOPUSBuffer. An exception from either step is logged and gives false.
        /// </summary>
        public bool ConvertOGGtoOPUS(string v_strInputFileName)
        {
            byte[] bytOGGPCMData = null;
            
            Globals.clsMxLogging.UpdateActivityLog(940578, "Enter", Globals.cnsLevelWeight0);

            try
            {
                bytOGGPCMData = DecodeOGGBuffer(v_strInputFileName);
                EncodeOPUSBuffer(bytOGGPCMData, v_strInputFileName);
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940577, "Exception converting OGG to OPUS files.", Globals.cnsLevelWeight1, ex);
                return false;
            }

            return true;
        }
        /// <summary>
        /// Follows the same two steps as ConvertOGGtoOPUS, but sends the decoded PCM to
        /// EncodeWebmBuffer. Its failure log text is the same as the Opus one.
        /// </summary>
        public bool ConvertOGGtoWebm(string v_strInputFileName)
        {
            byte[] bytOGGPCMData = null;

            Globals.clsMxLogging.UpdateActivityLog(940631, "Enter", Globals.cnsLevelWeight0);

            try
            {
                bytOGGPCMData = DecodeOGGBuffer(v_strInputFileName);
                EncodeWebmBuffer(bytOGGPCMData, v_strInputFileName);
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940650, "Exception converting OGG to OPUS files.", Globals.cnsLevelWeight1, ex);
                return false;
            }

            return true;
        }


        /// <summary>
        /// Resamples one buffer of raw 8 kHz, 16-bit, mono PCM to 16 kHz, 16-bit, mono with an ACM
        /// stream and returns the converted bytes. The input must fit in cvtStream.SourceBuffer;
        /// otherwise BlockCopy throws. Any failure is logged and gives null. For example, 1600
        /// input bytes (800 samples) come back as roughly 3200 bytes.
        /// </summary>
        public byte[] ConvertAudioStream(byte[] v_memInputBuffer)
        {
            int intInput = 0;
            int intConverted = 0;

            byte[] bytConvertedBuffer = null;
            
            Globals.clsMxLogging.UpdateActivityLog(940392, "Enter", Globals.cnsLevelWeight0);

            try
            {
                AcmStream cvtStream = new AcmStream(new NAudio.Wave.WaveFormat(8000, 16, 1), new NAudio.Wave.WaveFormat(16000, 16, 1));

                System.Buffer.BlockCopy(v_memInputBuffer, 0, cvtStream.SourceBuffer, 0, v_memInputBuffer.Length);
                
                // Convert returns how many bytes it produced in DestBuffer and reports the source
                // bytes it consumed in intInput. Only the produced count is used, so the result is
                // exactly intConverted bytes long.
                intConverted = cvtStream.Convert(v_memInputBuffer.Length, out intInput);

                bytConvertedBuffer = new byte[intConverted];
                System.Buffer.BlockCopy(cvtStream.DestBuffer, 0, bytConvertedBuffer, 0, intConverted);
                
                cvtStream.Dispose();
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940391, "Exception converting audio stream.", Globals.cnsLevelWeight1, ex);
                return bytConvertedBuffer;
            }

            return bytConvertedBuffer;
        }

        /// <summary>
        /// Opens the file only to read the encoding tag from its WAV header, and returns Unknown
        /// when the file cannot be opened or parsed.
        /// </summary>
        public NAudio.Wave.WaveFormatEncoding GetWaveInfo(string v_strInputFileName)
        {
            NAudio.Wave.WaveFormatEncoding ret = NAudio.Wave.WaveFormatEncoding.Unknown;

            try
            {
                using (NAudio.Wave.WaveFileReader input = new NAudio.Wave.WaveFileReader(v_strInputFileName))
                {
                    ret = input.WaveFormat.Encoding;
                }
            }
            catch(Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940389, "There was a problem reading the encoding on the file ", Globals.cnsLevelWeight1, ex);
                return ret;
            }

            return ret;
        }


        /// <summary>
        /// Converts a WAV file to PCM through the ACM codec chosen by CreatePcmStream.
        /// CreateWaveFile reads the conversion stream to its end and writes a complete WAV file to
        /// strOutputFileName. Returns false on failure; NoDriver and non-ACM exceptions are logged,
        /// other MmException results are not.
        /// </summary>
        public bool ConvertPhilipsCelp(string strInputFileName, string strOutputFileName)
        {
            try
            {
                using (NAudio.Wave.WaveFileReader input = new NAudio.Wave.WaveFileReader(strInputFileName))
                {
                    using (NAudio.Wave.WaveStream converted = NAudio.Wave.WaveFormatConversionStream.CreatePcmStream(input))
                    {
                        NAudio.Wave.WaveFileWriter.CreateWaveFile(strOutputFileName, converted);
                    }
                }
            }
            catch (NAudio.MmException ex)
            {
                if (ex.Result == NAudio.MmResult.NoDriver)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940386, "There is no driver for the CELP conversion available", Globals.cnsLevelWeight1, 4);
                    return false;
                }
                return false;
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940387, "Exception converting CELP file", Globals.cnsLevelWeight1, ex);
                return false;
            }

            return true;
        }


        /// <summary>
        /// Encodes a WAV file to MP3 at 128 kbps with the LAME writer, in the sample format
        /// AudioFileReader delivers. The output path replaces a trailing .wav in any letter case,
        /// so Note.WAV becomes Note.mp3; a name without that ending is left unchanged. Returns the
        /// output path, or "" on failure.
        /// </summary>
        public string ConvertWavetoMP3(string strInputFileName)
        {
            int _bitRate = 128; // desired bit rate.  Most common choice is 128.
            string strOutputFileName = System.Text.RegularExpressions.Regex.Replace(strInputFileName, "\\.wav$", ".mp3", System.Text.RegularExpressions.RegexOptions.IgnoreCase);

            try
            {
                using (NAudio.Wave.AudioFileReader input = new NAudio.Wave.AudioFileReader(strInputFileName, false))
                {
                    using (RALDEREN.Lame.LameMP3FileWriter output = new RALDEREN.Lame.LameMP3FileWriter(strOutputFileName, input.WaveFormat, _bitRate, null))
                    {
                        input.CopyTo(output);
                    }
                }
            }
            catch(Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940388, "Exception converting wave file to MP3", Globals.cnsLevelWeight1, ex);
                return "";
            }

            return strOutputFileName;
        }
        
        /// <summary>
        /// Decodes an MP3 into a PCM WAV file with Media Foundation, after reading the whole input
        /// into memory. A trailing .mp3 in any letter case becomes .wav. Returns the new path, or
        /// "" on failure, and logs under the same event number as ConvertWavetoMP3.
        /// </summary>
        public string ConvertMP3toWave(string strInputFileName)
        {
            string strOutputFileName = System.Text.RegularExpressions.Regex.Replace(strInputFileName, "\\.mp3$", ".wav", System.Text.RegularExpressions.RegexOptions.IgnoreCase);

            try
            {
                using (MemoryStream memInBuff = new MemoryStream(System.IO.File.ReadAllBytes(strInputFileName)))
                {
                    using (NAudio.Wave.StreamMediaFoundationReader readerInput = new NAudio.Wave.StreamMediaFoundationReader(memInBuff))
                    {
                        NAudio.Wave.WaveFileWriter.CreateWaveFile(strOutputFileName, readerInput);
                    }
                }
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940388, "Exception converting MP3 file to Wave", Globals.cnsLevelWeight1, ex);
                return "";
            }

            return strOutputFileName;
        }

        /// <summary>
        /// Starts standard dictation capture on the shared m_memWavStream. In insert mode with a
        /// valid position, the audio after the insert point is moved into m_memRemnantStream and
        /// the main stream is cut there. At the end of a stream, silence is appended instead. In
        /// every case recording then starts.
        /// </summary>
        public void RecordStandard()
        {
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940061, "Enter", Globals.cnsLevelWeight0);

                // StartDictation runs only when no capture device exists or no dictation is
                // running; a running dictation keeps its device and state.
                if ((m_waveIn == null) || (!InDictation))
                {
                    StartDictation((int)Globals.DictationType.Standard);
                }


                m_blnTimeLimitReached = false;

                if (m_blnBoost)
                {
                    // The boost chain uses a fixed 16 kHz, 16-bit, mono buffer followed by a
                    // volume stage at m_fltBoostLevel. RecordULaw and RecordRealtime use the
                    // device's own format here instead.
                    m_bufferedWaveProvider = new NAudio.Wave.BufferedWaveProvider(new NAudio.Wave.WaveFormat(16000, 16, 1));
                    m_volumeWaveProvider16 = new NAudio.Wave.VolumeWaveProvider16(m_bufferedWaveProvider);
                    m_volumeWaveProvider16.Volume = m_fltBoostLevel;
                }


                if ((m_lngPosition >= 0) && (m_rawSource != null) && (this.InsertMode))
                {
                    // TimeSpan.Minutes is the minutes part (0 to 59), not the total. So 35 minutes
                    // gives 35 and raises the notice, while 65 minutes gives 5 and does not. When
                    // the notice is raised, no split happens, but recording still starts below.
                    TimeSpan tm = TimeSpan.FromMilliseconds(m_rawSource.TotalTime.TotalMilliseconds);

                    if (tm.Minutes >= 30)
                    {
                        RaiseStandardJobLengthNotice(2);
                    }
                    else
                    {
                        byte[] bytOrig = new byte[m_memWavStream.Length];
                        m_lngInsPos = m_lngPosition;
                        byte[] bytWAV;
                        // The tail size depends on where m_memWavStream.Position stands: at 0,
                        // everything after the first 64 bytes; at the end, nothing; at the insert
                        // position, everything from there; otherwise everything from m_lngInsPos,
                        // after moving Position there. For example, Length 100,064 and insert
                        // 40,064 with Position elsewhere gives 60,000 bytes.
                        if (m_memWavStream.Position == 0)
                        {
                            bytWAV = new byte[(int)m_memWavStream.Length - 64];
                            m_memWavStream.Position = 64;
                        }
                        else if (m_memWavStream.Position == m_memWavStream.Length)
                        {
                            bytWAV = new byte[0];
                        }
                        else if (m_lngPosition == m_memWavStream.Position)
                        {
                            bytWAV = new byte[(int)m_memWavStream.Length -  m_lngPosition];
                        }
                        else
                        {
                            bytWAV = new byte[(int)m_memWavStream.Length - m_lngInsPos];
                            m_memWavStream.Position = m_lngInsPos;
                        }

                        if (bytWAV.Length != 0)
                        {
                            // ToArray copies the whole stream whatever its Position, so the copy
                            // below uses Position as the source offset.
                            bytOrig = m_memWavStream.ToArray();
                            // The copy always starts at the current Position of m_memWavStream and
                            // runs to its end, so bytWAV must hold at least Length minus Position
                            // bytes. The sizes chosen above match it: Position was moved to byte 64
                            // or to the insert point wherever it did not already stand there.
                            System.Array.Copy(bytOrig, m_memWavStream.Position, bytWAV, 0, bytOrig.Length - m_memWavStream.Position);

                            m_memRemnantStream = new MemoryStream();
                            // The tail becomes the data of a second in-memory WAV that uses the
                            // main writer's format, so both parts share one sample layout.
                            m_memRemWriter = new NAudio.Wave.WaveFileWriter(new NAudio.Utils.IgnoreDisposeStream(m_memRemnantStream), m_memWriter.WaveFormat);
                            m_memRemWriter.Write(bytWAV, 0, bytWAV.Length);

                            // Cutting the length at Position removes the tail, so the main stream
                            // now ends at the insert point.
                            m_memWavStream.SetLength(m_memWavStream.Position);

                            //If we are not doing a re-construct, then we have to use the rawsource position method
                            m_rawSource.SetPosition(m_memWavStream.Length);
                        }
                        else //There is no more wav buffer, so we need to fill it with 300 millseconds of silence to give the bookmark somewhere to go
                        {
                            // 4800 zero bytes hold 2400 silent 16-bit samples, since zero is
                            // silence in 16-bit PCM.
                            byte[] bytSilence = new byte[4800];

                            for (int intCntr = 0; intCntr < bytSilence.Length; intCntr++)
                            {
                                bytSilence[intCntr] = 0x00;
                            }

                            // The zeros go straight into the stream, then Position moves back by
                            // 4800 and the same zeros go through m_memWriter over those bytes. The
                            // stream grows by 4800 only once, while the writer's data count also
                            // rises by 4800.
                            m_memWavStream.Position = m_memWavStream.Length;
                            m_memWavStream.Write(bytSilence, 0, bytSilence.Length);
                            m_memWavStream.Position = m_memWavStream.Length - bytSilence.Length;
                            m_memWriter.Write(bytSilence, 0, bytSilence.Length);
                        }
                    }
                }                            
                else if ((m_lngPosition >= 0) && (m_rawSource != null))
                {
                    // Outside insert mode, this runs only when m_intPosition equals the total time
                    // in milliseconds, that is, at the end of the audio. At any other position
                    // nothing changes before recording starts.
                    if (m_intPosition == m_rawSource.TotalTime.TotalMilliseconds)
                    {
                        TimeSpan tm = TimeSpan.FromMilliseconds(m_rawSource.TotalTime.TotalMilliseconds);

                        // Unlike the insert branch, raising the notice here does not stop the
                        // silence from being added.
                        if (tm.Minutes >= 30)
                        {
                            RaiseStandardJobLengthNotice(2);
                        }

                        // at end of file
                        // add 300 millseconds of silence to give the bookmark somewhere to go
                        byte[] bytSilence = new byte[4800];

                        for (int intCntr = 0; intCntr < bytSilence.Length; intCntr++)
                        {
                            bytSilence[intCntr] = 0x00;
                        }

                        m_memWavStream.Position = m_memWavStream.Length;
                        m_memWavStream.Write(bytSilence, 0, bytSilence.Length);
                        m_memWavStream.Position = m_memWavStream.Length - bytSilence.Length;
                        m_memWriter.Write(bytSilence, 0, bytSilence.Length);
                    }
                }
                

                long lngSize = 0;

                // The current output file size is read only for the log line, and a missing file
                // logs 0.
                if (System.IO.File.Exists(m_strOutFilename.ToString()))
                {
                    System.IO.FileInfo fi = new System.IO.FileInfo(m_strOutFilename.ToString());
                    lngSize = fi.Length;
                }

                Globals.clsMxLogging.UpdateActivityLog(940002, "Start Recording, file := " + m_strOutFilename.ToString() + ", CurrentSize:=" + lngSize.ToString(), Globals.cnsLevelWeight2, 4);

                // m_blnStartingRecord brackets the StartRecording call, and the handle it returns
                // is kept in m_iptWaveInHandle.
                m_blnStartingRecord = true;
                m_iptWaveInHandle = m_waveIn.StartRecording();

                // blnOpenSlow is checked after the start returns; RaiseRecordingSlow reports it,
                // but recording continues.
                if (m_waveIn.blnOpenSlow)
                {
                    RaiseRecordingSlow();
                }

                m_blnStartingRecord = false;
                // The state becomes Recording only after the device has started.
                DeviceAudioState = Globals.AudioState.Recording;
            }
            catch (RaldeRenException ex)
            {
                // An RaldeRenException goes on to the caller. Any other exception is logged,
                // wrapped and reported through RaiseErrorCondition rather than thrown.
                Globals.clsMxLogging.UpdateActivityLog(940058, "RaldeRen Exception while starting recording", Globals.cnsLevelWeight1, ex);
                throw;
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940030, "There was a problem recording a WAV file", Globals.cnsLevelWeight1, ex);
                RaldeRenException mEx = new RaldeRenException("Exception recording WAV", ex);
                RaiseErrorCondition(mEx);
            }            
        }

        /// <summary>
        /// Starts shortcut-mode capture into m_memULawStream. A new dictation gets an empty stream
        /// and m_intCurPosition 0, while a running dictation keeps both, so the new audio continues
        /// the existing data.
        /// </summary>
        private void RecordULaw()
        {
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940060, "Enter", Globals.cnsLevelWeight0);
                if (m_memULawStream != null)
                {
                    if (!InDictation)
                    {
                        // The old stream is emptied with SetLength(0) before its reference is
                        // replaced by a fresh stream.
                        m_memULawStream.SetLength(0);
                        m_memULawStream = null;
                        m_memULawStream = new MemoryStream();
                        m_intCurPosition = 0;
                    }
                }
                else
                {
                    m_memULawStream = new MemoryStream();
                    m_intCurPosition = 0;
                }

                if ((m_waveIn == null) || (!InDictation))
                {
                    StartDictation((int)Globals.DictationType.Shortcut);
                }

                if (m_blnBoost)
                {
                    // Unlike RecordStandard, the boost buffer takes m_waveIn's own format, so
                    // m_waveIn must be non-null by this point.
                    m_bufferedWaveProvider = new NAudio.Wave.BufferedWaveProvider(m_waveIn.WaveFormat);
                    m_volumeWaveProvider16 = new NAudio.Wave.VolumeWaveProvider16(m_bufferedWaveProvider);
                    m_volumeWaveProvider16.Volume = m_fltBoostLevel;
                }

                m_blnSoundDetected = false;
                m_blnStartofBuffer = false;
                // InsertMode is switched off, so shortcut recordings never take the insert-point
                // split.
                this.InsertMode = false;
                // The state is set to Recording before StartRecording. Both catch blocks reset it
                // to Stopped and clear m_blnStartingRecord, so a failed start leaves neither set.
                DeviceAudioState = Globals.AudioState.Recording;

                m_blnStartingRecord = true;
                m_iptWaveInHandle = m_waveIn.StartRecording();

                if (m_waveIn.blnOpenSlow)
                {
                    RaiseRecordingSlow();
                }

                m_blnStartingRecord = false;
            }
            catch (RaldeRenException ex)
            {
                 m_blnStartingRecord = false;
                 DeviceAudioState = Globals.AudioState.Stopped;

                 Globals.clsMxLogging.UpdateActivityLog(940059, "RaldeRen Exception while starting recording", Globals.cnsLevelWeight1, ex);
                 throw;
            }
            catch (Exception ex)
            {
                m_blnStartingRecord = false;
                DeviceAudioState = Globals.AudioState.Stopped;

                Globals.clsMxLogging.UpdateActivityLog(940031, "There was a problem recording uLaw", Globals.cnsLevelWeight1, ex);
                RaldeRenException mEx = new RaldeRenException("Exception recording uLaw", ex);
                RaiseErrorCondition(mEx);
            }
        }

        /// <summary>
        /// Starts real-time dictation that encodes into m_memOGGStream as WebM Opus or Ogg Vorbis,
        /// chosen by m_blnUseWebmAudio. The stream is recreated for a new dictation or after
        /// chunking is done, and the encoder also when listening is active. Then the device, boost
        /// chain and WAV writer are set up, capture starts, and the start time is stored.
        /// </summary>
        private void RecordRealtime()
        {
            string strCompression;

            if (m_blnUseWebmAudio)
            {
                strCompression = "webm";
            }
            else
            {
                strCompression = "OGG";
            }

            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940042, "Creating " + strCompression + " Audio Stream", Globals.cnsLevelWeight2);

                // An existing stream is kept while a dictation continues and chunking is not done,
                // so encoded data builds up across starts.
                if (m_memOGGStream != null)
                {
                    if ((!InDictation) || (m_blnChunkingDone))
                    {
                        m_memOGGStream.SetLength(0);
                        m_memOGGStream = null;
                        m_memOGGStream = new MemoryStream();
                        m_intCurPosition = 0;
                    }
                }
                else
                {
                    m_memOGGStream = new MemoryStream();
                }
                
                try
                {
                    // m_blnListenActive forces a new encoder even in the middle of a dictation,
                    // although the stream check above does not test it.
                    if ((!InDictation) || (m_blnChunkingDone) || (m_blnListenActive))
                    {
                        if (m_blnUseWebmAudio)
                        {
                            // The Opus encoder runs at 16 kHz mono in VoIP mode, with a 24 kbps
                            // variable-bitrate target and bandwidth capped at superwideband.
                            m_OpusWebmEncode = new OpusEncoder(16000, 1, OpusApplication.OPUS_APPLICATION_VOIP);
                            m_OpusWebmEncode.Bitrate = 24000;
                            m_OpusWebmEncode.MaxBandwidth = OpusBandwidth.OPUS_BANDWIDTH_SUPERWIDEBAND;
                            m_OpusWebmEncode.UseVBR = true;
                            m_WebmOpusOut = new OpusWebmWriteStream(m_OpusWebmEncode, m_memOGGStream, 16000);

                        }
                        else
                        {
                            // The output file name is added as a comment before StartEncode
                            // creates a new encoder state bound to m_memOGGStream.
                            m_encoderSetup.Comments.AddComment(m_strOutFilename);                            
                            m_encoderState = m_encoderSetup.StartEncode(m_memOGGStream);

                            m_blnEncoderFinished = false;

                            //Put 100 ms of silence at the beginning of the stream
                            byte[] bytBuffer = new byte[3200];
                            for (int intCntr = 0; intCntr < bytBuffer.Length; intCntr++)
                            {
                                bytBuffer[intCntr] = 0x00;
                            }
                            // The silence is encoded first, and FlushOgg then pushes the pending
                            // encoded data into m_memOGGStream straight away.
                            EncodeOggBuffer(bytBuffer, bytBuffer.Length);
                            m_encoderState.FlushOgg();
                        }
                    }
                    // m_lngSampleCount restarts on every call, even when the encoder is kept.
                    m_lngSampleCount = 0;

                }
                catch (Exception ex)
                {
                    // An encoder setup failure is reported here, but the rest of the setup
                    // continues and capture can still start.
                    Globals.clsMxLogging.UpdateActivityLog(940033, "There was a problem during " + strCompression + " encoder setup", Globals.cnsLevelWeight1, ex);
                    RaldeRenException mEx = new RaldeRenException("Exception setting up the " + strCompression + " encoder", ex);
                    RaiseErrorCondition(mEx);
                }

                if (m_waveIn == null)
                {
                    // The no-argument CreateWaveInDevice runs only when there is no device, before
                    // StartDictation may run.
                    CreateWaveInDevice();
                }
                
                if ((!InDictation)||(m_blnListenActive))
                {
                    StartDictation((int)Globals.DictationType.RealTime);                    
                }


                if (m_blnBoost)
                {
                    m_bufferedWaveProvider = new NAudio.Wave.BufferedWaveProvider(m_waveIn.WaveFormat);
                    m_volumeWaveProvider16 = new NAudio.Wave.VolumeWaveProvider16(m_bufferedWaveProvider);
                    m_volumeWaveProvider16.Volume = m_fltBoostLevel;
                }

                // The WAV writer over m_memWavStream is created only once, in the device's format,
                // and later calls reuse it; m_memWavStream is created first if it is missing.
                if (m_memWriter == null)
                {
                    if (m_memWavStream == null)
                    {
                        m_memWavStream = new MemoryStream();
                    }

                    m_memWriter = new NAudio.Wave.WaveFileWriter(new NAudio.Utils.IgnoreDisposeStream(m_memWavStream), m_waveIn.WaveFormat);
                } 
               

                m_blnSoundDetected = false;
                m_blnStartofBuffer = false;
                this.InsertMode = false;
                
                m_blnStartingRecord = true;
                // Here the state becomes Recording only after StartRecording returns; the catch
                // block resets it and m_blnStartingRecord on failure.
                m_iptWaveInHandle = m_waveIn.StartRecording();
                
                m_blnStartingRecord = false;
                DeviceAudioState = Globals.AudioState.Recording;

                if (m_waveIn.blnOpenSlow)
                {
                    RaiseRecordingSlow();
                }


                // The start timestamp uses local time from DateTime.Now.
                m_datStartingRecordingTimeStamp = System.DateTime.Now;

                Globals.clsMxLogging.UpdateActivityLog(940240, strCompression + " Audio Stream Created", Globals.cnsLevelWeight2);
            }
            catch (Exception ex)
            {
                m_blnStartingRecord = false;
                DeviceAudioState = Globals.AudioState.Stopped;
    
                Globals.clsMxLogging.UpdateActivityLog(940032, "There was a problem recording the " + strCompression + " stream ", Globals.cnsLevelWeight1, ex);
                RaldeRenException mEx = new RaldeRenException("Exception recording the " + strCompression + " stream ", ex);
                RaiseErrorCondition(mEx);
            }
        }

        /// <summary>
        /// Starts expert-mode dictation encoded into m_memOGGStream as Ogg Opus, WebM Opus or Ogg
        /// Vorbis, with m_blnUseOPUS taking priority over m_blnUseWebmAudio. In insert mode the WAV
        /// audio after the insert point is split off first, as in RecordStandard but always from
        /// m_lngInsPos. m_memOGGStream is used as it stands and is not created here.
        /// </summary>
        public void RecordExpert()
        {
            string strAudioType;

            if (m_blnUseOPUS)
            {
                strAudioType = "Opus";
            }
            else if (m_blnUseWebmAudio)
            {
                strAudioType = "webm";
            }
            else
            {
                strAudioType = "OGG";
            }

            try
            {
             
                Globals.clsMxLogging.UpdateActivityLog(940292, "Creating " + strAudioType.ToString() + " audio stream.", Globals.cnsLevelWeight0);

                if ((m_waveIn == null)||(!InDictation))
                {
                    StartDictation((int)Globals.DictationType.Expert);
                }

                // This requires a position above 0, where RecordStandard accepts 0, and there is
                // no length notice in this mode.
                if ((m_lngPosition > 0) && (m_rawSource != null) && (this.InsertMode))
                {
                    byte[] bytOrig = new byte[m_memWavStream.Length];

                    m_lngInsPos = m_lngPosition;

                    // The tail runs from byte m_lngInsPos to the end. For example, Length 50,000
                    // and insert 20,000 give a 30,000-byte tail, and the stream is then cut to
                    // 20,000 bytes.
                    byte[] bytWAV = new byte[(int)m_memWavStream.Length - m_lngInsPos];

                    bytOrig = m_memWavStream.ToArray();
                    System.Array.Copy(bytOrig, m_lngInsPos, bytWAV, 0, bytOrig.Length - m_lngInsPos);

                    m_memRemnantStream = new MemoryStream();
                    m_memRemWriter = new NAudio.Wave.WaveFileWriter(new NAudio.Utils.IgnoreDisposeStream(m_memRemnantStream), m_memWriter.WaveFormat);
                    m_memRemWriter.Write(bytWAV, 0, bytWAV.Length);

                    m_memWavStream.SetLength(m_lngInsPos);

                    //If we are not doing a re-construct, then we have to use the rawsource position method
                    m_rawSource.SetPosition(m_lngInsPos);
                }

                if (m_blnUseOPUS)
                {
                    // m_blnUseExpertOGG is cleared on both Opus paths and set only on the Vorbis
                    // path below.
                    m_blnUseExpertOGG = false;

                    m_stOpusEncode = new OpusEncoder(16000, 1, OpusApplication.OPUS_APPLICATION_VOIP);
                    m_stOpusEncode.Bitrate = 24000;
                    m_stOpusEncode.MaxBandwidth = OpusBandwidth.OPUS_BANDWIDTH_SUPERWIDEBAND;
                    m_stOpusEncode.UseVBR = true;

                    OpusTags sTags = new OpusTags();

                    // "RALDEREN" is stored under the comment key of the Opus tags, and the Ogg
                    // writer gets a 16 kHz input rate that matches the encoder.
                    sTags.Fields[sTags.Comment] = "RALDEREN";

                    m_OggOpusOut = new OpusOggWriteStream(m_stOpusEncode, m_memOGGStream, sTags, 16000);
                }
                else if(m_blnUseWebmAudio) 
                {
                    m_blnUseExpertOGG = false;
                    m_OpusWebmEncode = new OpusEncoder(16000, 1, OpusApplication.OPUS_APPLICATION_VOIP);
                    m_OpusWebmEncode.Bitrate = 24000;
                    m_OpusWebmEncode.MaxBandwidth = OpusBandwidth.OPUS_BANDWIDTH_SUPERWIDEBAND;
                    m_OpusWebmEncode.UseVBR = true;
                    m_WebmOpusOut = new OpusWebmWriteStream(m_OpusWebmEncode, m_memOGGStream, 16000);
                }
                else                                     
                {
                    m_blnUseExpertOGG = true;
                    m_encoderSetup.Comments.AddComment(m_strOutFilename);
                    
                    // The output name becomes a comment, and a new encoder state over
                    // m_memOGGStream replaces any earlier one.
                    m_encoderState = m_encoderSetup.StartEncode(m_memOGGStream);

                    m_blnEncoderFinished = false;

                    //Put 100 ms of silence at the beginning of the stream
                    byte[] bytBuffer = new byte[3200];
                    for (int intCntr = 0; intCntr < bytBuffer.Length; intCntr++)
                    {
                        bytBuffer[intCntr] = 0x00;
                    }
                    EncodeOggBuffer(bytBuffer, bytBuffer.Length);

                    m_encoderState.FlushOgg();
                }

                Globals.clsMxLogging.UpdateActivityLog(940257, "Start Recording, Expert Mode", Globals.cnsLevelWeight0);
                // Unlike the other Record methods except RecordListening, m_blnStartingRecord is
                // not set around this call.
                m_iptWaveInHandle = m_waveIn.StartRecording();

                DeviceAudioState = Globals.AudioState.Recording;

                if (m_waveIn.blnOpenSlow)
                {
                    RaiseRecordingSlow();
                }

                m_datStartingRecordingTimeStamp = System.DateTime.Now;
            }
            catch (RaldeRenException ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940258, "RaldeRen Exception while starting recording", Globals.cnsLevelWeight1, ex);
                throw;
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940259, "There was a problem recording a WAV file", Globals.cnsLevelWeight1, ex);
                RaldeRenException mEx = new RaldeRenException("Exception recording WAV", ex);
                RaiseErrorCondition(mEx);
            }
        }

        /// <summary>
        /// Starts local shortcut streaming capture into m_memWavStream. The stream is emptied and
        /// m_intCurPosition reset for a new dictation, and both are kept while one is running. No
        /// encoder or boost chain is set up. A failed start resets the state and flag as in
        /// RecordULaw.
        /// </summary>
        private void RecordLocalShortcutStreaming()
        {
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940260, "Enter", Globals.cnsLevelWeight0);
                if (m_memWavStream != null)
                {
                    if (!InDictation)
                    {
                        m_memWavStream.SetLength(0);
                        m_memWavStream = null;
                        m_memWavStream = new MemoryStream();
                        m_intCurPosition = 0;
                    }
                }
                else
                {
                    m_memWavStream = new MemoryStream();
                    m_intCurPosition = 0;
                }

                if ((m_waveIn == null) || (!InDictation))
                {
                    StartDictation((int)Globals.DictationType.LocalShortcutStreaming);
                }

                m_blnSoundDetected = false;
                m_blnStartofBuffer = false;

                m_blnStartingRecord = true;
                m_iptWaveInHandle = m_waveIn.StartRecording();

                DeviceAudioState = Globals.AudioState.Recording;
                m_blnStartingRecord = false;

                if (m_waveIn.blnOpenSlow)
                {
                    RaiseRecordingSlow();
                }
            }
            catch (RaldeRenException ex)
            {
                m_blnStartingRecord = false;
                DeviceAudioState = Globals.AudioState.Stopped;
                
                Globals.clsMxLogging.UpdateActivityLog(940261, "RaldeRen Exception while starting recording", Globals.cnsLevelWeight1, ex);
                throw;
            }
            catch (Exception ex)
            {
                m_blnStartingRecord = false;
                DeviceAudioState = Globals.AudioState.Stopped;

                Globals.clsMxLogging.UpdateActivityLog(940262, "There was a problem recording Local Shortcut Streaming", Globals.cnsLevelWeight1, ex);
                RaldeRenException mEx = new RaldeRenException("Exception recording ASR", ex);
                RaiseErrorCondition(mEx);
            }
        }

        /// <summary>
        /// Starts capture in listening mode: DeviceAudioState becomes Listening rather than
        /// Recording, set before StartRecording, and no buffers, encoders or boost chain are
        /// prepared.
        /// </summary>
        public void RecordListening()
        {
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940354, "Enter", Globals.cnsLevelWeight0);
                if ((m_waveIn == null) || (!InDictation))
                {
                    StartDictation((int)Globals.DictationType.Listening);
                }

                Globals.clsMxLogging.UpdateActivityLog(940337, "Start Recording, Listening Mode", Globals.cnsLevelWeight0);
                DeviceAudioState = Globals.AudioState.Listening;
                m_iptWaveInHandle = m_waveIn.StartRecording();

            }
            catch (RaldeRenException ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940338, "RaldeRen Exception while starting recording", Globals.cnsLevelWeight1, ex);
                throw;
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940339, "There was a problem recording a WAV file", Globals.cnsLevelWeight1, ex);
                RaldeRenException mEx = new RaldeRenException("Exception recording WAV", ex);
                RaiseErrorCondition(mEx);
            }
        }

        private bool CreateWaveInDevice(Globals.DictationType recType)
        {
            try
            {
                switch (recType)
                {
                    case Globals.DictationType.RealTime:
                    case Globals.DictationType.Standard:
                    case Globals.DictationType.Shortcut:
                    case Globals.DictationType.Expert:
                    case Globals.DictationType.Player:
                    case Globals.DictationType.LocalShortcutStreaming:
                    case Globals.DictationType.Listening:
                        break;
                }
            }
            catch(Exception ex)
            {
                throw new RaldeRenException("Exception creating the recording interface", ex);
            }

            return true;
        }
    }
}
