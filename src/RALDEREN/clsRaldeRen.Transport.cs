/*
 * Stops recordings, starts and stops listening mode, and plays, rewinds and fast-forwards the
 * audio held in the shared in-memory stream m_memWavStream, moving DeviceAudioState through the
 * Globals.AudioState values as it goes. StartListening sets m_blnListenActive and starts the
 * RecordListening thread. While that flag is set, StopRecording hands off to
 * StopRecordingWhileListening, which closes the current utterance by dictation type and leaves the
 * device listening. StopListening clears the flag and ends the dictation. Play builds an NAudio
 * chain over m_rawSource, a raw 16 kHz, 16-bit mono view of m_memWavStream, and Rewind and
 * FastForward reuse that view to move the play position. The level, position and listen-data
 * timers are started and stopped alongside these state changes, and the stop methods restore the
 * entry state before rethrowing unexpected errors.
 */
using NAudio; using NAudio.Wave;
using NAudio.Wave.SampleProviders;
using NAudio.Utils;
using RALDEREN.Vorbis;
using RALDEREN.Opus.Oggfile;
using RALDEREN.Opus.WebmFile;
using RALDEREN.SoundTouch;

using System;
using System.IO;
using System.Text.RegularExpressions;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using System.Runtime.InteropServices;

namespace RALDEREN
{
    /// <summary>
    /// clsRaldeRen provides the programming interface for RaldeRen. 
    /// RaldeRen provides basic audio functionality for dictation applications.
    /// </summary>
    public partial class clsRaldeRen : IDisposable
    {
        #region Form MMRaldeRen
        /// <summary>
        /// Stops recording audio
        /// </summary>
        /// <returns>Returns status</returns>
        public bool StopRecording(bool blnFinal)
        {
            // Kept so the general catch below can put the state back if an unexpected error
            // escapes; the state-specific catches do not use it.
            Globals.AudioState stOriginal = this.DeviceAudioState;
            try
            {
                // A stop request while winding ends the wind instead of a recording. m_intWindDir
                // 1 stops a rewind and 2 a fast forward, both leaving the device Stopped; any
                // other value changes nothing. Either way the method returns true here, and the
                // finally block still disables the level, position and listen timers.
                if (this.DeviceAudioState == Globals.AudioState.Winding)
                {
                    switch (m_intWindDir)
                    {
                        case 1: // Rewind
                            StopRewind();
                            this.DeviceAudioState = Globals.AudioState.Stopped;
                            break;
                        case 2: // Fastforward
                            StopFastForward();
                            this.DeviceAudioState = Globals.AudioState.Stopped;
                            break;
                        default:
                            break;
                    }
                    return true;
                }
                // The input device is created on demand, so the device stop below has something to
                // address even when no recording set one up.
                if (this.m_waveIn == null)
                    this.CreateWaveInDevice();

                // When a reload is in progress and no dictation is open, a Standard dictation is
                // started first, so the Stopped state accepted below has a dictation to finish.
                if (InDictation == false && this.Reloading == true)
                    StartDictation((int)Globals.DictationType.Standard);

                // Idle is always refused, and Stopped only when no reload is in progress. Both
                // throws land in the RaldeRenStateException handler below, which returns false for
                // a non-final stop but, for a final one, still ends the dictation and returns
                // true.
                if (this.DeviceAudioState == Globals.AudioState.Idle || (this.DeviceAudioState == Globals.AudioState.Stopped && Reloading == false))
                {
                    throw new RaldeRenStateException("Stopped or Idle state");
                }
                else if (this.DeviceAudioState != Globals.AudioState.Recording &&
                         this.DeviceAudioState != Globals.AudioState.Listening &&
                         this.DeviceAudioState != Globals.AudioState.Stopped)
                {
                    // We're not recording or listening
                    throw new RaldeRenStateException("Not in record or listen mode");
                }

                // While listening is active, the stop only closes the current utterance and leaves
                // the device listening. The helper's own result is not passed back, so this path
                // always reports true.
                if (this.m_blnListenActive == true)
                {
                    this.StopRecordingWhileListening();
                    return true;
                }

                // RequestedStop marks the transition before the device has actually been stopped.
                this.DeviceAudioState = Globals.AudioState.RequestedStop;

                Globals.clsMxLogging.UpdateActivityLog(940005, "Stop Recording, Final: " + blnFinal.ToString(), (short)3, 4);

                if (this.m_waveIn != null)
                {
                    // Only dictation types outside this list, Shortcut for example, get a 50 ms
                    // pause before WaitForStartingRecording and the device stop.
                    if (this.m_CurrRecType != Globals.DictationType.Streaming &&
                        this.m_CurrRecType != Globals.DictationType.Standard &&
                        this.m_CurrRecType != Globals.DictationType.Expert &&
                        this.m_CurrRecType != Globals.DictationType.Listening &&
                        this.m_CurrRecType != Globals.DictationType.LocalShortcutStreaming)
                    {
                        Thread.Sleep(50);
                    }
                    WaitForStartingRecording();
                    if (this.m_blnListenActive == false)
                    {
                        m_waveIn.StopRecording(m_iptWaveInHandle);
                    }
                    // The stream is going to underrun without this silence, so append some
                    // silence so the context has time to process.
                    if (this.m_CurrRecType == Globals.DictationType.LocalShortcutStreaming)
                        AddStreamSilence(2);

                    // Concatenate runs only in insert mode, after the device stop and any
                    // streaming silence above.
                    if (this.InsertMode == true)
                        this.Concatenate();

                    // Expert dictation with Opus output flushes the Ogg/Opus writer unless it is
                    // already finalized. The WebM branch is reached only when that condition
                    // fails, so an Expert Opus recording never gets the WebM silence.
                    if (this.m_CurrRecType == Globals.DictationType.Expert && m_blnUseOPUS == true)
                    {
                        if (m_OggOpusOut.IsFinalized == false)
                            m_OggOpusOut.Flush();
                    }
                    else if (m_blnUseWebmAudio == true)
                    {
                        // Only Streaming and Expert WebM recordings get the trailing block of 9600
                        // zero bytes, and only while the WebM writer exists and is not finalized.
                        if (this.m_CurrRecType == Globals.DictationType.Streaming ||
                            this.m_CurrRecType == Globals.DictationType.Expert)
                        {
                            var samples = new Byte[9600];   // 100ms of silence
                            for (int i = 0; i < samples.Length; i++)
                                samples[i] = 0;
                            if (m_WebmOpusOut != null && m_WebmOpusOut.IsFinalized == false)
                                m_WebmOpusOut.WriteSamples(samples, 0, samples.Length);   // write to the Webm/Opus file
                        }
                    }
                }
                // A non-final stop leaves the dictation open; only blnFinal true ends it here.
                if (this.m_blnListenActive == false)
                {
                    if (blnFinal == true)
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940326, "Final is true, stopping the dictation", (short)3, 4);
                        StopDictation();
                    }
                }
            }
            catch (MmException mmex)
            {
                // A NoDriver result forces the state to Stopped, and every type except Standard is
                // also cleaned up and has its dictation ended. Other MmException results are
                // caught without action, so the method goes on to return true.
                if (mmex.Result == MmResult.NoDriver)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940370, "WaveIn Stopped, Device disconnected..", (short)3, 4);
                    this.DeviceAudioState = Globals.AudioState.Stopped;
                    if (this.m_CurrRecType != Globals.DictationType.Standard)
                    {
                        this.Cleanup(true, true);
                        StopDictation();
                    }
                }
            }
            catch (RaldeRenStateException ex2)
            {
                // Reached from the state checks above. A non-final stop reports failure. A final
                // one still ends the dictation, then compares the WAV and OGG file sizes and logs
                // the result, returning true either way.
                if (blnFinal == false)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940050, ex2.Message, (short)3, 4);
                    return false;
                }
                else
                {
                    Globals.clsMxLogging.UpdateActivityLog(940136, "Final is true, stopping the dictation", (short)3, 4);
                    StopDictation();

                    // Worth calculating the compression ratio of the wav to ogg? Spot if we are only recording silence etc.
                    try
                    {
                        // -1 means the file was not found, which keeps the ratio branch below from
                        // running.
                        long lngWavSize = -1;
                        if (System.IO.File.Exists(m_strOutFilename.ToString()))
                        {
                            FileInfo info = new FileInfo(m_strOutFilename.ToString());
                            lngWavSize = info.Length;
                        }

                        // Only a trailing ".wav", in any letter case, is replaced, so "take1.WAV"
                        // becomes "take1.ogg". A name without that ending is left as is, the WAV
                        // file is measured twice, and the ratio comes out as 1.
                        string strFilePath = Regex.Replace(m_strOutFilename, @"\.wav$", @".ogg", RegexOptions.IgnoreCase);

                        long lngOggSize = -1;
                        if (System.IO.File.Exists(strFilePath))
                        {
                            FileInfo oggInfo = new FileInfo(strFilePath);
                            lngOggSize = oggInfo.Length;
                        }

                        if (lngOggSize != -1)
                            Globals.clsMxLogging.UpdateActivityLog(940466, "Final Recording, file := " + m_strOutFilename.ToString() + ", FinalSize:=" + lngWavSize.ToString() + ", OggSize:=" + lngOggSize.ToString(), (short)2, 4);

                        // Zero-length files are logged as errors before the ratio test. The
                        // both-positive guard on the ratio branch prevents a division by zero or
                        // by the -1 not-found marker.
                        if (lngOggSize == 0)
                        {
                            Globals.clsMxLogging.UpdateActivityLog(940469, "Error.  Ogg file is zero length!", (short)1, 4);
                        }
                        else if (lngWavSize == 0)
                        {
                            Globals.clsMxLogging.UpdateActivityLog(940470, "Error.  Wav file is zero length!", (short)1, 4);
                        }
                        else if (lngWavSize > 0 && lngOggSize > 0)
                        {
                            // Integer division truncates. An 800000-byte WAV with a 100000-byte
                            // OGG gives 8, which is above 7 and logs the warning, while 750000
                            // over 100000 gives 7 and does not.
                            Globals.clsMxLogging.UpdateActivityLog(940479, "Compression ratio: " + (lngWavSize / lngOggSize).ToString(), (short)4, 4);

                            if (lngWavSize / lngOggSize > 7)
                            {
                                Globals.clsMxLogging.UpdateActivityLog(940471, "Unexpected compression ratio. Dictation may have been lost or has a lot of silence!", (short)1, 4);
                            }
                        }
                    }
                    catch { }
                    // Errors while measuring the files are swallowed by the empty catch, so a
                    // final stop that hit a state error always reports true.
                    return true;
                }

            }
            catch (Exception ex)
            {
                // Unexpected errors put DeviceAudioState back to the value captured on entry, are
                // logged, and are rethrown to the caller.
                this.DeviceAudioState = stOriginal;
                Globals.clsMxLogging.UpdateActivityLog(940006, "Stop Recording Failed, State restored.", (short)1, ex, 4);
                throw ex;
            }
            finally
            {
                // Runs on every exit, including the early winding and listening returns. The level
                // and position timers always stop, but the listen-data timer stops only when
                // listening is no longer active, so a stop while listening keeps the 5-second
                // listen timer going.
                this.m_tmrRecLevel.Enabled = false;
                this.m_tmrRecLevel.Stop();
                this.m_tmrPosition.Enabled = false;
                this.m_tmrPosition.Stop();
                if (this.m_blnListenActive == false && this.m_tmrListenData != null)
                    this.m_tmrListenData.Stop();
            }

            return true;
        }

        /// <summary>
        /// Stop recording while you are listening.
        /// Use this to stop recording but not initiate a final dictation event and to remain in listening mode
        /// </summary>
        /// <returns>Status of stop recording</returns>
        public bool StopRecordingWhileListening()
        {
            // Captured so the general catch can restore it; the state-exception catch leaves the
            // state as it stands.
            Globals.AudioState stOriginal = this.DeviceAudioState;
            try
            {
                // No state check is made here. StopRecording only calls this after its own checks,
                // but a direct call proceeds in any state.
                this.DeviceAudioState = Globals.AudioState.RequestedStop;
                Globals.clsMxLogging.UpdateActivityLog(940187, "Stop Recording while listening", (short)3, 4);

                // Each dictation type finalizes differently. A type with no branch, such as
                // Expert, leaves the state at RequestedStop and still returns true.
                if (this.m_CurrRecType == Globals.DictationType.Standard)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940244, "Enter", (short)4, 4);
                    // Both writers are flushed before ProcessPositionInformation and
                    // FinalizeListeningWaveFile, so data still buffered in them reaches the
                    // underlying streams first.
                    if (this.m_waveWriter != null)
                        m_waveWriter.Flush();

                    if (this.m_memWriter != null)
                        m_memWriter.Flush();

                    this.ProcessPositionInformation(true);

                    this.FinalizeListeningWaveFile();

                    if (this.m_waveIn != null)
                    {
                        // Take the standard mode data and create an ogg file on the fly
                        if (m_memWavStream != null && m_memWavStream.Length > 0)
                        {
                            // The raw PCM in m_memWavStream is wrapped in a WAV container in a
                            // separate memory stream, written to the standard-mode dictation
                            // folder and then passed to EncodeOGGFile.
                            MemoryStream standardMem = new MemoryStream();
                            // IgnoreDisposeStream lets the WaveFileWriter be disposed, which
                            // completes the WAV header, without closing standardMem, which is
                            // still needed for the write to disk.
                            WaveFileWriter standardWriter = new WaveFileWriter(new NAudio.Utils.IgnoreDisposeStream(standardMem), this.m_waveIn.WaveFormat);

                            // CopyTo reads m_memWavStream from its current position onward, so
                            // only data past that position goes into the new file.
                            m_memWavStream.CopyTo(standardWriter);

                            // MemoryStream.WriteTo writes the whole buffer regardless of Position,
                            // so the file receives the full header and data.
                            standardMem.Position = 0;
                            standardWriter.Flush();
                            standardWriter.Dispose();

                            // produce the file we will encode ogg at the end 
                            using (FileStream fileOutput = new FileStream(Path.Combine(Globals.strStandardModeDictationPath, m_strOutFilename),
                                                                       FileMode.Create, FileAccess.Write))
                            {
                                // Path.Combine returns m_strOutFilename unchanged if it is already
                                // rooted, so an absolute name bypasses the standard-mode folder.
                                // FileMode.Create overwrites any existing file, and EncodeOGGFile
                                // is given the same combined path.
                                standardMem.WriteTo(fileOutput);
                                fileOutput.Flush();
                            }

                            standardMem.Dispose();
                            standardMem = null;

                            // In order for the conversion to complete, the file must have been released by the WaveFileWriter.
                            // Here we simply wait for a short period to allow the file to be written to disk
                            // and the handle to the file to be closed.
                            Thread.Sleep(100);
                            EncodeOGGFile(Path.Combine(Globals.strStandardModeDictationPath, m_strOutFilename), null, false);
                        }

                        // After the output is closed, the shared capture buffer is emptied and
                        // m_intCurPosition reset, so the next utterance starts at position 0 with
                        // no leftover samples.
                        this.CloseWaveOut();

                        // GetBuffer returns the whole underlying array, including unused capacity,
                        // so Array.Clear wipes every byte before SetLength(0) empties the stream.
                        byte[] arr = m_memWavStream.GetBuffer();
                        Array.Clear(arr, 0, arr.Length);
                        m_memWavStream.Position = 0;
                        m_memWavStream.SetLength(0);
                        this.m_intCurPosition = 0;
                    }

                    // Setting the current type back to Listening means the next stop while
                    // listening is handled as a listening session rather than as the type just
                    // finished.
                    if (this.m_blnListenActive == true)
                    {
                        this.m_CurrRecType = Globals.DictationType.Listening;
                    }
                    this.DeviceAudioState = Globals.AudioState.Stopped;
                }
                else if (this.m_CurrRecType == Globals.DictationType.Streaming)
                {
                    // Streaming path: the position and the listening file are finalized, then the
                    // Ogg encoder is padded, flushed and finished.
                    this.ProcessPositionInformation(true);

                    Globals.clsMxLogging.UpdateActivityLog(940335, "Finalizing Last Recording", (short)2, 4);

                    this.FinalizeListeningWaveFile();

                    // The zero buffer is encoded only while the encoder is open.
                    // m_blnEncoderFinished is set below after Finish, so a second stop skips the
                    // padding.
                    if (this.m_blnEncoderFinished == false)
                    {
                        var mSamples = new Byte[3200]; // 200ms of silence
                        for (int i = 0; i < mSamples.Length; i++)
                            mSamples[i] = 0;
                        EncodeOggBuffer(mSamples, mSamples.Length);
                        m_encoderState.FlushOgg();
                        Globals.clsMxLogging.UpdateActivityLog(940336, "Current Ogg Stream Size:=" + m_memOGGStream.Length.ToString(), (short)4, 4);
                    }


                    if (this.m_memWriter != null)
                    {
                        // Duration is bytes divided by bytes per second, so 320000 bytes at an
                        // AverageBytesPerSecond of 32000 adds 10 seconds to m_dblAGCcounter.
                        TimeSpan oggEncodingTime = TimeSpan.FromSeconds((double)m_memWriter.Length / (double)m_memWriter.WaveFormat.AverageBytesPerSecond);
                        m_dblAGCcounter += oggEncodingTime.TotalSeconds;
                    }
                    // Finish and the flag run even when the padding above was skipped.
                    m_encoderState.Finish();
                    this.m_blnEncoderFinished = true;

                    if (this.m_blnListenActive == true)
                    {
                        this.m_CurrRecType = Globals.DictationType.Listening;
                    }
                    this.DeviceAudioState = Globals.AudioState.Stopped;
                }
                else if (this.m_CurrRecType == Globals.DictationType.LocalShortcutStreaming)
                {
                    // Local shortcut streaming only finalizes and resets the capture buffer; no
                    // file is encoded on this path.
                    Globals.clsMxLogging.UpdateActivityLog(940345, "Local Shortcut Streaming Enter", (short)3, 4);
                    this.FinalizeListeningWaveFile();

                    if (this.m_memWriter != null)
                        m_memWriter.Flush();

                    // Clear the mem stream
                    byte[] arr = m_memWavStream.GetBuffer();
                    Array.Clear(arr, 0, arr.Length);
                    m_memWavStream.Position = 0;
                    m_memWavStream.SetLength(0);
                    this.m_intCurPosition = 0;

                    if (this.m_blnListenActive == true)
                    {
                        this.m_CurrRecType = Globals.DictationType.Listening;
                    }
                    this.DeviceAudioState = Globals.AudioState.Stopped;

                    // Restart the timer so the next flush can be processed
                    if (this.m_tmrListenData != null)
                        m_tmrListenData.Start();
                }
                else if (this.m_CurrRecType == Globals.DictationType.Shortcut)
                {
                    // Unlike the other paths, the Shortcut path flushes the memory writer before
                    // finalizing. It does not clear m_memWavStream or reset m_intCurPosition.
                    if (this.m_memWriter != null)
                        m_memWriter.Flush();

                    this.FinalizeListeningWaveFile();

                    if (this.m_blnListenActive == true)
                    {
                        this.m_CurrRecType = Globals.DictationType.Listening;
                    }
                    this.DeviceAudioState = Globals.AudioState.Stopped;

                    // Restart the timer so the next flush can be processed
                    if (this.m_tmrListenData != null)
                        m_tmrListenData.Start();
                }
            }
            catch (RaldeRenStateException ex) 
            { 
                // A state exception whose message contains "Stopped" is treated as success and
                // falls through to the Exit log and true. Any other state exception is logged and
                // returns false.
                if (!ex.Message.Contains("Stopped"))
                {
                    Globals.clsMxLogging.UpdateActivityLog(940332, ex.Message, (short)3, 4);
                    return false;
                }
            }
            catch (Exception ex2)
            {
                // As in StopRecording, unexpected errors restore the entry state before they are
                // rethrown.
                this.DeviceAudioState = stOriginal;
                Globals.clsMxLogging.UpdateActivityLog(940245, "Stop Recording Failed, State restored.", (short)1, ex2, 4);
                throw ex2;
            }

            Globals.clsMxLogging.UpdateActivityLog(940360, "Exit", (short)4, 4);
            return true;
        }
        
        /// <summary>
        /// Start Listening without recording to a file
        /// </summary>
        /// <returns>True if successful</returns>
        public bool StartListening()
        {
            // flag is never changed, so a successful start always returns true.
            bool flag = true;
            try
            {
                // Listening cannot start on top of an active or starting recording or a monitoring
                // session. The throw is caught below and turned into a logged false return.
                if (this.DeviceAudioState == Globals.AudioState.Recording || this.DeviceAudioState == Globals.AudioState.RequestedStart || this.DeviceAudioState == Globals.AudioState.Monitoring)
                {
                    throw new RaldeRenStateException("Invalid state, already in record");
                }
                Globals.clsMxLogging.UpdateActivityLog(940247, "Start Listening", (short)3, 4);

                this.DeviceAudioState = Globals.AudioState.Listening;

                // -1 marks that no original type has been recorded yet, so only the first start of
                // listening sets m_intOrigRecType and later starts keep the earlier value.
                if (this.m_intOrigRecType == -1)
                    this.m_intOrigRecType = (int)Globals.DictationType.Listening;

                this.m_CurrRecType = Globals.DictationType.Listening;

                this.m_stPrevious = this.DeviceAudioState;
                // Set up the recording level timer
                if (this.m_tmrRecLevel != null)
                {
                    // An existing level timer is restarted as it is. Only a newly created one
                    // picks up RecordLevelChangeFrequency, so a changed frequency takes effect
                    // only once the timer is recreated.
                    this.m_tmrRecLevel.Enabled = true;
                    this.m_tmrRecLevel.Start();
                }
                else
                {
                    this.m_tmrRecLevel = new System.Timers.Timer()
                    {
                        Interval = this.RecordLevelChangeFrequency,
                    };

                    this.m_tmrRecLevel.Elapsed += new System.Timers.ElapsedEventHandler(tmrRecLevel_Elapsed);
                    this.m_tmrRecLevel.Enabled = true;
                    this.m_tmrRecLevel.Start();
                }

                // Set up the position timer
                if (this.m_tmrPosition != null)
                {
                    // Position updates are turned off while listening; only the level and
                    // listen-data timers run.
                    this.m_tmrPosition.Enabled = false;
                    this.m_tmrPosition.Stop();
                }

                // Set up the listen data timer
                if (this.m_tmrListenData != null)
                {
                    // An existing listen-data timer keeps its interval and handler. A new one
                    // fires m_tmrListenData_Elapsed every 5000 ms.
                    this.m_tmrListenData.Start();
                }
                else
                {
                    this.m_tmrListenData = new System.Timers.Timer()
                    {
                        // 5 second buffers
                        Interval = 5000,
                    };
                    this.m_tmrListenData.Elapsed += new System.Timers.ElapsedEventHandler(m_tmrListenData_Elapsed);
                    this.m_tmrListenData.Start();

                }

                // Silence tracking and both positions are reset before the capture thread starts,
                // so the thread never sees values from an earlier session.
                m_intSilenceCount = 0;
                m_dblTotalMilliseconds = 0;
                m_blnSoundDetected = false;
                m_blnStartofBuffer = false;
                this.m_intCurPosition = 0;
                this.m_intListenPosition = 0;
                // RecordListening runs on its own thread. m_blnListenActive is set only after the
                // thread starts, so the thread briefly runs while the flag is still false.
                m_thrRecord = new Thread(RecordListening);
                m_thrRecord.Start();

                this.m_blnListenActive = true;
            }
            catch (RaldeRenStateException ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940324, ex.Message, (short)3, 4);
                return false;
            }
            catch (Exception ex)
            {
                // Unexpected errors are logged and wrapped in RaldeRenException rather than
                // rethrown as they are. DeviceAudioState stays Listening if it was already set.
                Globals.clsMxLogging.UpdateActivityLog(940014, "There was a problem starting recording", (short)1, ex, 4);
                throw new RaldeRenException("Exception during start recording", ex);
            }
            return flag;
        }

        /// <summary>
        /// Stop listening.
        /// </summary>
        /// <returns>Status of stop listen event</returns>
        public bool StopListening()
        {

            // Captured so the general catch can restore the state if stopping fails unexpectedly.
            Globals.AudioState stOriginal = this.DeviceAudioState;
            try
            {
                // Unlike StopRecording, Stopped is accepted here without any reload condition,
                // while Idle and every other state are rejected.
                if ((this.DeviceAudioState != Globals.AudioState.Recording) && (this.DeviceAudioState != Globals.AudioState.Listening) && (this.DeviceAudioState != Globals.AudioState.Stopped))
                {
                    // We're not recording or listening
                    throw new RaldeRenStateException("Not in record or listen mode");
                }
                this.DeviceAudioState = Globals.AudioState.RequestedStop;
                // Listening is switched off before the device stops, so later StopRecording calls
                // no longer take the listening path and the listen-data timer is stopped below.
                this.m_blnListenActive = false;

                if (this.m_waveIn != null)
                {
                    // Same pause rule as StopRecording, except that LocalShortcutStreaming is not
                    // in this list and so does get the 50 ms pause.
                    if (this.m_CurrRecType != Globals.DictationType.Streaming &&
                        this.m_CurrRecType != Globals.DictationType.Standard &&
                        this.m_CurrRecType != Globals.DictationType.Expert &&
                        this.m_CurrRecType != Globals.DictationType.Listening)
                    {
                        Thread.Sleep(50);
                    }
                    WaitForStartingRecording();
                    m_waveIn.StopRecording(m_iptWaveInHandle);
                    if (this.InsertMode == true)
                        this.Concatenate();
                }

                // The dictation ends here whether or not an input device existed.
                Globals.clsMxLogging.UpdateActivityLog(940051, "Final is true, stopping the dictation", (short)3, 4);
                StopDictation();
                // Unlike StopRecording, these timer stops sit in the try block rather than a
                // finally, so they run only when the steps above complete.
                this.m_tmrRecLevel.Enabled = false;
                this.m_tmrRecLevel.Stop();
                this.m_tmrPosition.Enabled = false;
                this.m_tmrPosition.Stop();


                if (this.m_tmrListenData != null)
                    this.m_tmrListenData.Stop();
            }
            catch (MmException mmex)
            {
                // Here NoDriver always cleans up and ends the dictation, with no exemption for
                // Standard as in StopRecording.
                if (mmex.Result == MmResult.NoDriver)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940371, "WaveIn Stopped, Device disconnected..", (short)3, 4);
                    this.DeviceAudioState = Globals.AudioState.Stopped;

                    {
                        this.Cleanup(true, true);
                        StopDictation();
                    }
                }
            }
            catch (RaldeRenStateException ex2)
            {
                // The state throw above says "Not in record or listen mode", which does not
                // contain "Stopped", so it returns false. A state exception from a called method
                // whose message contains "Stopped" instead ends the dictation and returns true.
                if (!ex2.Message.Contains("Stopped"))
                {
                    Globals.clsMxLogging.UpdateActivityLog(940325, ex2.Message, (short)3, 4);
                    return false;
                }
                else
                {
                    Globals.clsMxLogging.UpdateActivityLog(940328, "Final is true, stopping the dictation", (short)3, 4);
                    StopDictation();
                    return true;
                }

            }
            catch (Exception ex)
            {
                this.DeviceAudioState = stOriginal;
                Globals.clsMxLogging.UpdateActivityLog(940246, "Stop Listening Failed, State restored.", (short)1, ex, 4);
                throw ex;
            }

            return true;
        }

        /// <summary>
        /// Plays audio
        /// </summary>
        /// <returns>True if successful playback has started</returns>
        public bool Play()
        {
            // Only do these checks if we want playback speed variations to work
            if (this.PlaybackSpeed != 1.0)
            {
                // Any speed other than 1.0 sets m_blnVariablePlayback. This method never clears
                // it, so later chain builds take the Varispeed path even after the speed returns
                // to 1.0.
                m_blnVariablePlayback = true;
                // Something called play, we weren't paused, and we're no longer in a variable speed context
                // So we need to switch back to a standard context
                if (this.m_spdPlaybackControl == null &&
                    this.m_wavePlayer != null &&
                    (this.m_wavePlayer.PlaybackState == PlaybackState.Paused || this.m_wavePlayer.PlaybackState == PlaybackState.Stopped))
                {
                    // A player built without a speed stage, that is with m_spdPlaybackControl
                    // null, is torn down if paused or stopped. Its stopped and volume handlers are
                    // detached and the chain fields cleared, so the code further down rebuilds it
                    // with VarispeedSampleProvider.
                    this.m_wavePlayer.PlaybackStopped -= OnPlaybackStopped;
                    this.m_wavePlayer.Dispose();
                    this.m_wavePlayer = null;

                    if (m_volSample != null)
                    {
                        m_volSample.PreVolumeMeter -= RaisePlayback_VolumeLevel;
                        m_volSample = null;
                    }

                    if (m_eqPlayback != null)
                        m_eqPlayback = null;

                    if (m_spdPlaybackControl != null)
                    {
                        m_spdPlaybackControl.Dispose();
                        m_spdPlaybackControl = null;
                    }
                }
            }
            else if (m_blnVariablePlayback == true &&
                     this.m_CurrRecType == Globals.DictationType.Player &&
                     this.m_spdPlaybackControl == null &&
                     this.m_wavePlayer != null)
                {
                    // Something called play, we weren't paused, and we're no longer in a variable speed context
                    // So we need to switch back to a standard context

                    if (this.m_wavePlayer.PlaybackState == PlaybackState.Paused ||
                        this.m_wavePlayer.PlaybackState == PlaybackState.Stopped)
                    {
                        // With the speed back at 1.0, a Player-type session that still has the
                        // variable flag but no speed stage is torn down the same way. Because the
                        // flag stays set, the rebuild below again uses the Varispeed chain, now at
                        // rate 1.0.
                        this.m_wavePlayer.PlaybackStopped -= OnPlaybackStopped;
                        this.m_wavePlayer.Dispose();
                        this.m_wavePlayer = null;

                        if (this.m_volSample != null)
                        {
                            m_volSample.PreVolumeMeter -= RaisePlayback_VolumeLevel;
                            this.m_volSample = null;
                        }

                        if (this.m_eqPlayback != null)
                            m_eqPlayback = null;

                        if (this.m_spdPlaybackControl != null)
                        {
                            m_spdPlaybackControl.Dispose();
                            this.m_spdPlaybackControl = null;
                        }
                    }
                }

            // For every type except Player, a muted master output is raised before playback: to
            // m_intSpeakerLevel if one is set, otherwise to 30. m_intTmpSpeakerLevel keeps the
            // level read here for StopPlaying to put back. For example, with m_intSpeakerLevel 50
            // and the master at 0, playback runs at 50 and StopPlaying restores 0.
            if (this.m_CurrRecType != Globals.DictationType.Player)
            {
                if (this.m_intSpeakerLevel > 0)
                {
                    m_intTmpSpeakerLevel = this.OutputMasterVolume();
                    if (m_intTmpSpeakerLevel == 0)
                    {
                        this.SetSpeakerVolume(this.m_intSpeakerLevel);
                    }
                }
                else
                {
                    m_intTmpSpeakerLevel = this.OutputMasterVolume();
                    if (m_intTmpSpeakerLevel == 0)
                    {
                        this.SetSpeakerVolume(30);
                    }
                }
            }

            Globals.clsMxLogging.UpdateActivityLog(940074, "Enter", (short)3, 4);
            // Test for paused state or loaded stoped state, e.g. the device can play sound
            if (this.m_wavePlayer != null)
            {
                // A player that is already playing refuses a second Play. A paused or stopped one
                // resumes from its current position, skipping the file-name check and the chain
                // building below.
                if (this.m_wavePlayer.PlaybackState == PlaybackState.Playing)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940074, "Return False", (short)3, 4);
                    return false;
                }
                if (this.m_wavePlayer.PlaybackState == PlaybackState.Paused || this.m_wavePlayer.PlaybackState == PlaybackState.Stopped)
                {
                    this.DeviceAudioState = Globals.AudioState.Playing;

                    // Setup the timer
                    this.m_tmrPosition.Enabled = true;
                    // AutoReset false makes the position timer fire once per Start rather than
                    // repeatedly.
                    this.m_tmrPosition.AutoReset = false;
                    this.m_tmrPosition.Start();

                    this.m_wavePlayer.Play();

                    return true;
                }
            }

            // Only Standard dictation requires a file name; the audio itself is read from
            // m_memWavStream.
            if (this.m_CurrRecType == Globals.DictationType.Standard && string.IsNullOrEmpty(m_strOutFilename))
            {
                Globals.clsMxLogging.UpdateActivityLog(940077, "File name is empty", (short)1, 4);
                return false;
            }

            // m_memWavStream is read as headerless PCM at 16 kHz, 16-bit mono, which is 32000
            // bytes per second of audio.
            try
            {
                // Built once and reused by later calls, including Rewind and FastForward.
                if (m_rawSource == null)
                    m_rawSource = new RawSourceWaveStream(m_memWavStream, new WaveFormat(16000, 16, 1));
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940070, "A problem was encountered loading the file to play " + m_strOutFilename.ToString() + " " + ex.Message, (short)1, ex, 4);
                return false;
            }

            // Minutes are truncated from the total, while seconds and milliseconds come from the
            // component fields. So 75.5 seconds prints as "01:15.500", and the "00" format pads
            // milliseconds to at least two digits, so 5 ms shows as "05".
            string durString = String.Format("{0:00}:{1:00}.{2:00}", (int)m_rawSource.TotalTime.TotalMinutes, m_rawSource.TotalTime.Seconds, m_rawSource.TotalTime.Milliseconds);

            Globals.clsMxLogging.UpdateActivityLog(940081, "Audio length: " + m_rawSource.Length.ToString() + " bytes, time: " + durString, (short)3, 4);

            try
            {
                // The player and chain are built only when no player exists. An existing stopped
                // player is handled by the resume path above, so these builds run on first play or
                // after a teardown.
                if (m_blnVariablePlayback == true)
                {
                    if (this.m_wavePlayer == null)
                    {
                        try
                        {
                            this.CreateWaveOutDevice();
                        }
                        catch (Exception ex)
                        {
                            Globals.clsMxLogging.UpdateActivityLog(940542, "A problem was encountered creating the player " + ex.Message, (short)1, ex, 4);
                            RaldeRenException mmEx = new RaldeRenException("MultiMedia exception raised during playback.", ex);
                            this.RaiseErrorCondition(mmEx);
                            return false;
                        }

                        // Chain order: SampleChannel reports level before volume through
                        // PreVolumeMeter, then Varispeed applies speed and volume, then the
                        // equalizer. ProcessToneChange runs after Init, once the new equalizer is
                        // in place.
                        m_volSample = new SampleChannel(this.m_rawSource);
                        m_volSample.PreVolumeMeter += new EventHandler<StreamVolumeEventArgs>(RaisePlayback_VolumeLevel);
                        m_spdPlaybackControl = new VarispeedSampleProvider(m_volSample, 100, new RALDEREN.SoundTouch.SoundTouchProfile(true, false));
                        m_spdPlaybackControl.PlaybackRate = this.PlaybackSpeed;
                        m_spdPlaybackControl.Volume = this.PlaybackVolume;
                        m_eqPlayback = new EqualizerSampleProvider(m_spdPlaybackControl);
                        m_wavePlayer.Init(m_eqPlayback, false);

                        ProcessToneChange();
                    }
                }
                else
                {
                    if (this.m_wavePlayer == null)
                    {
                        try
                        {
                            this.CreateWaveOutDevice();
                        }
                        catch (Exception ex)
                        {
                            Globals.clsMxLogging.UpdateActivityLog(940543, "A problem was encountered creating the outgoing driver " + ex.Message, (short)1, ex, 4);
                            RaldeRenException mmEx = new RaldeRenException("MultiMedia exception raised during playback.", ex);
                            this.RaiseErrorCondition(mmEx);
                            return false;
                        }

                        // The standard chain has no speed stage: SampleChannel applies the volume
                        // itself, and level reporting and the equalizer are attached as in the
                        // variable chain.
                        m_volSample = new SampleChannel(this.m_rawSource);
                        m_volSample.Volume = this.PlaybackVolume;
                        m_volSample.PreVolumeMeter += new EventHandler<StreamVolumeEventArgs>(RaisePlayback_VolumeLevel);
                        m_eqPlayback = new EqualizerSampleProvider(m_volSample);
                        m_wavePlayer.Init(m_eqPlayback, false);

                        ProcessToneChange();
                    }
                }
            }
            catch (Exception ex)
            {
                // A failure during chain set-up tears down the player and every chain stage, so
                // the next Play builds from scratch; m_rawSource is kept.
                Globals.clsMxLogging.UpdateActivityLog(940071, "A problem was encountered initializing output " + ex.Message, (short)1, ex, 4);

                m_wavePlayer.PlaybackStopped -= OnPlaybackStopped;
                m_wavePlayer.Dispose();
                m_wavePlayer = null;

                if (m_volSample != null)
                {
                    m_volSample.PreVolumeMeter -= RaisePlayback_VolumeLevel;
                    m_volSample = null;
                }

                if (m_eqPlayback != null)
                    m_eqPlayback = null;

                if (m_spdPlaybackControl != null)
                {
                    m_spdPlaybackControl.Dispose();
                    m_spdPlaybackControl = null;
                }
                return false;
            }

            // Reached only after a fresh chain build; the position timer is armed before playback
            // starts.
            this.DeviceAudioState = Globals.AudioState.Playing;

            // Setup the timer
            this.m_tmrPosition.Enabled = true;
            this.m_tmrPosition.AutoReset = false;
            this.m_tmrPosition.Start();

            // play the file - may take a while to ramp up the buffer
            this.m_wavePlayer.Play();

            return true;
        }

        /// <summary>
        /// Stops playing an audio file. No further play events can be performed until after calling the Record method.
        /// </summary>
        /// <returns>Returns status of player</returns>
        public bool StopPlaying()
        {
            try
            {
                // For non-Player types, when no speaker level is configured, the current master
                // volume is read and written back unchanged. Otherwise the level Play saved in
                // m_intTmpSpeakerLevel is restored.
                if (this.m_CurrRecType != Globals.DictationType.Player)
                {
                    if (this.m_intSpeakerLevel == 0)
                        this.m_intTmpSpeakerLevel = this.OutputMasterVolume();

                    this.SetSpeakerVolume(this.m_intTmpSpeakerLevel);
                }

                Globals.clsMxLogging.UpdateActivityLog(940075, "Enter", (short)3, 4);
                // The player is stopped but kept, so a later Play resumes through its
                // paused-or-stopped path instead of rebuilding the chain.
                if (this.m_wavePlayer != null)
                {
                    this.m_wavePlayer.Stop();
                    this.DeviceAudioState = Globals.AudioState.Stopped;
                    this.m_tmrPosition.Enabled = false;
                    this.m_tmrPosition.Stop();
                }
            }
            catch (Exception ex)
            {
                // Errors while stopping are logged and reported as false rather than thrown.
                Globals.clsMxLogging.UpdateActivityLog(940072, "A problem was encountered while stopping playback. ", (short)1, ex, 4);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Rewinds during playback. 
        /// </summary>
        /// <param name="intRewindSec">The number of seconds the player should rewind.
        /// Passing 0 seconds to this method will reset the playback position to the beginning of the file.
        /// </param>
        /// <returns>
        /// Returns status of rewind.
        /// </returns>
        public bool Rewind(int intRewindSec)
        {
            // Protect against the UI or application issuing rewind during record
            if (this.DeviceAudioState == Globals.AudioState.Recording || this.DeviceAudioState == Globals.AudioState.Monitoring || this.DeviceAudioState == Globals.AudioState.RequestedStart)
            {
                // Moving the play position is refused during recording, monitoring or a pending
                // start. Unlike the other failures, this one is thrown to the caller rather than
                // returned as false.
                Globals.clsMxLogging.UpdateActivityLog(940463, "Device State invalid for Rewind", (short)3, 4);
                throw new RaldeRenStateException("Invalid state, currently in record");
            }


            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940076, "Enter. Rewind amount: " + intRewindSec.ToString(), (short)3, 4);

                // Creates the same raw 16 kHz view as Play when a rewind comes first, so a later
                // Play reuses it.
                if (m_rawSource == null)
                    m_rawSource = new RawSourceWaveStream(m_memWavStream, new WaveFormat(16000, 16, 1));

                // At position 0 the call sets Stopped and returns false, so false means either an
                // error or that the start had already been reached.
                if (m_rawSource.Position == 0)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940084, "Already at beginning of file", (short)3, 4);
                    this.DeviceAudioState = Globals.AudioState.Stopped;
                    return false;
                }
                else if (intRewindSec == 0)
                {
                    // Reset the file position
                    m_rawSource.SetPosition(0);
                    // After each move, m_lngPosition mirrors the stream position and
                    // ProcessPlayingPosition is called.
                    m_lngPosition = m_rawSource.Position;
                    ProcessPlayingPosition();
                }
                else
                {
                    // The seconds are negated and passed to the one-argument Seek on m_rawSource.
                    // If the move lands on 0, playback stops, the wind direction is cleared and
                    // false is returned.
                    m_rawSource.Seek(intRewindSec * -1);
                    this.m_lngPosition = this.m_rawSource.Position;
                    this.ProcessPlayingPosition();

                    if (m_rawSource.Position == 0)
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940484, "Already at beginning of file", (short)3, 4);
                        if (this.DeviceAudioState == Globals.AudioState.Playing)
                            StopPlaying();
                        this.WindDirection = 0;
                        this.DeviceAudioState = Globals.AudioState.Stopped;
                        return false;
                    }
                }
            }
            catch (ThreadAbortException)
            {
                // Ignore, we're trying to kill this thread
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940073, "Exception calculating new audio position during rewind.", (short)1, ex, 4);
                return false;
            }
            return true;

        }


        /// <summary>
        /// Fast Forwards during playback. 
        /// </summary>
        /// <param name="intFFWRDSec">The number of seconds the player should be FFWRD.
        /// Passing 0 seconds to this method will advance the playback position to the end of the file.
        /// </param>
        /// <returns>
        /// Returns status of fast forward.
        /// </returns>
        public bool FastForward(int intFFWRDSec)
        {
            // Protect against the UI or application issuing fast forward during record
            if (this.DeviceAudioState == Globals.AudioState.Recording || this.DeviceAudioState == Globals.AudioState.Monitoring || this.DeviceAudioState == Globals.AudioState.RequestedStart)
            {
                Globals.clsMxLogging.UpdateActivityLog(940464, "Device State invalid for FastForward", (short)3, 4);
                throw new RaldeRenStateException("Invalid state, currently in record");
            }
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940082, "Enter. FFWRD amount: " + intFFWRDSec.ToString(), (short)3, 4);
                if (this.m_rawSource == null)
                    m_rawSource = new RawSourceWaveStream(m_memWavStream, new WaveFormat(16000, 16, 1));

                // At the end the wind is cleared, the state is set to Stopped and true is
                // returned, unlike Rewind, which returns false at the start.
                if (m_rawSource.Position == m_rawSource.Length)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940085, "Already at end of file", (short)3, 4);
                    this.WindDirection = 0;
                    this.DeviceAudioState = Globals.AudioState.Stopped;
                    return true;
                }
                else if (intFFWRDSec == 0)
                {
                    // Move the file position to the end
                    m_rawSource.SetPosition(m_rawSource.Length);
                    // Jumping to the end also ends a rewind in progress, WindDirection 1, through
                    // StopRewind.
                    m_lngPosition = m_rawSource.Position;
                    ProcessPlayingPosition();
                    if (this.WindDirection == 1) // Rewinding
                        this.StopRewind();
                }
                else
                {
                    // The seconds go to Seek unnegated. No end-of-stream check follows, so
                    // reaching the end is only detected by the check above on the next call.
                    m_rawSource.Seek(intFFWRDSec);
                    m_lngPosition = m_rawSource.Position;
                    this.ProcessPlayingPosition();
                }
            }
            catch (ThreadAbortException)
            {
                // Ignore, we're trying to kill this thread
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940083, "Exception calculating new audio position during FFWRD.", (short)1, ex, 4);
                return false;
            }

            return true;

        }

        /// <summary>
        /// Rewinds during playback. 
        /// </summary>
        /// <param name="dblRewindSec">The number of seconds the player should rewind.
        /// Passing 0 seconds to this method will reset the playback position to the beginning of the file.
        /// </param>
        /// <returns>
        /// Returns status of rewind.
        /// </returns>
        public bool Rewind(double dblRewindSec)
        {
            // Protect against the UI or application issuing rewind during record
            if (this.DeviceAudioState == Globals.AudioState.Recording || this.DeviceAudioState == Globals.AudioState.Monitoring || this.DeviceAudioState == Globals.AudioState.RequestedStart)
            {
                // Same checks and flow as the integer overload, but the amount may be fractional,
                // for example 2.5 seconds.
                Globals.clsMxLogging.UpdateActivityLog(940463, "Device State invalid for Rewind", (short)3, 4);
                throw new RaldeRenStateException("Invalid state, currently in record");
            }


            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940076, "Enter. Rewind amount: " + dblRewindSec.ToString(), (short)3, 4);

                if (m_rawSource == null)
                    m_rawSource = new RawSourceWaveStream(m_memWavStream, new WaveFormat(16000, 16, 1));

                if (m_rawSource.Position == 0)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940084, "Already at beginning of file", (short)3, 4);
                    this.DeviceAudioState = Globals.AudioState.Stopped;
                    return false;
                }
                else if (dblRewindSec == 0)
                {
                    // Reset the file position
                    m_rawSource.SetPosition(0);
                    // Reached only for an exact 0.0; a small value such as 0.001 takes the Seek
                    // path instead.
                    m_lngPosition = m_rawSource.Position;
                    ProcessPlayingPosition();
                }
                else
                {
                    // A 2.5-second rewind passes -2.5 to Seek. Landing on 0 stops playback and
                    // returns false, as in the integer overload.
                    m_rawSource.Seek(dblRewindSec * -1);
                    this.m_lngPosition = this.m_rawSource.Position;
                    this.ProcessPlayingPosition();

                    if (m_rawSource.Position == 0)
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940484, "Already at beginning of file", (short)3, 4);
                        if (this.DeviceAudioState == Globals.AudioState.Playing)
                            StopPlaying();
                        this.WindDirection = 0;
                        this.DeviceAudioState = Globals.AudioState.Stopped;
                        return false;
                    }
                }
            }
            catch (ThreadAbortException)
            {
                // Ignore, we're trying to kill this thread
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940073, "Exception calculating new audio position during rewind.", (short)1, ex, 4);
                return false;
            }
            return true;

        }

        #endregion
    }
}
