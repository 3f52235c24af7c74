/*
 * Streams and converts dictation audio between encoded and raw forms. EncodedDataAvailable takes
 * each incoming encoded chunk, decodes it to PCM through DecodeOGGBuffer, and optionally boosts
 * it. It then sends the audio to recognizer streams, WAV writers or level meters, depending on
 * m_CurrRecType. Along the way it tracks silence and recording length so it can raise notices.
 * FeedListeningstreams writes silence into the same recognizer streams while no audio arrives. The
 * Encode methods turn 16-bit PCM (raw or WAV) into Ogg Vorbis or Ogg Opus files or byte arrays.
 */
#region Directives

using System;
using System.IO;
using System.Text.RegularExpressions;

using NAudio.Wave;
using NAudio.Wave.Compression;
using NAudio.Wave.SampleProviders;
using RALDEREN.Vorbis;
using RALDEREN.Vorbis.OggVorbis;
using Concentus.Structs; using Concentus.Enums;
using RALDEREN.Opus.Oggfile;

#endregion


namespace RALDEREN
{
    public partial class clsRaldeRen : IDisposable
    {
        /// <summary>
        /// Loops until m_blnStopFeed is set, writing a block of zero bytes into the recognizer
        /// memory streams about every 50 ms, so readers of those streams keep getting data. Any
        /// exception ends the loop silently. The stop message is logged only if at least one pass
        /// ran.
        /// </summary>
        public void FeedListeningstreams()
        {
            bool success = false;
            // 3200 zero bytes is 100 ms of silence at the 16 kHz, 16-bit mono format used
            // elsewhere in this file.
            byte[] data = new byte[3200];

            for (int i = 0; i < data.Length; i++)
            {
                data[i] = 0;
            }

            try
            {
                // m_blnStopFeed is only read here, so another thread must set it to end the loop;
                // until then this call blocks its thread.
                while (!m_blnStopFeed)
                {
                    success = true;
                    // In LocalShortcutStreaming mode only the command stream is fed, and it gets
                    // two blocks per pass (200 ms at 16 kHz, 16-bit mono). The other modes give
                    // one block to each of the three listening streams.
                    if (m_CurrRecType == Globals.DictationType.LocalShortcutStreaming)
                    {
                        m_memCmdStrm.Write(data, 0, data.Length);
                        m_memCmdStrm.Write(data, 0, data.Length);
                    }
                    else
                    {
                        m_memAlwyLstnStrm.Write(data, 0, data.Length);
                        m_memCmboBxStrm.Write(data, 0, data.Length);
                        m_memSpellingStrm.Write(data, 0, data.Length);

                        // The command stream is fed only when local shortcuts are on, the same
                        // rule EncodedDataAvailable uses for decoded audio.
                        if (m_blnLocalShortcuts)
                        {
                            m_memCmdStrm.Write(data, 0, data.Length);
                        }
                    }

                    // Each pass writes 100 ms of silence and then waits about 50 ms, so silence is
                    // queued faster than real time.
                    System.Threading.Thread.Sleep(50);
                    Globals.clsMxLogging.UpdateActivityLog(940485, "Feeding listening streams", 5);
                }
            }
            catch
            {
            }

            // success is set inside the loop body, so it stays false when m_blnStopFeed was
            // already set on entry.
            if (success)
            {
                Globals.clsMxLogging.UpdateActivityLog(940511, "Silence feed stopped", 5);
            }
        }

        /// <summary>
        /// Handles one encoded chunk of intChunkSize bytes from byData, and picks its route by
        /// m_CurrRecType. Every branch except Tuning starts with the same steps: decode with
        /// DecodeOGGBuffer, return early if nothing decoded, and boost if m_blnBoost is set. Each
        /// branch catches and logs its own exceptions, so one bad chunk does not end the caller's
        /// stream. A type that matches no branch is ignored.
        /// </summary>
        public void EncodedDataAvailable(byte[] byData, int intChunkSize)
        {
            Globals.clsMxLogging.UpdateActivityLog(940459, "Enter", 3);

            // Shortcut mode: measure silence, update levels, then send the PCM either to the local
            // recognizer streams or, resampled and encoded, to m_memWriter.
            if (m_CurrRecType == Globals.DictationType.Shortcut)
            {
                Globals.clsMxLogging.UpdateActivityLog(940458, "Shortcut stream data available", 4);

                // Shortcut recording.
                byte[] buffTemp = new byte[intChunkSize];
                Array.Copy(byData, buffTemp, intChunkSize);

                try
                {
                    // DecodeOGGBuffer returns null when the chunk yields no PCM yet; that chunk is
                    // then dropped after logging.
                    byte[] decodedbuffer = DecodeOGGBuffer(byData, intChunkSize);

                    if (decodedbuffer == null)
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940450, "***** Nothing decoded", 5);
                        return;
                    }

                    WaveInEventArgs argsWave = new WaveInEventArgs(decodedbuffer, decodedbuffer.Length);

                    // With boost on, the chunk is queued into m_bufferedWaveProvider, and
                    // m_volumeWaveProvider16 is then read into the same array, so the decoded
                    // samples are overwritten in place before any later step sees them.
                    if (m_blnBoost)
                    {
                        m_bufferedWaveProvider.AddSamples(argsWave.Buffer, 0, argsWave.BytesRecorded);
                        m_volumeWaveProvider16.Read(argsWave.Buffer, 0, argsWave.BytesRecorded);
                    }

                    byte[] bytBuffer = argsWave.Buffer;
                    double dblSilenceMS = 0;
                    Globals.clsMxLogging.UpdateActivityLog(940308, "Enter", 4);
                    // CheckSilence returns the milliseconds of silence it found in this chunk;
                    // zero means the chunk held sound.
                    dblSilenceMS = CheckSilence(bytBuffer);

                    // The total resets on a chunk with sound, or when m_blnSoundDetected is set;
                    // that flag is cleared here so the next silent chunk starts a fresh count.
                    // Otherwise silence adds up. For example, with 100 ms per chunk, 30 silent
                    // chunks in a row reach 3000 ms.
                    if (dblSilenceMS == 0)
                    {
                        m_dblTotalMilliseconds = 0;
                    }
                    else if (m_blnSoundDetected)
                    {
                        m_dblTotalMilliseconds = 0;
                        m_blnSoundDetected = false;
                    }
                    else
                    {
                        m_dblTotalMilliseconds += dblSilenceMS;
                    }

                    // Shortcut mode uses a fixed 3000 ms threshold with notice type 3, unlike the
                    // configurable limits in Realtime mode.
                    if (m_dblTotalMilliseconds >= 3000) { RaiseSilenceDetected(3); }

                    // GetRecordingLevel receives the boosted buffer, so level readings reflect the
                    // gain.
                    GetRecordingLevel(argsWave);

                    // For Always Local and Local Commands, stream to the Local Recognizer...
                    if (m_blnLocalShortcuts)
                    {
                        // With local shortcuts on, the same PCM goes to all four recognizer
                        // streams, and m_memWriter is skipped.
                        m_memCmdStrm.Write(argsWave.Buffer, 0,
                                           argsWave.BytesRecorded);

                        m_memAlwyLstnStrm.Write(argsWave.Buffer, 0,
                                                argsWave.BytesRecorded);

                        m_memCmboBxStrm.Write(argsWave.Buffer, 0,
                                        argsWave.BytesRecorded);

                        m_memSpellingStrm.Write(argsWave.Buffer, 0,
                                                argsWave.BytesRecorded);
                    }
                    else if (m_memWriter != null)
                    {
                        // Resample the data before writing it to the local stream...

                        int outBytes = 0;

                        // A new ACM conversion from 16 kHz to 8 kHz, both 16-bit mono, is created
                        // for each chunk and disposed below. The decoded data is copied into its
                        // SourceBuffer, which must be large enough for the chunk.
                        var conversionStream = new AcmStream(new WaveFormat(16000, 16, 1), new WaveFormat(8000, 16, 1));
                        Buffer.BlockCopy(bytBuffer, 0, conversionStream.SourceBuffer, 0, bytBuffer.Length);
                        int sourceBytesConverted = conversionStream.Convert(bytBuffer.Length, out outBytes);

                        var reduced = new byte[sourceBytesConverted];

                        Buffer.BlockCopy(conversionStream.DestBuffer, 0, reduced, 0, sourceBytesConverted);

                        conversionStream.Dispose();

                        // Encode the data to u-Law...

                        var uLaw = Globals.uLawCodec.Encode(reduced, 0, reduced.Length);

                        // Flushing after each chunk makes the converted audio visible to readers
                        // of m_memWriter right away.
                        m_memWriter.Write(uLaw, 0, uLaw.Length);
                        m_memWriter.Flush();
                    }
                }
                catch (Exception excepErr)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940460, "Exception decoding OGG buffer for shortcut", 1, excepErr);
                }
            }
            else if (m_CurrRecType == Globals.DictationType.Listening)
            {
                // Listening mode only updates levels and feeds the three listening streams. It has
                // no silence tracking and does not use the command stream or any writer.
                Globals.clsMxLogging.UpdateActivityLog(940457, "Listening stream data available", 4);

                byte[] buffTemp = new byte[intChunkSize];
                Array.Copy(byData, buffTemp, intChunkSize);

                try
                {
                    byte[] decodedbuffer = DecodeOGGBuffer(byData, intChunkSize);

                    if (decodedbuffer == null)
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940536, "***** Nothing decoded", 5);
                        return;
                    }

                    WaveInEventArgs argsWave = new WaveInEventArgs(decodedbuffer, decodedbuffer.Length);
                    if (m_blnBoost)
                    {
                        m_bufferedWaveProvider.AddSamples(argsWave.Buffer, 0, argsWave.BytesRecorded);
                        m_volumeWaveProvider16.Read(argsWave.Buffer, 0, argsWave.BytesRecorded); // boost + read
                    }

                    GetRecordingLevel(argsWave);

                    m_memAlwyLstnStrm.Write(argsWave.Buffer, 0,
                        argsWave.BytesRecorded);

                    m_memCmboBxStrm.Write(argsWave.Buffer, 0,
                                    argsWave.BytesRecorded);

                    m_memSpellingStrm.Write(argsWave.Buffer, 0,
                                            argsWave.BytesRecorded);
                }
                catch (Exception excepErr)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940456, "Exception decoding OGG buffer for listening", 1, excepErr);
                }

            }
            else if (m_CurrRecType == Globals.DictationType.Realtime)
            {
                // Realtime mode: the raw encoded bytes are appended to m_memOGGStream before
                // decoding, so the encoded stream keeps the chunk even when decoding yields
                // nothing.
                Globals.clsMxLogging.UpdateActivityLog(940455, "Realtime OGG stream data available", 4);
                byte[] buffTemp = new byte[intChunkSize];
                Array.Copy(byData, buffTemp, intChunkSize);
                m_memOGGStream.Write(buffTemp, 0, intChunkSize);

                try
                {
                    byte[] decodedbuffer = DecodeOGGBuffer(byData, intChunkSize);

                    if (decodedbuffer == null)
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940537, "***** Nothing decoded", 5);
                        return;
                    }

                    // The recording start time is set once, on the first decoded chunk seen while
                    // m_intTmpOggbytes equals 6030; after that it is no longer MinValue.
                    if (m_datStartingRecordingTimeStamp == DateTime.MinValue && m_intTmpOggbytes == 6030)
                    {
                        m_datStartingRecordingTimeStamp = DateTime.Now; // Setting the time location where dictation is recorded
                        Globals.clsMxLogging.UpdateActivityLog(940483, "StartRecoding time: " + m_datStartingRecordingTimeStamp.ToString("HH:mm:ss.fff"), 4);
                    }

                    // From here on, Realtime mode uses the boosted samples for silence checks,
                    // levels, the WAV stream and all three listening streams.
                    WaveInEventArgs argsWave = new WaveInEventArgs(decodedbuffer, decodedbuffer.Length);
                    if (m_blnBoost)
                    {
                        m_bufferedWaveProvider.AddSamples(argsWave.Buffer, 0, argsWave.BytesRecorded);
                        m_volumeWaveProvider16.Read(argsWave.Buffer, 0, argsWave.BytesRecorded); // boost + read
                    }

                    double dblSilenceMS = 0;
                    byte[] bytBuffer = argsWave.Buffer;
                    Globals.clsMxLogging.UpdateActivityLog(940468, "Enter: Device state - " + DeviceAudioState, 4);
                    dblSilenceMS = CheckSilence(bytBuffer);

                    if (dblSilenceMS == 0)
                    {
                        m_dblTotalMilliseconds = 0;
                    }
                    else if (m_intPosition == 0 && !m_blnSoundDetected)
                    {
                        // Silence at position 0 before any sound marks the start of the recording.
                        // Only in that state can the initial-silence notices below fire.
                        m_blnStartofBuffer = true;
                        m_dblTotalMilliseconds += dblSilenceMS;
                    }
                    else
                    {
                        m_dblTotalMilliseconds += dblSilenceMS;
                    }

                    Globals.clsMxLogging.UpdateActivityLog(940473, "Sl Time : " + m_dblTotalMilliseconds + ", Sound: " + m_blnSoundDetected + ", Start of Buffer: " + m_blnStartofBuffer, 4);

                    // Once sound has been heard, the start-of-buffer state is cleared, so later
                    // silence counts only toward the trailing-silence rule.
                    if (m_blnSoundDetected == true) { m_blnStartofBuffer = false; }

                    // The first initial-silence notice fires on each chunk whose running total
                    // falls in a 1000 ms window starting at m_intInitialSilenceMSMsg1. For
                    // example, with a limit of 5000 and 100 ms chunks, totals from 5000 through
                    // 6000 each raise it.
                    if ((m_dblTotalMilliseconds >= m_intInitialSilenceMSMsg1 &&
                         m_dblTotalMilliseconds <= m_intInitialSilenceMSMsg1 + 1000) &&
                        !m_blnSoundDetected &&
                        m_blnStartofBuffer == true)
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940561, "-- *** Time : " + m_dblTotalMilliseconds + "ms **--", 4);
                        RaiseSilenceDetected(1);
                    }

                    // The second notice uses the same window rule with m_intInitialSilenceMSMsg2,
                    // and it also raises notice type 1.
                    if ((m_dblTotalMilliseconds >= m_intInitialSilenceMSMsg2 &&
                         m_dblTotalMilliseconds <= m_intInitialSilenceMSMsg2 + 1000) &&
                        !m_blnSoundDetected &&
                        m_blnStartofBuffer == true)
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940562, "-- *** Time : " + m_dblTotalMilliseconds + "ms **--", 4);
                        RaiseSilenceDetected(1);
                    }


                    // Notice type 2 fires either after m_intMaxInitialSilenceMS of leading silence
                    // with no sound, or when silence after sound reaches exactly
                    // m_intMaxSilenceMS.
                    if ((m_dblTotalMilliseconds >= m_intMaxInitialSilenceMS &&
                         !m_blnSoundDetected &&
                         m_blnStartofBuffer == true) ||
                        (m_dblTotalMilliseconds == m_intMaxSilenceMS &&
                         m_blnSoundDetected &&
                         m_blnStartofBuffer != true))
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940563, "Silence time : " + m_dblTotalMilliseconds, 4);
                        RaiseSilenceDetected(2);
                    }

                    GetRecordingLevel(argsWave);

                    // m_memWavStream gets the boosted PCM and is flushed per chunk, alongside the
                    // three listening streams.
                    m_memWavStream.Write(argsWave.Buffer, 0, argsWave.BytesRecorded);
                    m_memWavStream.Flush();

                    m_memAlwyLstnStrm.Write(argsWave.Buffer, 0,
                        argsWave.BytesRecorded);

                    m_memCmboBxStrm.Write(argsWave.Buffer, 0,
                                    argsWave.BytesRecorded);

                    m_memSpellingStrm.Write(argsWave.Buffer, 0,
                                            argsWave.BytesRecorded);

                }
                catch (Exception excepErr)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940452, "Exception decoding OGG buffer for real time dictation", 1, excepErr);
                }


            }
            else if (m_CurrRecType == Globals.DictationType.Standard)
            {
                // Standard mode writes the PCM to a WAV file and to m_memWriter. It also tracks
                // recording length against 25- and 30-minute limits.
                Globals.clsMxLogging.UpdateActivityLog(940451, "Standard stream data available", 4);
                // Cleared when the 30-minute limit is reached, so ProcessPositionInformation is
                // skipped for that chunk.
                bool bCorrectTimeInterval = true;
                byte[] buffTemp = new byte[intChunkSize];
                Array.Copy(byData, buffTemp, intChunkSize);


                try
                {
                    byte[] decodedbuffer = DecodeOGGBuffer(byData, intChunkSize);

                    if (decodedbuffer == null)
                    {
                        // While nothing has decoded and m_intTmpOggbytes is below 4020, the WAV
                        // writer is created early so the output file exists. A creation failure
                        // leaves m_waveWriter null, and a later chunk tries again.
                        if (m_intTmpOggbytes < 4020)
                        {
                            try
                            {
                                if (m_waveWriter == null)
                                {
                                    m_waveWriter =
                                new WaveFileWriter(
                                    Path.Combine(
                                        Globals.strStandardModeDictationPath,
                                        m_strOutFilename),
                                    new WaveFormat(16000, 16, 1));
                                }
                            }
                            catch (Exception excepErr)
                            {
                                Globals.clsMxLogging.UpdateActivityLog(940474, "File write error: " + excepErr.Message, 4);
                                m_waveWriter = null;
                            }
                        }

                        Globals.clsMxLogging.UpdateActivityLog(940538, "***** Nothing decoded", 5);
                        return;
                    }

                    WaveInEventArgs argsWave = new WaveInEventArgs(decodedbuffer, decodedbuffer.Length);
                    if (m_blnBoost)
                    {
                        m_bufferedWaveProvider.AddSamples(argsWave.Buffer, 0, argsWave.BytesRecorded);
                        m_volumeWaveProvider16.Read(argsWave.Buffer, 0, argsWave.BytesRecorded); // boost + read
                    }


                    TimeSpan ttThisBufferLength;
                    if (m_memWriter != null)
                    {
                        // Duration of this chunk from its byte count. At 16 kHz, 16-bit mono the
                        // rate is 32000 bytes per second, so a 3200-byte buffer adds 100 ms.
                        // Without m_memWriter the rate of 16 kHz, 16-bit mono is used instead.
                        ttThisBufferLength = TimeSpan.FromSeconds((double)argsWave.Buffer.Length / m_memWriter.WaveFormat.AverageBytesPerSecond);
                    }
                    else
                    {
                        ttThisBufferLength = TimeSpan.FromSeconds((double)argsWave.Buffer.Length / new WaveFormat(16000, 16, 1).AverageBytesPerSecond);
                    }


                    TimeSpan ttExistingRecordingLength = new TimeSpan();
                    double dblTotalLengthMS = 0;
                    // In insert mode the audio already held in m_memRemWriter counts toward the
                    // length; otherwise it adds nothing.
                    if (m_memRemWriter != null && InsertMode)
                    {
                        ttExistingRecordingLength = TimeSpan.FromSeconds((double)m_memRemWriter.Length / m_memRemWriter.WaveFormat.AverageBytesPerSecond);
                    }
                    else
                    {
                        ttExistingRecordingLength = TimeSpan.FromMilliseconds(0);
                    }

                    // Total length = m_rawSource total time + the m_memRemWriter part + this
                    // chunk. For example, 60000 ms + 2000 ms + 100 ms = 62100 ms. Without
                    // m_rawSource it stays 0.
                    if (m_rawSource != null)
                    {
                        dblTotalLengthMS = m_rawSource.TotalTime.TotalMilliseconds +
                                           ttExistingRecordingLength.TotalMilliseconds +
                                           ttThisBufferLength.TotalMilliseconds;
                    }

                    TimeSpan ttTotalLength = TimeSpan.FromMilliseconds(dblTotalLengthMS);
                    TimeSpan ttNewCurrentTime = new TimeSpan();

                    // The new current time is the playback position of m_rawSource plus this
                    // chunk. It stays zero when there is no m_rawSource.
                    if (m_rawSource != null)
                    {
                        ttNewCurrentTime = TimeSpan.FromMilliseconds(m_rawSource.CurrentTime.TotalMilliseconds +
                                                                     ttThisBufferLength.TotalMilliseconds);
                    }

                    TimeSpan ttCurrentLength;

                    // When not inserting, the limits are checked against the position reached;
                    // when inserting, against the whole recording length.
                    if (!InsertMode)
                    {
                        ttCurrentLength = ttNewCurrentTime;
                    }
                    else
                    {
                        ttCurrentLength = ttTotalLength;
                    }


                    if (m_CurrRecType == Globals.DictationType.Standard)
                    {
                        // Minutes is the TimeSpan minutes part, so the 25-minute notice fires only
                        // for lengths from 25:00.000 to 25:00.100. With chunks of about 100 ms,
                        // that is usually one chunk.
                        if (ttCurrentLength.Minutes == 25 &&
                            ttCurrentLength.Seconds < 1 &&
                            ttCurrentLength.Milliseconds <= 100)
                        {
                            Globals.clsMxLogging.UpdateActivityLog(940462, "Standard recording is at 25 minutes: " + m_intLength, 4);
                            RaiseStandardJobLengthNotice(1);
                        }

                        // m_blnTimeLimitReached makes the 30-minute notice fire only once, even
                        // though later chunks still pass the Minutes check.
                        if (ttCurrentLength.Minutes >= 30 && !m_blnTimeLimitReached)
                        {
                            m_blnTimeLimitReached = true;
                            Globals.clsMxLogging.UpdateActivityLog(940441, "Standard recording is at 30 minutes, stop the recording: " + m_intLength, 4);
                            RaiseStandardJobLengthNotice(2);
                            bCorrectTimeInterval = false;
                        }
                    }

                    try
                    {
                        // The writer is created lazily as 16 kHz, 16-bit mono, and each chunk
                        // is flushed so the file on disk stays current. A write failure is logged,
                        // and the chunk still goes to m_memWriter.
                        if (m_waveWriter == null)
                        {
                            m_waveWriter =
                                new WaveFileWriter(
                                    Path.Combine(
                                        Globals.strStandardModeDictationPath,
                                        m_strOutFilename),
                                    new WaveFormat(16000, 16, 1));
                            m_waveWriter.Write(argsWave.Buffer, 0, argsWave.BytesRecorded);
                            m_waveWriter.Flush();
                        }
                        else
                        {
                            m_waveWriter.Write(argsWave.Buffer, 0, argsWave.BytesRecorded);
                            m_waveWriter.Flush();
                        }
                    }
                    catch (Exception excepErr)
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940475, " File write exception : " + excepErr.Message, 1);
                    }

                    // m_memWriter also gets every chunk, whether or not the file write above
                    // worked.
                    if (m_memWriter != null)
                    {
                        m_memWriter.Write(argsWave.Buffer, 0, argsWave.BytesRecorded);
                        m_memWriter.Flush();
                    }

                    // Position handling runs for each chunk except the one that hits the 30-minute
                    // limit.
                    if (bCorrectTimeInterval) { ProcessPositionInformation(false); }

                }
                catch (Exception excepErr)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940454, "Exception decoding OGG buffer for standard dictation", 1, excepErr);
                }
            }
            else if (m_CurrRecType == Globals.DictationType.Tuning)
            {
                // Tuning data is handled only while the device is in Monitoring state; other
                // chunks are dropped before decoding.
                if (DeviceAudioState != Globals.AudioState.Monitoring)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940480, "Not currently tuning.", 5);
                    return;
                }

                Globals.clsMxLogging.UpdateActivityLog(940453, "Tuning stream data available", 4);
                byte[] buffTemp = new byte[intChunkSize];
                Array.Copy(byData, buffTemp, intChunkSize);

                try
                {
                    byte[] decodedbuffer = DecodeOGGBuffer(byData, intChunkSize);

                    if (decodedbuffer == null)
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940539, "***** Nothing decoded", 5);
                        return;
                    }

                    WaveInEventArgs argsWave = new WaveInEventArgs(decodedbuffer, decodedbuffer.Length);
                    if (m_blnBoost)
                    {
                        m_bufferedWaveProvider.AddSamples(argsWave.Buffer, 0, argsWave.BytesRecorded);
                        m_volumeWaveProvider16.Read(argsWave.Buffer, 0, argsWave.BytesRecorded); // boost + read
                    }

                    var pcm = argsWave.Buffer;

                    // GETS VOLUME INFORMATION...
                    for (int i = 0; i < argsWave.BytesRecorded; i += 2)
                    {
                        // Each little-endian sample pair is rebuilt as a signed short and scaled
                        // to about -1..1. For example, bytes 0x34, 0x12 give 0x1234 = 4660, which
                        // is about 0.142.
                        short sample = (short)((pcm[i + 1] << 8) | pcm[i + 0]);
                        float sample32 = sample / 32768f;
                        VolumeAggregator.Add(sample32);
                    }

                    // Write data to stream...

                    if (m_memWriter != null)
                    {
                        // Besides feeding the volume aggregator, the tuning PCM is written only to
                        // m_memWriter, when it exists.
                        m_memWriter.Write(argsWave.Buffer, 0, argsWave.BytesRecorded);
                        m_memWriter.Flush();
                    }

                }
                catch (Exception excepErr)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940461, "Exception decoding OGG buffer for tuning", 1, excepErr);
                }
            }
        }

        /// <summary>
        /// Reads a WAV file and writes an Ogg Vorbis file next to it or at strOutFileName, with the
        /// .wav suffix changed to .ogg. Audio is encoded into memory first and written to disk only
        /// after the encoder finishes. Returns false, after logging and raising an error condition,
        /// if setup, encoding or the file write fails.
        /// </summary>
        public bool EncodeOGGFile(string strFileName,
                                  string strOutFileName = null,
                                  bool bln8K = false)
        {
            byte[] tempbuff;
            MemoryStream tmpMemoryStream = new MemoryStream();
            bool eof = false;
            int length = 0;

            AudioEncoderState encoderState;

            string strTempFileName = null;

            try
            {
                int Sample_Rate; float Default_Quality;

                // The 8 kHz option uses quality 1.0; 16 kHz uses the configured
                // m_fDefault_Quality. Only the encoder's stated rate changes; the samples are not
                // resampled here.
                if (bln8K)
                {
                    Sample_Rate = 8000;
                    Default_Quality = 1.0f;
                }
                else
                {
                    Sample_Rate = 16000;
                    Default_Quality = m_fDefault_Quality;
                }

                OggVorbisEncoderSetup encoder = new OggVorbisEncoderSetup
                {
                    Channels = 1,
                    SampleRate = Sample_Rate,
                    BitRate = VorbisBitrates.VariableBitrate(Default_Quality),
                    Serial = 0
                };


                // The source file name is stored as the Vorbis comment.
                encoder.Comments.AddComment(strFileName);
                encoderState = encoder.StartEncode(tmpMemoryStream);

                try
                {
                    using (var rdr = new WaveFileReader(strFileName))
                    {
                        tempbuff = new byte[6400];
                        while (!eof)
                        {
                            tempbuff = null;
                            tempbuff = new byte[6400];

                            // Reads 6400 bytes at a time, which is 3200 samples of 16-bit audio. A
                            // read of zero ends the loop.
                            int rdbytes = rdr.Read(tempbuff, 0, 6400);
                            if (rdbytes == 0)
                            {
                                eof = true; continue;
                            }

                            // Each 16-bit sample is viewed through WaveBuffer, divided by 32768 to
                            // get a float, and written as channel 0 of a one-channel block.
                            length = tempbuff.Length / 2;
                            WaveBuffer waveBuf = new WaveBuffer(tempbuff);
                            short[] tempbuff16 = new short[length];

                            for (int i = 0; i < length; i++)
                            {
                                tempbuff16[i] = waveBuf.ShortBuffer[i];
                            }

                            float[,] tempEncodingBuffer = new float[1, length];
                            for (int i = 0; i < length; i++)
                            {
                                float f = tempbuff16[i] / 32768.0f;
                                tempEncodingBuffer[0, i] = f;
                            }
                            encoderState.Write(tempEncodingBuffer);
                            // m_lngSampleCount is a field shared with the buffer encoder; it is
                            // added to here and never reset in this method.
                            m_lngSampleCount += length;
                        }
                    }

                }
                catch (EndOfStreamException)
                {
                    // If the reader throws EndOfStreamException, the loop ends. Under Citrix
                    // audio, 3200 zero samples are encoded as a tail before finishing.
                    if (IsCitrixAudio)
                    {
                        byte[] tempbuff1 = new byte[6400];
                        for (int i = 0; i < tempbuff1.Length; i++)
                        {
                            tempbuff1[i] = 0;
                        }

                        length = tempbuff1.Length / 2;
                        short[] tempbuff16 = new short[length];
                        WaveBuffer waveBuf = new WaveBuffer(tempbuff1);
                        float[,] tempEncodingBuffer = new float[1, length];
                        for (int i = 0; i < length; i++)
                        {
                            tempbuff16[i] = waveBuf.ShortBuffer[i];
                            float f = tempbuff16[i] / 32768.0f;
                            tempEncodingBuffer[0, i] = f;
                        }
                        encoderState.Write(tempEncodingBuffer);
                    }
                }

                // Errors from FlushOgg are ignored; Finish still runs, and the memory stream then
                // holds the complete Ogg data.
                try { encoderState.FlushOgg(); } catch (Exception) { }
                encoderState.Finish();
                // tmpMemoryStream now contains the ogg data

                if (strOutFileName == null)
                {
                    // The .wav suffix is replaced without regard to case. A name without that
                    // suffix is used unchanged, and FileMode.Create replaces any file at that
                    // path.
                    strTempFileName = Regex.Replace(strFileName, @"\.wav$", ".ogg", RegexOptions.IgnoreCase);
                }
                else
                {
                    strTempFileName = Regex.Replace(strOutFileName, @"\.wav$", ".ogg", RegexOptions.IgnoreCase);
                }

                try
                {
                    using (var fileStream = new FileStream(strTempFileName, FileMode.Create, FileAccess.Write))
                    {
                        tmpMemoryStream.Position = 0;
                        tmpMemoryStream.CopyTo(fileStream);
                        fileStream.Flush();
                    }
                }
                catch (Exception excepErr)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940086, "A problem was encountered during OGG recording " + strTempFileName, 1, excepErr);
                    RaldeRenException err = new RaldeRenException("Exception writing the OGG file", excepErr);
                    RaiseErrorCondition(err);
                    return false;
                }
            }
            catch (Exception excepErr)
            {
                Globals.clsMxLogging.UpdateActivityLog(940546, "There was a problem during OGG encoder setup", 1, excepErr);
                RaldeRenException err = new RaldeRenException("Exception setting up the OGG encoder", excepErr);
                RaiseErrorCondition(err);
                return false;
            }

            // true means the Ogg file was written in full.
            return true;
        }

        /// <summary>
        /// Encodes a WAV-format byte array, header included since it is read with WaveFileReader,
        /// into Ogg Vorbis bytes. It uses a random stream serial and reads 3200-byte chunks. On
        /// failure it logs, raises an error condition and still returns whatever bytes the memory
        /// stream holds, which may be empty.
        /// </summary>
        public byte[] EncodeOggBuffer(byte[] v_bytBuffer, bool v_bln8K = false)
        {
            byte[] tempbuff;
            MemoryStream tmpMemoryStream = new MemoryStream();
            MemoryStream memWaveStream = new MemoryStream(v_bytBuffer);
            bool eof = false;
            int length = 0;
            long lngSampleCount = 0;

            AudioEncoderState encoderState;

            // Each call picks a new random serial, so two encodes of the same input differ in
            // their Ogg stream serial.
            Random rnd = new Random();
            int intSerial = rnd.Next();

            int Sample_Rate; float Default_Quality;

            if (v_bln8K)
            {
                Sample_Rate = 8000;
                Default_Quality = 1.0f;
            }
            else
            {
                Sample_Rate = 16000;
                Default_Quality = m_fDefault_Quality;
            }

            Globals.clsMxLogging.UpdateActivityLog(940477, "Enter: BytesRecorded:=" + v_bytBuffer.Length, 4);

            try
            {
                OggVorbisEncoderSetup encoder = new OggVorbisEncoderSetup
                {
                    Channels = 1,
                    SampleRate = Sample_Rate,
                    BitRate = VorbisBitrates.VariableBitrate(Default_Quality),
                    Serial = intSerial
                };


                encoder.Comments.AddComment("OGG Encoder");
                encoderState = encoder.StartEncode(tmpMemoryStream);

                // The same chunk conversion as in EncodeOGGFile, at 1600 samples per 3200-byte
                // read.
                using (var rdr = new WaveFileReader(memWaveStream))
                {
                    tempbuff = new byte[3200];
                    while (!eof)
                    {
                        tempbuff = null;
                        tempbuff = new byte[3200];

                        int rdbytes = rdr.Read(tempbuff, 0, 3200);
                        if (rdbytes == 0)
                        {
                            eof = true; continue;
                        }

                        {
                            length = tempbuff.Length / 2;
                            WaveBuffer waveBuf = new WaveBuffer(tempbuff);
                            short[] tempbuff16 = new short[length];

                            for (int i = 0; i < length; i++)
                            {
                                tempbuff16[i] = waveBuf.ShortBuffer[i];
                            }

                            float[,] tempEncodingBuffer = new float[1, length];
                            for (int i = 0; i < length; i++)
                            {
                                float f = tempbuff16[i] / 32768.0f;
                                tempEncodingBuffer[0, i] = f;
                            }
                            encoderState.Write(tempEncodingBuffer);
                            lngSampleCount += length;
                        }
                    }
                }

                try { encoderState.FlushOgg(); } catch (Exception) { }
                encoderState.Finish();
            }
            catch (Exception excepErr)
            {
                Globals.clsMxLogging.UpdateActivityLog(940087, "There was a problem during OGG encoder setup", 1, excepErr);
                RaldeRenException err = new RaldeRenException("Exception setting up the OGG encoder", excepErr);
                RaiseErrorCondition(err);
            }

            Globals.clsMxLogging.UpdateActivityLog(940478, "Exit", 4);
            // The return happens outside the try, so callers get bytes on both success and failure
            // and must check the error condition to tell them apart.
            return tmpMemoryStream.ToArray();
        }

        /// <summary>
        /// Encodes a raw 16-bit mono PCM array, with no header, into a complete Ogg Vorbis byte
        /// array at 16 kHz in a single encoder write. A serial of 0 is replaced by a random one.
        /// Within this class, a call with only two arguments binds to the private overload below,
        /// because C# prefers a match that needs no optional parameters.
        /// </summary>
        public byte[] EncodeOggBuffer(byte[] v_bytBuffer, int intBytesRecorded, int v_intserial = 0)
        {
            MemoryStream tmpMemoryStream = new MemoryStream();
            float[,] tempEncodingBuffer = null;
            int length = 0;

            if (v_intserial == 0)
            {
                Random rnd = new Random();
                v_intserial = rnd.Next();
            }

            AudioEncoderState encoderState;

            int Sample_Rate = 16000;
            float Default_Quality = m_fDefault_Quality;

            Globals.clsMxLogging.UpdateActivityLog(940506, "Enter: Bytes :=" + v_bytBuffer.Length, 4);

            try
            {
                OggVorbisEncoderSetup encoder = new OggVorbisEncoderSetup
                {
                    Channels = 1,
                    SampleRate = Sample_Rate,
                    BitRate = VorbisBitrates.VariableBitrate(Default_Quality),
                    Serial = v_intserial
                };


                encoder.Comments.AddComment("OGG Encoder");
                encoderState = encoder.StartEncode(tmpMemoryStream);

                // The sample count is half the array length, so a trailing odd byte is left out.
                length = v_bytBuffer.Length / 2;
                short[] tempbuff16 = new short[length];
                WaveBuffer waveBuf = new WaveBuffer(v_bytBuffer);
                tempEncodingBuffer = new float[1, length];

                for (int i = 0; i < length; i++)
                {
                    tempbuff16[i] = waveBuf.ShortBuffer[i];
                    float f = tempbuff16[i] / 32768.0f;
                    tempEncodingBuffer[0, i] = f;
                }

                if (tempEncodingBuffer != null)
                {
                    if (encoderState != null)
                    {
                        encoderState.Write(tempEncodingBuffer);
                    }
                }

                // As in the other encoders, FlushOgg errors are ignored before Finish closes the
                // stream.
                try { encoderState.FlushOgg(); } catch (Exception) { }
                encoderState.Finish();
            }
            catch (Exception excepErr)
            {
                Globals.clsMxLogging.UpdateActivityLog(940504, "There was a problem during OGG encoder setup", 1, excepErr);
                RaldeRenException err = new RaldeRenException("Exception setting up the OGG encoder", excepErr);
                RaiseErrorCondition(err);
            }


            Globals.clsMxLogging.UpdateActivityLog(940505, "Exit", 4);
            return tmpMemoryStream.ToArray();
        }

        /// <summary>
        /// Appends one raw 16-bit PCM chunk to the long-lived m_encoderState instead of starting a
        /// new Ogg stream. m_blnEncodingData is true while the call runs. Returns false only when
        /// the encoder write throws; a failed conversion or a null m_encoderState still returns
        /// true.
        /// </summary>
        private bool EncodeOggBuffer(byte[] bytBuffer, int intBytesRecorded)
        {
            m_blnEncodingData = true;
            bool bsuccess = true;
            float[,] tempEncodingBuffer = null;
            int length = 0;

            Globals.clsMxLogging.UpdateActivityLog(940100, "Enter: BytesRecorded:=" + intBytesRecorded, 4);

            try
            {
                // A conversion failure is only logged. The write below is then skipped because
                // tempEncodingBuffer is still null.
                length = bytBuffer.Length / 2;
                short[] tempbuff16 = new short[length];
                WaveBuffer waveBuf = new WaveBuffer(bytBuffer);
                tempEncodingBuffer = new float[1, length];

                for (int i = 0; i < length; i++)
                {
                    tempbuff16[i] = waveBuf.ShortBuffer[i];
                    float f = tempbuff16[i] / 32768.0f;
                    tempEncodingBuffer[0, i] = f;
                }
            }
            catch (Exception excepErr)
            {
                Globals.clsMxLogging.UpdateActivityLog(940174, "Problem converting data : " + excepErr.Message, 3);
            }

            try
            {
                if (tempEncodingBuffer != null)
                {
                    if (m_encoderState != null)
                    {
                        m_encoderState.Write(tempEncodingBuffer);
                        Globals.clsMxLogging.UpdateActivityLog(940205, "Current Ogg Data Length:=" + m_memOGGStream.Length, 5);
                    }
                }
            }
            catch (Exception excepErr)
            {
                Globals.clsMxLogging.UpdateActivityLog(940101, "MSG: " + excepErr.Message, 3);
                bsuccess = false;
            }

            // The sample count grows by the chunk's sample count even when the write was skipped
            // or failed.
            m_lngSampleCount += length;
            m_blnEncodingData = false;
            Globals.clsMxLogging.UpdateActivityLog(940440, "Exit", 4);
            return bsuccess;
        }

        /// <summary>
        /// Writes a raw PCM byte array to an Ogg Opus file named after v_strOutFileName, with .ogg
        /// changed to .opus. A null name leaves the path empty, so opening the file throws and the
        /// method returns false after logging and raising an error condition.
        /// </summary>
        public bool EncodeOPUSBuffer(byte[] v_bytBuffer, string v_strOutFileName)
        {
            string strTempFileName = string.Empty;
            MemoryStream memwavestream = new MemoryStream();
            MemoryStream memInputStream = new MemoryStream(v_bytBuffer);
            Globals.clsMxLogging.UpdateActivityLog(940559, "Enter", 3);
            Globals.clsMxLogging.UpdateActivityLog(940034, "Enter: BytesRecorded:=" + v_bytBuffer.Length, 4);
            try
            {
                if (v_strOutFileName != null)
                {
                    strTempFileName = Regex.Replace(v_strOutFileName, @"\.ogg$", ".opus", RegexOptions.IgnoreCase);
                }

                using (FileStream fileStream = new FileStream(strTempFileName, FileMode.Create))
                {
                    // The Opus encoder is set to 16 kHz mono, VOIP mode, 24000 bit/s variable
                    // bitrate, with bandwidth capped at superwideband. EncodeOPUSFile uses the
                    // same settings.
                    OpusEncoder encoder = new OpusEncoder(16000,
                                                          1,
                                                          OpusApplication.OPUS_APPLICATION_VOIP);
                    encoder.Bitrate = 24000;
                    encoder.MaxBandwidth = OpusBandwidth.OPUS_BANDWIDTH_SUPERWIDEBAND;
                    encoder.UseVBR = true;

                    var opusTags = new OpusTags();
                    opusTags.Fields[opusTags.Comment] = "RALDEREN";

                    // The Ogg writer takes the encoder, the open file and the tags. The input rate
                    // of 16000 must match the data passed to WriteSamples.
                    OpusOggWriteStream outStream =
                        new OpusOggWriteStream(
                            encoder, fileStream, opusTags, 16000);

                    // Finish must run before the using block closes the file stream so the final
                    // Ogg pages are written.
                    outStream.WriteSamples(v_bytBuffer, 0, v_bytBuffer.Length);
                    outStream.Finish();
                }
            }
            catch (Exception excepErr)
            {
                Globals.clsMxLogging.UpdateActivityLog(940547, "There was a problem during OPUS file encoding", 1, excepErr);
                RaldeRenException err = new RaldeRenException("Exception encoding the OPUS file", excepErr);
                RaiseErrorCondition(err);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Converts a WAV file of any rate to an Ogg Opus file. The output name is strOutFileName
        /// or strFileName with .wav changed to .opus. The audio is first normalized to 16 kHz,
        /// 16-bit PCM in memory, then encoded with the same Opus settings as EncodeOPUSBuffer.
        /// Failures are logged, raised as an error condition and return false.
        /// </summary>
        public bool EncodeOPUSFile(string strFileName,
                           string strOutFileName = null)
        {
            try
            {
                string strTempFileName;
                if (strOutFileName == null)
                {
                    strTempFileName = Regex.Replace(strFileName, @"\.wav$", ".opus", RegexOptions.IgnoreCase);
                }
                else
                {
                    strTempFileName = Regex.Replace(strOutFileName, @"\.wav$", ".opus", RegexOptions.IgnoreCase);
                }
                Globals.clsMxLogging.UpdateActivityLog(940560, "Enter", 3);
                byte[] wavbytes;

                using (var reader = new WaveFileReader(strFileName))
                using (var ms = new MemoryStream())
                {
                    // Stereo input is mixed down to mono for the one-channel encoder below.
                    ISampleProvider sourceSamples = reader.ToSampleProvider();
                    if (sourceSamples.WaveFormat.Channels == 2)
                    {
                        sourceSamples = new StereoToMonoSampleProvider(sourceSamples);
                    }
                    // The WDL resampler converts to 16 kHz, and ToWaveProvider16 turns the float
                    // samples back into 16-bit PCM for the encoder.
                    IWaveProvider waveProvider = new WdlResamplingSampleProvider(sourceSamples, 16000).ToWaveProvider16();
                    // The buffer holds one second of output: 16000 samples × 2 bytes = 32000 bytes
                    // for mono. The loop collects everything until Read returns 0.
                    var buffer = new byte[waveProvider.WaveFormat.AverageBytesPerSecond];
                    while (true)
                    {
                        int bytesRead = waveProvider.Read(buffer, 0, buffer.Length);
                        if (bytesRead == 0)
                        {
                            break;
                        }
                        ms.Write(buffer, 0, bytesRead);
                    }
                    wavbytes = ms.ToArray();
                }

                using (FileStream fileStream = new FileStream(strTempFileName, FileMode.Create))
                {
                    OpusEncoder encoder = new OpusEncoder(16000,
                                                          1,
                                                          OpusApplication.OPUS_APPLICATION_VOIP);
                    encoder.Bitrate = 24000;
                    encoder.MaxBandwidth = OpusBandwidth.OPUS_BANDWIDTH_SUPERWIDEBAND;
                    encoder.UseVBR = true;

                    var opusTags = new OpusTags();
                    opusTags.Fields[opusTags.Comment] = "RALDEREN";

                    OpusOggWriteStream outStream =
                        new OpusOggWriteStream(
                            encoder, fileStream, opusTags, 16000);

                    // The whole resampled file is passed in one call, and Finish writes the final
                    // pages before the file is closed.
                    outStream.WriteSamples(wavbytes, 0, wavbytes.Length);
                    outStream.Finish();
                }
            }
            catch (Exception excepErr)
            {
                Globals.clsMxLogging.UpdateActivityLog(940548, "There was a problem during OPUS file encoding", 1, excepErr);
                RaldeRenException err = new RaldeRenException("Exception encoding the OPUS file", excepErr);
                RaiseErrorCondition(err);
                return false;
            }

            return true;
        }
    }
}
