/*
 * Manages the lifecycle of a dictation's audio buffers and writers in the engine class.
 * StartDictation prepares in-memory WAV, u-law, listening and OGG streams, plus optional on-disk
 * WAV writers, for the chosen dictation type. StartRecording arms the level and position timers
 * and launches a record thread for the current type. StopDictation flushes, encodes and writes out
 * the result for whichever type m_CurrRecType names, then returns the device to a stopped or
 * listening state. ResetBufferData empties the shared memory streams and can rebuild the speech
 * streams, and Deinitialize tears down timers, devices and encoders. The methods share fields such
 * as m_memWavStream, m_memWriter, m_waveWriter, m_rawSource, InDictation and DeviceAudioState, and
 * StopDictation does nothing unless StartDictation has set InDictation.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Text.RegularExpressions;
using System.Threading;
using NAudio.CoreAudioApi;
using RALDEREN.Opus.Oggfile;
using Concentus.Structs; using Concentus.Enums;
using RALDEREN.Opus.WebmFile;
using NAudio.Utils;
using RALDEREN.Vorbis;
using RALDEREN.Vorbis.OggVorbis;
using NAudio.Wave;
using NAudio.Wave;
using MXLOGGING;

namespace RALDEREN
{
    /// <summary>
    /// RaldeRen. Main class in the engine
    /// </summary>
    public partial class clsRaldeRen : IDisposable
    {
        /// <summary>
        /// Called from a reset when mx_dictation_service was re-initiated
        /// We need to re-initialize our buffers
        /// </summary>
        public void ResetBufferData(bool blnReload = false)
        {
            // Any failure inside is only logged at level 2 in the catch below; the caller is not
            // told, and streams after the failing step keep their old contents.
            try
            {
                // A stream that is still null stays null; only existing streams are replaced, so
                // this method never creates a buffer that StartDictation creates lazily.
                if (m_memOGGStream != null)
                {
                    if (m_memOGGStream.Length > 0)
                    {
                        // Clearing runs only when the stream holds data. GetBuffer returns the
                        // whole backing array including unused capacity, so clearing d.Length
                        // zeroes every byte the array holds: a stream of Length 1000 with capacity
                        // 1024 has all 1024 bytes cleared.
                        var d = m_memOGGStream.GetBuffer();
                        Array.Clear(d, 0, d.Length);
                    }
                    // The old stream is truncated and dropped for a new empty MemoryStream, and
                    // the shared counter m_intCurPosition goes back to 0 with it; each of the
                    // three blocks resets that counter, so it is 0 if any of the streams existed.
                    m_memOGGStream.SetLength(0);
                    m_memOGGStream = null;
                    m_memOGGStream = new MemoryStream();
                    m_intCurPosition = 0;
                }
                // Same treatment for the u-law buffer that Shortcut dictations record into.
                if (m_memULawStream != null)
                {
                    if (m_memULawStream.Length > 0)
                    {
                        var d = m_memULawStream.GetBuffer();
                        Array.Clear(d, 0, d.Length);
                    }
                    m_memULawStream.SetLength(0);
                    m_memULawStream = null;
                    m_memULawStream = new MemoryStream();
                    m_intCurPosition = 0;
                }
                // Same treatment for the WAV buffer used by the Standard, Expert,
                // LocalShortcutStreaming and Tuning dictations.
                if (m_memWavStream != null)
                {
                    if (m_memWavStream.Length > 0)
                    {
                        var d = m_memWavStream.GetBuffer();
                        Array.Clear(d, 0, d.Length);
                    }
                    m_memWavStream.SetLength(0);
                    m_memWavStream = null;
                    m_memWavStream = new MemoryStream();
                    m_intCurPosition = 0;
                }
                // Only a reload rebuilds the four SpeechStream buffers: each existing one is
                // closed and replaced by a new SpeechStream constructed with 100000, and any that
                // is null stays null.
                if (blnReload)
                {
                    if (m_memAlwyLstnStrm != null)
                    {
                        m_memAlwyLstnStrm.Close();
                        m_memAlwyLstnStrm = null;
                        m_memAlwyLstnStrm = new SpeechStream(100000);
                    }
                    if (m_memCmdStrm != null)
                    {
                        m_memCmdStrm.Close();
                        m_memCmdStrm = null;
                        m_memCmdStrm = new SpeechStream(100000);
                    }
                    if (m_memCmboBxStrm != null)
                    {
                        m_memCmboBxStrm.Close();
                        m_memCmboBxStrm = null;
                        m_memCmboBxStrm = new SpeechStream(100000);
                    }
                    if (m_memSpellingStrm != null)
                    {
                        m_memSpellingStrm.Close();
                        m_memSpellingStrm = null;
                        m_memSpellingStrm = new SpeechStream(100000);
                    }
                }
            }
            catch (Exception e)
            {
                Globals.clsMxLogging.UpdateActivityLog(940415, "There was a problem resetting the buffers: " + e.Message, 2);
            }
        }

        /// <summary>
        /// Clean up, call this method when you exit you application.
        /// </summary>
        public void Deinitialize()
        {
            // Teardown runs in a fixed order: pink noise first, then timers, then the wave-in
            // device and Cleanup, then device objects and encoders. An exception at any step skips
            // the steps after it and is only logged, never rethrown.
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940383, "Enter");
                //Stop the pink noise prior to closing the audio bus
                StopPinkNoise();

                // Each timer is stopped and its Elapsed handler detached before Dispose, and the
                // field is nulled, so a later StartRecording builds and subscribes a new timer
                // rather than reusing a disposed one.
                if (m_tmrRecLevel != null)
                {
                    m_tmrRecLevel.Enabled = false;
                    m_tmrRecLevel.Stop();
                    m_tmrRecLevel.Elapsed -= tmrRecLevel_Elapsed;
                    m_tmrRecLevel.Dispose();
                    m_tmrRecLevel = null;
                }
                if (m_tmrPosition != null)
                {
                    m_tmrPosition.Enabled = false;
                    m_tmrPosition.Stop();
                    m_tmrPosition.Elapsed -= tmrPosition_Elapsed;
                    m_tmrPosition.Dispose();
                    m_tmrPosition = null;
                }
                // The tuning and listen-data timers are torn down the same way, without touching
                // Enabled.
                if (m_tmrTuningCheck != null)
                {
                    m_tmrTuningCheck.Stop();
                    m_tmrTuningCheck.Elapsed -= CheckLevel;
                    m_tmrTuningCheck.Dispose();
                    m_tmrTuningCheck = null;
                }
                if (m_tmrTuningLength != null)
                {
                    m_tmrTuningLength.Stop();
                    m_tmrTuningLength.Elapsed -= CheckTuningLength;
                    m_tmrTuningLength.Dispose();
                    m_tmrTuningLength = null;
                }
                if (m_tmrListenData != null)
                {
                    m_tmrListenData.Stop();
                    m_tmrListenData.Elapsed -= m_tmrListenData_Elapsed;
                    m_tmrListenData.Dispose();
                    m_tmrListenData = null;
                }

                // The capture device is closed and Cleanup(false, true) runs before the device
                // objects below are disposed.
                CloseWaveInDevice();

                Cleanup(false, true);

                // Device lists are cleared and dropped; the selected input, recording and output
                // items dispose their underlying Device only when one is attached.
                if (m_enuDeviceEnumerator != null)
                {
                    m_enuDeviceEnumerator.Dispose();
                    m_enuDeviceEnumerator = null;
                }
                if (m_lstInputDevices != null)
                {
                    m_lstInputDevices.Clear();
                    m_lstInputDevices = null;
                }
                if (m_lstOutputDevices != null)
                {
                    m_lstOutputDevices.Clear();
                    m_lstOutputDevices = null;
                }
                if (m_itmInputDevice != null)
                {
                    if (m_itmInputDevice.Device != null)
                    {
                        m_itmInputDevice.Device.Dispose();
                    }
                    m_itmInputDevice = null;
                }
                // The volume-notification handler is removed before Dispose so the endpoint no
                // longer holds this instance's callback.
                if (m_waveInDevice != null)
                {
                    m_waveInDevice.AudioEndpointVolume.OnVolumeNotification -= AudioEndpointVolume_OnVolumeNotification;
                    m_waveInDevice.Dispose();
                    m_waveInDevice = null;
                }

                if (m_RecordDevice != null)
                {
                    if (m_RecordDevice.Device != null)
                    {
                        m_RecordDevice.Device.Dispose();
                    }
                    m_RecordDevice = null;
                }
                if (m_itmOutputDevice != null)
                {
                    if (m_itmOutputDevice.Device != null)
                    {
                        m_itmOutputDevice.Device.Dispose();
                    }
                    m_itmOutputDevice = null;
                }

                // The encoder setup is only dereferenced, while the volume aggregator has both
                // event handlers detached before the field is cleared.
                if (m_encoderSetup != null)
                {
                    m_encoderSetup = null;
                }
                if (VolumeAggregator != null)
                {
                    VolumeAggregator.MaximumCalculated -= OnRecorderMaximumCalculated;
                    VolumeAggregator.FftCalculated -= OnFFTCalculated;
                    VolumeAggregator = null;
                }

                if (m_OpusWebmEncode != null)
                {
                    m_OpusWebmEncode.Dispose();
                }
                Globals.clsMxLogging.UpdateActivityLog(940385, "Exit");
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940000, "Exception on exit - " + ex.Message);
            }
        } // end Deinitialize

        /// <summary>
        /// Start a dictation, recording is not started yet.
        /// </summary>
        public bool StartDictation(int intType)
        {
            // blnRetVal starts true and no branch sets it false, so the method returns true
            // whenever it does not throw.
            var blnRetVal = true;
            Globals.clsMxLogging.UpdateActivityLog(940026, "Enter");
            try
            {
                // A second call while InDictation is set reports success without doing anything:
                // the type passed in is ignored and m_intOrigRecType keeps the earlier value.
                if (InDictation)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940135, "Already in a dictation", 4);
                    return blnRetVal;
                }
                // InDictation is raised before any buffer work so a repeated call returns early;
                // the catch below lowers it again if setup fails.
                InDictation = true;

                Globals.clsMxLogging.UpdateActivityLog(940003, "Starting dictation:= " + ((Globals.DictationType)intType).ToString());
                // The int is cast without a range check; a value matching no case falls to
                // default, prepares nothing, yet is still stored in m_intOrigRecType and leaves
                // InDictation set.
                var dtNewType = (Globals.DictationType)intType;
                switch (dtNewType)
                {
                    // Standard keeps an in-memory WAV copy and writes the same format to
                    // m_strOutFilename under the standard-mode dictation path; all setup is
                    // skipped when m_waveWriter already exists, and the previous AGC counter
                    // always restarts at 0.
                    case Globals.DictationType.Standard:
                        m_dblPrvAGCcounter = 0;
                        blnRetVal = true;
                        if (m_waveWriter == null)
                        {
                            if (m_memWavStream == null)
                            {
                                m_memWavStream = new MemoryStream();
                            }
                            else if (!Reloading)
                            {
                                // Outside a reload the existing buffer is zeroed and truncated;
                                // during a reload it is kept, because the Reloading block below
                                // copies its bytes into the new file.
                                var d = m_memWavStream.GetBuffer();
                                Array.Clear(d, 0, d.Length);
                                m_memWavStream.Position = 0L;
                                m_memWavStream.SetLength(0L);
                                m_intCurPosition = 0;
                            }
                            if (m_memWriter == null)
                            {
                                // IgnoreDisposeStream lets the writer be disposed without closing
                                // m_memWavStream, which m_rawSource and StopDictation still read;
                                // the writer is only created when none exists.
                                m_memWriter = new WaveFileWriter(new IgnoreDisposeStream(m_memWavStream),
                                    m_waveIn.WaveFormat);
                            }
                            // These writers take m_waveIn.WaveFormat, so m_waveIn must already
                            // exist; if it is null the exception is logged, InDictation is reset
                            // and a RaldeRenException is thrown.
                            m_waveWriter = new WaveFileWriter(Path.Combine(Globals.strStandardModeDictationPath, m_strOutFilename), m_waveIn.WaveFormat);
                            if (m_rawSource == null)
                            {
                                // m_rawSource reads the same memory buffer in the capture format
                                // and is created once; an existing one is reused as it is.
                                m_rawSource = new RawSourceWaveStream(m_memWavStream, m_waveIn.WaveFormat);
                            }
                            if (Reloading)
                            {
                                // On a reload the whole buffer, from byte 0 to Length, is written
                                // into the new disk file so the file starts with the audio already
                                // captured, and the raw source is then positioned at its end.
                                m_rawSource.SetPosition(0L);
                                m_waveWriter.Write(m_memWavStream.ToArray(), 0, (int)m_memWavStream.Length);
                                m_waveWriter.Flush();
                                m_rawSource.SetPosition(m_rawSource.Length);
                            }
                        }

                        break;
                    // Shortcut records into the u-law buffer in Globals.uLawFormat. The buffer is
                    // created only if missing and is not cleared here, so leftover bytes remain
                    // unless ResetBufferData emptied it, and every call attaches a new memory
                    // writer.
                    case Globals.DictationType.Shortcut:
                        blnRetVal = true;
                        if (m_memULawStream == null)
                        {
                            m_memULawStream = new MemoryStream();
                            m_intCurPosition = 0;
                        }
                        m_memWriter = new WaveFileWriter(new IgnoreDisposeStream(m_memULawStream), Globals.uLawFormat);
                        break;

                    // Expert takes one of two paths depending on whether the device is already in
                    // the Listening audio state.
                    case Globals.DictationType.Expert:
                        blnRetVal = true;
                        if (DeviceAudioState == Globals.AudioState.Listening)
                        {
                            // While listening, the WAV buffer is only created if missing, never
                            // cleared, and a new memory writer is attached; this path prepares no
                            // disk writer and no OGG buffer.
                            if (m_memWavStream == null)
                            {
                                m_memWavStream = new MemoryStream();
                                m_intCurPosition = 0;
                            }

                            m_memWriter = new WaveFileWriter(new IgnoreDisposeStream(m_memWavStream), m_waveIn.WaveFormat);
                        }
                        else
                        {
                            if (m_waveWriter == null)
                            {
                                // Otherwise, when no disk writer exists yet, an existing WAV
                                // buffer is always emptied, even during a reload, unlike the
                                // Standard case.
                                if (m_memWavStream == null)
                                {
                                    m_memWavStream = new MemoryStream();
                                    m_intCurPosition = 0;
                                }
                                else
                                {
                                    var d = m_memWavStream.GetBuffer();
                                    Array.Clear(d, 0, d.Length);
                                    m_memWavStream.Position = 0L;
                                    m_memWavStream.SetLength(0L);
                                    m_intCurPosition = 0;
                                }

                                if (m_memWriter == null)
                                {
                                    m_memWriter = new WaveFileWriter(new IgnoreDisposeStream(m_memWavStream), m_waveIn.WaveFormat);
                                }
                                // The disk writer is optional here: with a null or empty
                                // m_strOutFilename only the memory copy is kept, which is why the
                                // reload copy below checks m_waveWriter.
                                if (!string.IsNullOrEmpty(m_strOutFilename))
                                {
                                    m_waveWriter = new WaveFileWriter(Path.Combine(Globals.strStandardModeDictationPath, m_strOutFilename), m_waveIn.WaveFormat);
                                }
                                if (m_rawSource == null)
                                {
                                    m_rawSource = new RawSourceWaveStream(m_memWavStream, m_waveIn.WaveFormat);
                                }
                                if (Reloading)
                                {
                                    m_rawSource.SetPosition(0L);
                                    if (m_waveWriter != null)
                                    {
                                        m_waveWriter.Write(m_memWavStream.ToArray(), 0, (int)m_memWavStream.Length);
                                        m_waveWriter.Flush();
                                    }
                                    m_rawSource.SetPosition(m_rawSource.Length);
                                }
                            }

                            // Both branches leave a new empty OGG buffer in m_memOGGStream for the
                            // encoder; only replacing an existing one also resets
                            // m_intCurPosition.
                            if (m_memOGGStream != null)
                            {
                                m_memOGGStream.SetLength(0);
                                m_memOGGStream = null;
                                m_memOGGStream = new MemoryStream();
                                m_intCurPosition = 0;
                            }
                            else
                            {
                                m_memOGGStream = new MemoryStream();
                            }
                        }
                        break;

                    // LocalShortcutStreaming needs m_memCmdStrm to exist: it is flushed and
                    // AddStreamSilence(1) is called before the WAV buffer is prepared, and a null
                    // stream makes the whole start fail through the catch below.
                    case Globals.DictationType.LocalShortcutStreaming:
                        blnRetVal = true;

                        m_memCmdStrm.Flush();
                        AddStreamSilence(1);

                        // The WAV buffer is emptied unconditionally and a new memory writer is
                        // always attached, so each local shortcut starts from an empty buffer.
                        if (m_memWavStream == null)
                        {
                            m_memWavStream = new MemoryStream();
                            m_intCurPosition = 0;
                        }
                        else
                        {
                            var d = m_memWavStream.GetBuffer();
                            Array.Clear(d, 0, d.Length);
                            m_memWavStream.Position = 0L;
                            m_memWavStream.SetLength(0L);
                            m_intCurPosition = 0;
                        }

                        m_memWriter = new WaveFileWriter(new IgnoreDisposeStream(m_memWavStream), m_waveIn.WaveFormat);

                        break;

                    // Listening uses its own buffer, counter and writers (m_memLstnStream,
                    // m_intListenPosition, m_memLstnWriter, m_wavLstnWriter), so it does not
                    // disturb the WAV buffer used by the other types.
                    case Globals.DictationType.Listening:
                        blnRetVal = true;

                        // When the device is already listening, only a new memory writer is
                        // attached to the existing or new listen buffer; its contents are not
                        // cleared.
                        if (DeviceAudioState == Globals.AudioState.Listening)
                        {
                            // device is already open and listening
                            if (m_memLstnStream == null)
                            {
                                m_memLstnStream = new MemoryStream();
                                m_intListenPosition = 0;
                            }
                            m_memLstnWriter = new WaveFileWriter(new IgnoreDisposeStream(m_memLstnStream), m_waveIn.WaveFormat);
                        }
                        else
                        {
                            // Otherwise the listen buffer is set up like Standard's, with the disk
                            // file under the same path and name, and on a reload its existing
                            // contents are copied into that file.
                            if (m_wavLstnWriter == null)
                            {
                                if (m_memLstnStream == null)
                                {
                                    m_memLstnStream = new MemoryStream();
                                    m_intListenPosition = 0;
                                }
                                if (m_memLstnWriter == null)
                                {
                                    m_memLstnWriter = new WaveFileWriter(new IgnoreDisposeStream(m_memLstnStream), m_waveIn.WaveFormat);
                                }
                                m_wavLstnWriter = new WaveFileWriter(Path.Combine(Globals.strStandardModeDictationPath, m_strOutFilename), m_waveIn.WaveFormat);
                                // m_rawSource is built over the listen buffer only if it does not
                                // already exist; an existing one is kept whatever stream it reads.
                                if (m_rawSource == null)
                                {
                                    m_rawSource = new RawSourceWaveStream(m_memLstnStream, m_waveIn.WaveFormat);
                                }
                                if (Reloading)
                                {
                                    m_rawSource.SetPosition(0L);
                                    m_wavLstnWriter.Write(m_memLstnStream.ToArray(), 0, (int)m_memLstnStream.Length);
                                    m_wavLstnWriter.Flush();
                                    m_rawSource.SetPosition(m_rawSource.Length);
                                }
                            }
                        }

                        break;
                    // Tuning writes a fixed 16000 Hz, 16-bit, mono format, and this branch does
                    // not read m_waveIn. The buffer is cleared only when it holds data, and
                    // m_intCurPosition is left unchanged.
                    case Globals.DictationType.Tuning:
                        if (m_memWavStream == null)
                        {
                            m_memWavStream = new MemoryStream();
                        }
                        else if (m_memWavStream.Length > 0L)
                        {
                            var d = m_memWavStream.GetBuffer();
                            Array.Clear(d, 0, d.Length);
                            m_memWavStream.Position = 0L;
                            m_memWavStream.SetLength(0L);
                        }
                        m_memWriter = new WaveFileWriter(new IgnoreDisposeStream(m_memWavStream), new WaveFormat(16000, 16, 1));
                        break;
                    default:
                        break;
                }
                // The prepared type is recorded as an int, while StopDictation chooses its branch
                // from m_CurrRecType.
                m_intOrigRecType = (int)dtNewType;
            }
            catch (Exception ex)
            {

                Globals.clsMxLogging.UpdateActivityLog(940027, "There was a problem starting dictation", Globals.clsMxLogging.ERROR_LOG, ex);
                InDictation = false;
                // Setup failures are logged, then rethrown wrapped, so callers see
                // RaldeRenException.
                throw new RaldeRenException("Exception starting dictation", ex);
            }
            Globals.clsMxLogging.UpdateActivityLog(940507, "Exit", Globals.clsMxLogging.LOW_LOG);
            return blnRetVal;
        } // end StartDictation

        /// <summary>
        /// Stop the recording of the dictation. FinaliseDictation must be called to actually
        /// generate the necessary files.
        /// </summary>
        void StopDictation()
        {
            // dblPause holds the value CheckAGCProcess returns for RealTime dictations; for every
            // other type it stays 0.
            double dblPause = 0;
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940041, "Enter");
                // While listening is active the method returns at once, leaving InDictation set
                // and the recording untouched; the finally block still logs the exit.
                if (m_blnListenActive)
                {
                    return;
                }

                // Calling stop twice is harmless: the second call finds InDictation false and
                // returns.
                if (!InDictation)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940390, "Not in a dictation", Globals.clsMxLogging.LOW_LOG);
                    return;
                }

                // InDictation is cleared before the per-type work, so it stays false even if a
                // later step throws, and a retry returns at the check above.
                InDictation = false;
                m_stpVocalDecay.Stop();
                m_stpSilenceWatch.Stop();

                // Each branch below is a separate if on m_CurrRecType, but the values are
                // distinct, so at most one runs. A type with no branch, such as Tuning, only
                // clears InDictation and stops the two stopwatches.
                if (m_CurrRecType == Globals.DictationType.Standard)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940012, "Enter", Globals.clsMxLogging.LOW_LOG);
                    // Both writers are flushed before ProcessPositionInformation(true) and
                    // FinalizeWaveFile, so pending audio reaches the file and the memory buffer
                    // before position processing and finalization run.
                    if (m_waveWriter != null)
                    {
                        m_waveWriter.Flush();
                    }
                    if (m_memWriter != null)
                    {
                        m_memWriter.Flush();
                    }
                    ProcessPositionInformation(true);
                    if (!m_blnListenActive)
                    {
                        FinalizeWaveFile();
                    }

                    if (m_waveIn != null)
                    {
                        // Need the completed memory buffer written to disk, then do the encode.
                        if (m_memWavStream != null && m_memWavStream.Length > 0)
                        {
                            // The memory buffer is copied through a new WaveFileWriter, which adds
                            // a WAV header when it is disposed.
                            // Disposing m_memWriter above left the position just past the buffer's
                            // own header, so only the audio is copied.
                            var mem = new MemoryStream();
                            var memWriter = new WaveFileWriter(new IgnoreDisposeStream(mem), m_waveIn.WaveFormat);
                            m_memWavStream.CopyTo(memWriter);
                            mem.Position = 0L;
                            memWriter.Flush();
                            memWriter.Dispose();

                            // FileMode.Create replaces any file at the same path that m_waveWriter
                            // was opened on with the rebuilt copy; mem.WriteTo copies all of mem
                            // regardless of its Position.
                            using (var fileStream = new FileStream(Path.Combine(Globals.strStandardModeDictationPath, m_strOutFilename), FileMode.Create, FileAccess.Write))
                            {
                                mem.WriteTo(fileStream);
                                fileStream.Flush();
                            }
                            mem.Dispose();
                            mem = null;
                            // The 100 ms pause sits between closing the written file and
                            // EncodeOGGFile, which takes that file by its path.
                            Thread.Sleep(100);
                            // Vorbis encoding of Standard Mode
                            EncodeOGGFile(Path.Combine(Globals.strStandardModeDictationPath, m_strOutFilename), null, false);
                        }

                        // CloseWaveOut and the AGC counter reset run whenever m_waveIn exists,
                        // even when the buffer was empty and nothing was encoded.
                        CloseWaveOut();

                        m_dblPrvAGCcounter = 0;

                    }

                    // The final state is Listening or Stopped depending on m_blnListenActive at
                    // this point.
                    if (m_blnListenActive)
                    {
                        DeviceAudioState = Globals.AudioState.Listening;
                    }
                    else
                    {
                        DeviceAudioState = Globals.AudioState.Stopped;
                    }
                    // Only the Standard, Shortcut and RealTime branches restart pink noise, after
                    // Cleanup and a 50 ms pause, and none does so when the audio runs through
                    // Citrix.
                    Cleanup(true, true);
                    Thread.Sleep(50);

                    // Start pinking the bus
                    if (!IsCitrixAudio)
                    {
                        StartPinkNoise();
                    }
                }
                //====================================================================================
                // Added For Shortcut Mode
                //====================================================================================
                if (m_CurrRecType == Globals.DictationType.Shortcut)
                {
                    // Shortcut has no disk writer: the u-law memory writer is flushed and
                    // finalized, and the device goes straight to Stopped.
                    Globals.clsMxLogging.UpdateActivityLog(940186, "Shortcut Enter");

                    if (m_memWriter != null)
                    {
                        m_memWriter.Flush();
                    }

                    FinalizeWaveFile();

                    DeviceAudioState = Globals.AudioState.Stopped;
                    Cleanup(true, true);
                    Thread.Sleep(50);

                    // Start pinking the bus
                    if (!IsCitrixAudio)
                    {
                        StartPinkNoise();
                    }
                }

                //====================================================================================
                // Added For Dictate Mode
                //====================================================================================
                if (m_CurrRecType == Globals.DictationType.RealTime)
                {
                    // RealTime runs WaitForDoRecordingToComplete and position processing before
                    // any encoder is flushed or finished.
                    WaitForDoRecordingToComplete();
                    ProcessPositionInformation(true);

                    // With WebM output, the writer gets the zero block and Finish only when it
                    // exists and is not yet finalized, so a finalized writer is left alone.
                    if (m_blnUseWebmAudio)
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940243, "Use webm", Globals.clsMxLogging.LOW_LOG);
                        var bytes = new byte[3200];
                        for (var x = 0; x < bytes.Length; x++)
                        {
                            bytes[x] = 0;
                        }
                        if (m_WebmOpusOut != null && !m_WebmOpusOut.IsFinalized)
                        {
                            m_WebmOpusOut.WriteSamples(bytes, 0, bytes.Length);
                            m_WebmOpusOut.Finish();
                        }
                    }
                    else if (!m_blnEncoderFinished)
                    {
                        // Encode one additional 200ms packet of silence to flush ogg encoder
                        var bytes = new byte[3200];
                        for (var x = 0; x < bytes.Length; x++)
                        {
                            bytes[x] = 0;
                        }
                        // m_blnEncoderFinished guards the OGG path, so the silence block and
                        // FlushOgg happen only while the encoder has not been finished; the whole
                        // 3200-byte block is passed with its full length.
                        EncodeOggBuffer(bytes, bytes.Length);
                        m_encoderState.FlushOgg();
                        Globals.clsMxLogging.UpdateActivityLog(940243, "Current Ogg Stream Size:=" + m_memOGGStream.Length.ToString(), Globals.clsMxLogging.LOW_LOG);
                    }

                    if (m_memWriter != null)
                    {
                        // Recorded time is bytes written divided by bytes per second: for example,
                        // 320000 bytes at an AverageBytesPerSecond of 32000 adds 10 seconds to
                        // m_dblAGCcounter.
                        var tsRecorded = TimeSpan.FromSeconds((double)m_memWriter.Length / m_memWriter.WaveFormat.AverageBytesPerSecond);
                        m_dblAGCcounter += tsRecorded.TotalSeconds;
                    }

                    if (!m_blnUseWebmAudio)
                    {
                        // The OGG encoder is finished and the flag set after the flush above, so a
                        // later pass skips the silence block and FlushOgg.
                        m_encoderState.Finish();
                        m_blnEncoderFinished = true;
                    }

                    Globals.clsMxLogging.UpdateActivityLog(940242, "Finalizing Last Recording", 2);
                    FinalizeWaveFile();
                    DeviceAudioState = Globals.AudioState.Stopped;

                    // A non-zero pause value from CheckAGCProcess is passed on through
                    // RaiseAGCLevelChange; a zero value raises nothing.
                    dblPause = CheckAGCProcess();
                    if (dblPause != 0)
                    {
                        RaiseAGCLevelChange(dblPause);
                    }

                    Cleanup(true, true);
                    Thread.Sleep(50);

                    // Start pinking the bus
                    if (!IsCitrixAudio)
                    {
                        StartPinkNoise();
                    }
                }

                //====================================================================================
                // Added For Expert Mode
                //====================================================================================

                if (m_CurrRecType == Globals.DictationType.Expert)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940272, "Expert Enter", Globals.clsMxLogging.LOW_LOG);

                    // One zero-filled 3200-byte block serves as the final silence for whichever
                    // encoder Expert uses: OGG Opus, WebM, or the plain OGG encoder.
                    var bytes = new byte[3200];
                    for (var x = 0; x < bytes.Length; x++)
                    {
                        bytes[x] = 0;
                    }

                    // The flags are checked in order, so m_blnUseOPUS wins over m_blnUseWebmAudio,
                    // and the plain OGG path runs only when both are false and m_blnUseExpertOGG
                    // is true.
                    if (m_blnUseOPUS)
                    {
                        // m_OggOpusOut is used without a null check, so the Opus flag needs a
                        // writer to exist; an already finalized writer is skipped.
                        if (!m_OggOpusOut.IsFinalized)
                        {
                            m_OggOpusOut.WriteSamples(bytes, 0, bytes.Length);
                            m_OggOpusOut.Flush();
                            m_OggOpusOut.Finish();
                        }

                        if (m_strOutFilename != string.Empty)
                        {
                            // The output name swaps a trailing .wav, matched case-insensitively,
                            // for .opus: Dict01.WAV becomes Dict01.opus, while a name without that
                            // ending is used unchanged.
                            var strOutFileName = Regex.Replace(m_strOutFilename, @"\.wav$", ".opus", RegexOptions.IgnoreCase);
                            try
                            {
                                using (var fileStream = new FileStream(Path.Combine(Globals.strStandardModeDictationPath, strOutFileName), FileMode.Create,
                                    FileAccess.Write))
                                {
                                    // The whole encoded buffer is copied from byte 0, wherever the
                                    // encoder left the position.
                                    m_memOGGStream.Position = 0L;
                                    m_memOGGStream.CopyTo(fileStream);
                                    fileStream.Flush();
                                }
                            }
                            catch (Exception ex)
                            {
                                // A write failure is logged and reported through
                                // RaiseErrorCondition without rethrowing, so the rest of the stop,
                                // including FinalizeWaveFile and Cleanup, still runs.
                                Globals.clsMxLogging.UpdateActivityLog(940540, "A problem was encountered writing the OPUS file: " + strOutFileName, Globals.clsMxLogging.ERROR_LOG, ex);
                                var newEx = new RaldeRenException("Exception writing the OPUS file", ex);
                                RaiseErrorCondition(newEx);
                            }
                        }
                    }
                    else if (m_blnUseWebmAudio)
                    {
                        // Flush any remaining opus encoded data from the .net stream...
                        // Close the file writer...
                        if (m_WebmOpusOut != null && !m_WebmOpusOut.IsFinalized)
                        {
                            m_WebmOpusOut.WriteSamples(bytes, 0, bytes.Length);
                            m_WebmOpusOut.Finish();
                        }

                        // If writing to temp shortcut folder, just write to memory stream...
                        if (!string.IsNullOrEmpty(m_strOutFilename))
                        {
                            // Same as the Opus branch but with a .webm ending; with a null or
                            // empty name the encoded data stays only in m_memOGGStream.
                            var strOutFileName = Regex.Replace(m_strOutFilename, @"\.wav$", ".webm", RegexOptions.IgnoreCase);
                            try
                            {
                                using (var fileStream = new FileStream(Path.Combine(Globals.strStandardModeDictationPath, strOutFileName), FileMode.Create,
                                    FileAccess.Write))
                                {
                                    m_memOGGStream.Position = 0L;
                                    m_memOGGStream.CopyTo(fileStream);
                                    fileStream.Flush();
                                }
                            }
                            catch (Exception ex) //Maybe the file is locked
                            {
                                Globals.clsMxLogging.UpdateActivityLog(940655, "A problem was encountered writing the Webm file: " + strOutFileName, Globals.clsMxLogging.ERROR_LOG, ex);
                                var newEx = new RaldeRenException("Exception writing the OPUS file", ex);
                                RaiseErrorCondition(newEx);
                            }
                        }
                    }
                    else
                    {
                        // The plain OGG path only flushes the encoder; unlike RealTime, it neither
                        // finishes the encoder nor writes a separate file here.
                        if (m_blnUseExpertOGG)
                        {
                            // Only call EncodeOggBuffer when not using Webm
                            // Encode one additional 200ms packet of silence to flush ogg encoder
                            if (!m_blnEncoderFinished)
                            {
                                var bytes1 = new byte[3200];
                                for (var x = 0; x < bytes1.Length; x++)
                                {
                                    bytes1[x] = 0;
                                }
                                EncodeOggBuffer(bytes1, bytes1.Length);
                                m_encoderState.FlushOgg();
                                Globals.clsMxLogging.UpdateActivityLog(940243, "Current Ogg Stream Size:=" + m_memOGGStream.Length.ToString(), Globals.clsMxLogging.LOW_LOG);
                            }
                        }
                    }

                    // Whatever the encoder, the WAV writers are flushed, positions processed and
                    // the WAV finalized after the compressed output has been handled.
                    if (m_waveWriter != null)
                    {
                        m_waveWriter.Flush();
                    }
                    if (m_memWriter != null)
                    {
                        m_memWriter.Flush();
                    }
                    ProcessPositionInformation(true);
                    //Stop Expert Mode's Wav writer...
                    FinalizeWaveFile();

                    if (m_waveIn != null)
                    {
                        CloseWaveOut();
                    }
                    // Unlike Standard, this branch sets Stopped whatever the listen flag says and
                    // does not restart pink noise.
                    DeviceAudioState = Globals.AudioState.Stopped;
                    Cleanup(true, true);
                }
                //====================================================================================
                // Added For Local ShortcutStreaming Mode
                //====================================================================================

                if (m_CurrRecType == Globals.DictationType.LocalShortcutStreaming)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940273, "Local Shortcut Streaming Enter");

                    // The finished shortcut audio is copied into m_memLastLocalShortcut before
                    // FinalizeWaveFile and Cleanup run; truncating to 0 first drops the previous
                    // shortcut. When the WAV buffer is null or empty nothing is copied and the old
                    // copy stays.
                    if (m_memWavStream != null && m_memWavStream.Length > 0)
                    {
                        m_memLastLocalShortcut.SetLength(0);
                        m_memLastLocalShortcut.SetLength(m_memWavStream.Length);
                        m_memWavStream.WriteTo(m_memLastLocalShortcut);
                    }

                    if (m_memWriter != null)
                    {
                        m_memWriter.Flush();
                    }
                    FinalizeWaveFile();
                    DeviceAudioState = Globals.AudioState.Stopped;
                    Cleanup(true, true);
                }

                //====================================================================================
                // Added For Listening Box Mode
                //====================================================================================

                if (m_CurrRecType == Globals.DictationType.Listening)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940344, "Enter", Globals.clsMxLogging.LOW_LOG);

                    // Listening flushes its own disk and memory writers, then follows the same
                    // finalize, close and cleanup order as Expert.
                    if (m_wavLstnWriter != null)
                    {
                        m_wavLstnWriter.Flush();
                    }
                    if (m_memLstnWriter != null)
                    {
                        m_memLstnWriter.Flush();
                    }
                    ProcessPositionInformation(true);
                    FinalizeWaveFile();

                    if (m_waveIn != null)
                    {
                        CloseWaveOut();
                    }
                    DeviceAudioState = Globals.AudioState.Stopped;
                    Cleanup(true, true);
                }
            }
            catch (Exception ex)
            {
                // Any failure is logged and rethrown as RaldeRenException.
                Globals.clsMxLogging.UpdateActivityLog(940274, "There was a problem stopping dictation",
                    Globals.clsMxLogging.ERROR_LOG, ex);
                throw new RaldeRenException("Exception stopping dictation", ex);
            }
            finally
            {
                // The exit is logged on every path, including both early returns and thrown
                // exceptions.
                Globals.clsMxLogging.UpdateActivityLog(940275, "Exit");
            }
        } // end StopDictation

        /// <summary>
        /// Start the recording, calls the StartDictation.
        /// </summary>
        /// <returns></returns>
        public bool StartRecording()
        {
            // Returns false when the audio state forbids a start, throws RaldeRenException for
            // other failures, and otherwise returns true; it does not call StartDictation itself.
            var blnRetVal = true;
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940508, "Enter", Globals.clsMxLogging.LOW_LOG);
                // Recording, RequestedStart and RequestedStop all count as busy; the state
                // exception is caught below, logged and turned into a false return instead of
                // propagating.
                if (DeviceAudioState == Globals.AudioState.Recording ||
                    DeviceAudioState == Globals.AudioState.RequestedStart ||
                    DeviceAudioState == Globals.AudioState.RequestedStop)
                {
                    throw new RaldeRenStateException("Invalid state, already in record");
                }
                // The state becomes RequestedStart before anything else and is not rolled back if
                // a later step throws.
                DeviceAudioState = Globals.AudioState.RequestedStart;
                // With listening active, recording goes through BeginRecording with the current
                // type and file name and the method returns here, so this method starts neither
                // the timers nor the record thread below and logs no exit.
                if (m_blnListenActive)
                {
                    // we have met the condition for starting a new dictation,so we enter recording state and
                    // once we have stopped we'll flip back to listening state
                    m_stPrevious = Globals.AudioState.Listening;
                    BeginRecording(m_CurrRecType, m_strOutFilename, false);
                    return true;
                }
                Globals.clsMxLogging.UpdateActivityLog(940007, "Start Recording, Type := " + m_CurrRecType.ToString());
                // The level timer is reused if present; a new one uses RecordLevelChangeFrequency
                // with the default AutoReset of true, so it keeps firing until stopped.
                if (m_tmrRecLevel != null)
                {
                    m_tmrRecLevel.Enabled = true;
                    m_tmrRecLevel.Start();
                }
                else
                {
                    m_tmrRecLevel = new System.Timers.Timer { Interval = RecordLevelChangeFrequency };
                    m_tmrRecLevel.Elapsed += tmrRecLevel_Elapsed;
                    m_tmrRecLevel.Enabled = true;
                    m_tmrRecLevel.Start();
                }
                // Position
                if (m_tmrPosition != null)
                {
                    m_tmrPosition.Enabled = true;
                    m_tmrPosition.Start();
                }
                else
                {
                    // The position timer sets AutoReset to false, so each Start produces a single
                    // Elapsed event; a reused timer keeps that setting.
                    m_tmrPosition = new System.Timers.Timer { Interval = PositionChangeFrequency };
                    m_tmrPosition.Elapsed += tmrPosition_Elapsed;
                    m_tmrPosition.Enabled = true;
                    m_tmrPosition.AutoReset = false;
                    m_tmrPosition.Start();
                }
                // Silence and sound-detection counters are reset on every start, so a new
                // recording does not inherit the previous silence count or elapsed total.
                m_intSilenceCount = 0;
                m_dblTotalMilliseconds = 0;
                m_blnSoundDetected = false;
                m_blnStartofBuffer = false;
                // Each start creates one new foreground thread running the recorder for
                // m_CurrRecType. Listening and Tuning have no case, so for them no thread starts,
                // the state stays RequestedStart, and the method still returns true.
                switch (m_CurrRecType)
                {
                    case Globals.DictationType.Standard:
                    {
                        m_thrRecord = new Thread(RecordStandard);
                        m_thrRecord.Start();
                        break;
                    }
                    case Globals.DictationType.RealTime:
                    {
                        m_thrRecord = new Thread(RecordRealtime);
                        m_thrRecord.Start();
                        break;
                    }
                    case Globals.DictationType.Shortcut:
                    {
                        m_thrRecord = new Thread(RecordULaw);
                        m_thrRecord.Start();
                        break;
                    }
                    case Globals.DictationType.Expert:
                    {
                        m_thrRecord = new Thread(RecordExpert);
                        m_thrRecord.Start();
                        break;
                    }
                    case Globals.DictationType.LocalShortcutStreaming:
                    {
                        m_thrRecord = new Thread(RecordLocalShortcutStreaming);
                        m_thrRecord.Start();
                        break;
                    }
                }
            }
            catch (RaldeRenStateException e)
            {
                Globals.clsMxLogging.UpdateActivityLog(940048, e.Message ?? "");
                return false;
            }
            catch (Exception ex)
            {

                Globals.clsMxLogging.UpdateActivityLog(940029, "There was a problem starting recording ", Globals.clsMxLogging.ERROR_LOG, ex);
                throw new RaldeRenException("Exception during start recording ", ex);
            }
            Globals.clsMxLogging.UpdateActivityLog(940509, "Exit", Globals.clsMxLogging.LOW_LOG);
            return blnRetVal;
        } // end StartRecording
    } // end RaldeRen
} // end namespace RALDEREN
