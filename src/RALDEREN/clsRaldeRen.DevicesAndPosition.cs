/*
 * Manages the NAudio capture and playback devices for the enclosing class, tears down recording
 * and playback state, publishes position, volume, tone and speed changes, and hands buffered audio
 * to callers in chunks. CreateWaveInDevice opens the default WASAPI capture endpoint to watch its
 * volume and builds a separate 16 kHz recorder; CloseWaveInDevice undoes both. Cleanup waits
 * briefly for encoding, releases listening buffers, timers and the output chain through
 * CloseWaveOut, and always ends with FinalizeWaveFile to close the writers. GetData and
 * GetShortcutData read from shared memory streams through the single cursor m_intCurPosition,
 * which each successful read advances. The wait helpers poll flags every 20 ms with a bounded
 * number of polls.
 */
using NAudio.Wave;
using NAudio.Wave.SampleProviders;
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Timers;
using static RALDEREN.clsRaldeRen;
using WaveFormat = NAudio.Wave.WaveFormat;

namespace RALDEREN
{
    public partial class clsRaldeRen : IDisposable
    {

        #region Device Methods


        /// <summary>
        /// Opens the default WASAPI capture endpoint only to subscribe to its endpoint volume
        /// notifications, then builds a WaveInEvent recorder on device m_intInpElementNum. Failures
        /// are logged and swallowed, never rethrown, so callers must check m_waveIn to learn
        /// whether a recorder exists.
        /// </summary>
        public void CreateWaveInDevice()
        {
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_CREATE_WIN_DEVICE, "Create Wave in Device", (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);

                try
                {
                    // Any exception from this block, such as when no capture endpoint is present,
                    // is handled by the inner catch below, which logs it and leaves without
                    // touching the recorder.
                    m_waveInDevice = NAudio.CoreAudioApi.WasapiCapture.GetDefaultCaptureDevice();
                    Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_OPEN_WIN_DEVICE, "Opening Wave in Device - " + m_waveInDevice.DeviceFriendlyName.ToString(), (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);

                    // Setup OnVolumeChange Event handler
                    m_waveInDevice.AudioEndpointVolume.OnVolumeNotification += AudioEndpointVolume_OnVolumeNotification;
                }
                catch
                {
                    Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_NO_INPUT_DEVICES, "There is no audio input device available", (short)MXLOGGING.logDebugInfoLevel.LEVEL_ERROR);
                    // Returning here skips recorder creation, so on a first call m_waveIn stays
                    // null.
                    return;
                }

                // The recorder is built only when none exists, so a repeated call keeps the
                // existing WaveInEvent with its format, device number and handlers.
                if (m_waveIn == null)
                {
                    m_waveIn = new WaveInEvent();
                    // 16,000 samples per second, 16 bits, one channel: 2 bytes per sample, 32,000
                    // bytes of PCM per second.
                    m_waveIn.WaveFormat = new WaveFormat(16000, 16, 1);
                    m_waveIn.DeviceNumber = m_intInpElementNum;

                    // VolumeAggregator must already be set here. With 16,000 Hz the count is
                    // 16,000 / 10 = 1,600 samples, so the aggregator reports about ten times per
                    // second. If VolumeAggregator is null, the outer catch logs the exception, and
                    // m_waveIn stays assigned without handlers or an open device, so later calls
                    // skip this block.
                    VolumeAggregator.NotificationCount = m_waveIn.WaveFormat.SampleRate / 10;
                    // These two handlers are removed again in CloseWaveInDevice; keep both lists
                    // in step when adding events.
                    m_waveIn.DataAvailable += OnDataAvailable;
                    m_waveIn.RecordingStopped += OnRecordingStopped;
                    m_waveIn.OpenWaveInDevice();
                }
            }
            catch (Exception pException)
            {
                // Logged only; the caller gets no exception and must check m_waveIn.
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_CREATE_WIN_INDEVICE_ERROR, "There was a problem creating the wave input device.", (short)MXLOGGING.logDebugInfoLevel.LEVEL_ERROR, pException);
            }
        }

        /// <summary>
        /// Replaces any existing player. The previous chain is closed first so that only one
        /// WaveOutEvent has OnPlaybackStopped attached. The new player is configured here but not
        /// initialised with a source or started.
        /// </summary>
        private void CreateWaveOutDevice()
        {
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_ENTER, "Enter", (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
                if (m_wavePlayer != null)
                {
                    // Close any attached wave / aggregators
                    CloseWaveOut();
                }

                m_wavePlayer = new WaveOutEvent();
                // WaveOutEvent takes DesiredLatency in milliseconds, so playback is buffered about
                // 300 ms ahead.
                m_wavePlayer.DesiredLatency = 300;
                m_wavePlayer.DeviceNumber = m_intPlayElementNum;
                // CloseWaveOut detaches this handler before it disposes the player.
                m_wavePlayer.PlaybackStopped += OnPlaybackStopped;
            }
            catch (Exception pException)
            {
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_PLAY_CREATE_ERROR, "A problem was encountered while creating the player.", (short)MXLOGGING.logDebugInfoLevel.LEVEL_ERROR, pException);
                // Failures propagate wrapped in RaldeRenException, whereas input device failures
                // are only logged.
                throw new RaldeRenException("Exception during creation of the playing interface", pException);
            }
        }

        /// <summary>
        /// Stops playback and releases the player chain. It throws RaldeRenException on failure,
        /// which makes Cleanup fail as well.
        /// </summary>
        private void CloseWaveOut()
        {
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_ENTER, "Enter", (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
                if (m_wavePlayer != null)
                {
                    // The player is stopped before m_rawSource is disposed, so playback is no
                    // longer pulling samples from the reader when the reader goes away.
                    m_wavePlayer.Stop();
                }

                if (m_rawSource != null)
                {
                    m_rawSource.Dispose();
                    m_rawSource = null;
                }

                if (m_wavePlayer != null)
                {
                    // The handler is detached before Dispose so the class keeps no subscription on
                    // a disposed player.
                    m_wavePlayer.PlaybackStopped -= OnPlaybackStopped;
                    m_wavePlayer.Dispose();
                    m_wavePlayer = null;
                }

                if (m_volSample != null)
                {
                    // The volume stage and the equaliser are only dereferenced, not disposed; the
                    // source, the player and the speed control are the members of the chain that
                    // get disposed.
                    m_volSample.PreVolumeMeter -= RaisePlayback_VolumeLevel;
                    m_volSample = null;
                }

                if (m_eqPlayback != null)
                {
                    m_eqPlayback = null;
                }

                if (m_spdPlaybackControl != null)
                {
                    m_spdPlaybackControl.Dispose();
                    m_spdPlaybackControl = null;
                }
            }
            catch (Exception pException)
            {
                // Logged and then rethrown wrapped, so Cleanup and CreateWaveOutDevice both see a
                // RaldeRenException.
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_PLAY_CLOSE_ERROR, "A problem was encountered while closing player.", (short)MXLOGGING.logDebugInfoLevel.LEVEL_ERROR, pException);
                throw new RaldeRenException("Exception during cleanup of the playing interface", pException);
            }
        }

        /// <summary>
        /// Removes the endpoint volume subscription and disposes the recorder, the capture endpoint
        /// and m_RecordDevice. m_blnWaveInClosing makes a re-entrant call that arrives while a
        /// close is in progress skip the disposal block; the flag is cleared on success and in the
        /// catch so a later close can run. Exceptions are logged and not rethrown.
        /// </summary>
        public void CloseWaveInDevice()
        {
            Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_ENTER_EXIT, "Enter", (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);

            try
            {
                // The unsubscribe runs outside the m_blnWaveInClosing guard, so it happens even
                // when another close is already in progress.
                if (m_waveInDevice != null)
                {
                    Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_CLOSE_WIN_DEVICE, "Closing Wave in Device - " + m_waveInDevice.DeviceFriendlyName.ToString(), (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
                    if (m_waveInDevice != null)
                    {
                        m_waveInDevice.AudioEndpointVolume.OnVolumeNotification -= AudioEndpointVolume_OnVolumeNotification;
                    }
                }

                if (!m_blnWaveInClosing)
                {
                    m_blnWaveInClosing = true;

                    if (m_waveIn != null)
                    {
                        // Handlers are detached before Dispose so no DataAvailable or
                        // RecordingStopped callback reaches this class from a disposed recorder.
                        m_waveIn.DataAvailable -= OnDataAvailable;
                        m_waveIn.RecordingStopped -= OnRecordingStopped;
                        m_waveIn.Dispose();
                        m_waveIn = null;
                        // The stored recorder handle is reset together with the recorder so
                        // nothing keeps a handle to a disposed device.
                        m_iptWaveInHandle = IntPtr.Zero;
                    }

                    if (m_waveInDevice != null)
                    {
                        m_waveInDevice.Dispose();
                        m_waveInDevice = null;
                    }

                    if (m_RecordDevice != null)
                    {
                        // The inner Device is disposed first, then the wrapper reference is
                        // dropped.
                        if (m_RecordDevice.Device != null)
                        {
                            m_RecordDevice.Device.Dispose();
                        }

                        m_RecordDevice = null;
                    }

                    m_blnWaveInClosing = false;
                }
            }
            catch (Exception pException)
            {
                // Clearing the flag here keeps a failed close from blocking every later close.
                m_blnWaveInClosing = false;
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_CLOSE_WIN_DEVICE_ERROR, "Exception closing WaveIn device", (short)MXLOGGING.logDebugInfoLevel.LEVEL_ERROR, pException);
            }

        }

        /// <summary>
        /// Waits for in-flight encoding by polling every 20 ms. With v_blnUseLockMode it first
        /// waits up to 50 polls (about 1 s) for m_blnLockMode to clear, then takes the flag anyway.
        /// It then waits up to another 50 polls for m_blnEncodingData to clear. It returns false
        /// only when encoding is still running after those polls; it returns true otherwise,
        /// including after a caught exception. m_blnLockMode is cleared on every exit path.
        /// </summary>
        private bool WaitForEncodingToFinish(bool v_blnUseLockMode)
        {
            int intLoopCount = 0;

            try
            {
                if (v_blnUseLockMode)
                {
                    while (m_blnLockMode)
                    {
                        Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_LOCK, "Detected reentrant", (short)MXLOGGING.logDebugInfoLevel.LEVEL_VERBOSE_KEY);
                        Thread.Sleep(20);
                        // After 50 polls (50 × 20 ms = 1 s) the loop gives up and the lock flag is
                        // taken even though another holder may still have it.
                        if (++intLoopCount == 50)
                        {
                            break;
                        }
                    }
                }

                m_blnLockMode = true;

                intLoopCount = 0;
                // The counter is reset so the encoding wait gets its own 50-poll budget
                // independent of the lock wait.
                while (m_blnEncodingData)
                {
                    Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_ENCODE_DATA, "Encoding data, waiting 20ms", (short)MXLOGGING.logDebugInfoLevel.LEVEL_VERBOSE_KEY);
                    Thread.Sleep(20);
                    if (++intLoopCount == 50)
                    {
                        break;
                    }
                }

                // The count reaches 50 only through the break, so this is the timeout case; the
                // lock flag is released before reporting failure.
                if (intLoopCount == 50)
                {
                    Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_ENCODE_DATA_ERROR, "Error. Encoding data did not exit", (short)MXLOGGING.logDebugInfoLevel.LEVEL_ERROR);
                    m_blnLockMode = false;
                    return false;
                }

                m_blnLockMode = false;
                return true;
            }
            catch (Exception pException)
            {
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_START_LOOP_FAIL, "A problem was encountered checking for encoding.", (short)MXLOGGING.logDebugInfoLevel.LEVEL_ERROR, pException);
            }
            // Reached only after a caught exception; the method still reports success.
            m_blnLockMode = false;

            return true;
        }

        /// <summary>
        /// Waits for m_blnStartingRecord to clear, polling every 20 ms for at most 100 polls, about
        /// 2 s. Returns false on timeout so the caller can decide whether to proceed; no lock flag
        /// is taken.
        /// </summary>
        private bool WaitForStartingRecording()
        {
            int intLoopCount = 0;

            while (m_blnStartingRecord)
            {
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_START_RECORD, "Starting recording, waiting 20ms", (short)MXLOGGING.logDebugInfoLevel.LEVEL_VERBOSE_KEY);
                Thread.Sleep(20);
                if (++intLoopCount == 100)
                {
                    break;
                }
            }

            if (intLoopCount == 100)
            {
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_START_RECORD_ERROR, "Error. Starting recording did not exit", (short)MXLOGGING.logDebugInfoLevel.LEVEL_ERROR);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Waits for the recorder's blnProcessing flag to clear, polling every 20 ms for at most
        /// 100 polls, about 2 s, and returns false on timeout. With no recorder the loop is skipped
        /// and the method returns true at once.
        /// </summary>
        private bool WaitForDoRecordingToComplete()
        {
            int intLoopCount = 0;

            if (m_waveIn != null)
            {
                while (m_waveIn.blnProcessing)
                {
                    Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_WAIT_DO_RECORD, "DoRecording still, waiting 20ms", (short)MXLOGGING.logDebugInfoLevel.LEVEL_VERBOSE_KEY);
                    Thread.Sleep(20);
                    if (++intLoopCount == 100)
                    {
                        break;
                    }
                }
            }

            if (intLoopCount == 100)
            {
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_WAIT_DO_RECORD_ERROR, "Error. DoRecording did not exit", (short)MXLOGGING.logDebugInfoLevel.LEVEL_ERROR);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Resets recording and playback state. blnWaveOnly true keeps the recorded WAV and u-law
        /// streams, the volume aggregator and the position and level timers; false releases them
        /// too. blnChangeState decides whether DeviceAudioState is set to Stopped. It returns true
        /// or throws RaldeRenException. FinalizeWaveFile runs in the finally block even when
        /// cleanup fails, and if it throws, its exception replaces the one from the catch.
        /// </summary>
        private bool Cleanup(bool blnWaveOnly, bool blnChangeState)
        {
            Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_ENTER, "Enter, Wave Only := " + blnWaveOnly.ToString() + ", Change State := " + blnChangeState.ToString(), (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
            try
            {
                // The result is ignored: cleanup goes on even if encoding is still running after
                // the roughly 1 s wait, and no lock flag is taken.
                WaitForEncodingToFinish(false); // Clear out any buffers that are still in flight for data

                // After this reset GetData no longer treats expert capture as OGG and reads expert
                // data from m_memWavStream instead.
                m_blnUseExpertOGG = false;

                if (m_waveIn != null)
                {
                    Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_STOP_RECORD, "Cleanup Device := " + m_CurrRecType.ToString(), (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);

                    // Need to change state to stopped before putting out volume properties
                    if (blnChangeState)
                    {
                        DeviceAudioState = RALDEREN.Globals.AudioState.Stopped;
                    }

                    // The stored original recording type and the position are reset only when a
                    // recorder exists.
                    m_intOrigRecType = -1;

                    Position = 0;
                }

                // While listening is active, the listening stream, its writers and its timer are
                // kept so listening continues through this cleanup.
                if (!m_blnListenActive)
                {
                    // The stream reference is dropped only when it holds data; an empty stream
                    // stays assigned. The same rule applies to the WAV and u-law streams below.
                    if (m_memLstnStream != null)
                    {
                        if (m_memLstnStream.Length > 0)
                        {
                            m_memLstnStream.SetLength(0);
                            m_memLstnStream = null;
                        }
                    }

                    if (m_memLstnWriter != null)
                    {
                        m_memLstnWriter.Close();
                        m_memLstnWriter.Dispose();
                        m_memLstnWriter = null;
                    }

                    if (m_wavLstnWriter != null)
                    {
                        m_wavLstnWriter.Close();
                        m_wavLstnWriter.Dispose();
                        m_wavLstnWriter = null;
                    }

                    // The timer is stopped and its Elapsed handler detached before Dispose so no
                    // tick reaches a half-cleaned object.
                    if (m_tmrListenData != null)
                    {
                        m_tmrListenData.Stop();
                        m_tmrListenData.Elapsed -= m_tmrListenData_Elapsed;
                        m_tmrListenData.Dispose();
                        m_tmrListenData = null;
                    }
                }

                // CloseWaveOut throws RaldeRenException on failure; the catch below logs it and
                // wraps it again.
                CloseWaveOut();

                CleanUpPlayFile();

                if (!blnWaveOnly)
                {
                    if (m_memWavStream != null)
                    {
                        if (m_memWavStream.Length > 0)
                        {
                            m_memWavStream.SetLength(0);
                            m_memWavStream = null;
                        }
                    }

                    // Clearing a non-empty u-law stream also rewinds the shared read cursor used
                    // by GetData and GetShortcutData. The cursor is reset only here, so it is left
                    // where it was when this stream is empty or null.
                    if (m_memULawStream != null)
                    {
                        if (m_memULawStream.Length > 0)
                        {
                            m_memULawStream.SetLength(0);
                            m_memULawStream = null;
                            m_intCurPosition = 0;
                        }
                    }

                    // The aggregator's events are detached and the reference dropped, so a new
                    // VolumeAggregator must be assigned before CreateWaveInDevice builds another
                    // recorder.
                    if (VolumeAggregator != null)
                    {
                        VolumeAggregator.MaximumCalculated -= OnRecorderMaximumCalculated;
                        VolumeAggregator.FftCalculated -= OnFFTCalculated;
                        VolumeAggregator = null;
                    }

                    if (m_tmrPosition != null)
                    {
                        // Enabled is cleared and Stop called before the handler is detached and
                        // the timer disposed; the level timer below is handled the same way.
                        m_tmrPosition.Enabled = false;
                        m_tmrPosition.Stop();
                        m_tmrPosition.Elapsed -= tmrPosition_Elapsed;
                        m_tmrPosition.Dispose();
                        m_tmrPosition = null;
                    }

                    if (m_tmrRecLevel != null)
                    {
                        m_tmrRecLevel.Enabled = false;
                        m_tmrRecLevel.Stop();
                        m_tmrRecLevel.Elapsed -= tmrRecLevel_Elapsed;
                        m_tmrRecLevel.Dispose();
                        m_tmrRecLevel = null;
                    }
                }

                // This block runs whatever blnWaveOnly is. When blnWaveOnly is false and the WAV
                // stream held data, the earlier block already dropped it, so the zeroing below
                // applies only when blnWaveOnly is true.
                if (m_CurrRecType == Globals.DictationType.Expert)
                {
                    if (m_memWavStream != null)
                    {
                        if (m_memWavStream.Length > 0)
                        {
                            //Clear contents to protect against memory footprint
                            var buffer = m_memWavStream.GetBuffer();
                            // GetBuffer returns the whole underlying array, including unused
                            // capacity, so every byte the stream ever held is zeroed before
                            // truncation.
                            Array.Clear(buffer, 0, buffer.Length);

                            m_memWavStream.SetLength(0);
                            m_memWavStream = null;
                            // A fresh empty stream is assigned so later expert capture has
                            // somewhere to write.
                            m_memWavStream = new MemoryStream();
                        }
                    }

                    if (m_rawSource != null)
                    {
                        if (m_rawSource.Length > 0)
                        {
                            m_rawSource.Dispose();
                            m_rawSource = null;
                        }
                    }
                }


            }
            catch (Exception pException)
            {
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_CLEANUP_ERROR, "A problem was encountered during cleanup.", (short)MXLOGGING.logDebugInfoLevel.LEVEL_ERROR, pException);
                throw new RaldeRenException("Exception during cleanup of the recording interface", pException);
            }
            finally
            {
                // Runs after both success and failure, so the writers are flushed and closed on
                // every Cleanup.
                FinalizeWaveFile();
            }
            return (true);
        }

        /// <summary>
        /// Flushes and closes the wave, memory and remaining-data writers. Unlike FinalizeWaveFile,
        /// it leaves the listening writers open. It throws RaldeRenException on failure.
        /// </summary>
        private bool FinalizeListeningWaveFile()
        {
            Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_ENTER, "Enter", (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);

            try
            {
                if (m_waveWriter != null)
                {
                    Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_FINISH_WAVE, "", (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
                    m_waveWriter.Flush();
                    m_waveWriter.Close();
                    m_waveWriter.Dispose();
                    m_waveWriter = null;
                }

                if (m_memWriter != null)
                {
                    m_memWriter.Flush();
                    m_memWriter.Close();
                    m_memWriter.Dispose();
                    m_memWriter = null;
                }

                // This writer is closed without an explicit Flush. After it is released,
                // ProcessPositionInformation no longer adds its pending duration to the
                // insert-mode length.
                if (m_memRemWriter != null)
                {
                    m_memRemWriter.Close();
                    m_memRemWriter.Dispose();
                    m_memRemWriter = null;
                }

            }
            catch (Exception pException)
            {
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_FLUSH_CLOSE_ERROR, "A problem was encountered finalizing wave writer " + m_strOutFilename.ToString(), (short)MXLOGGING.logDebugInfoLevel.LEVEL_ERROR, pException);
                throw new RaldeRenException("Exception during the flush and close of the wave writer", pException);
            }

            Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_ENTER_EXIT, "Exit", (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
            return (true);
        }

        /// <summary>
        /// Flushes and closes every writer, including the two listening writers that
        /// FinalizeListeningWaveFile leaves open. Each writer is nulled once closed, so a repeated
        /// call does nothing. Failures are logged and rethrown as RaldeRenException; when called
        /// from Cleanup's finally block, that exception is the one the caller sees.
        /// </summary>
        private bool FinalizeWaveFile()
        {
            Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_ENTER_EXIT, "Enter", (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);

            try
            {
                if (m_waveWriter != null)
                {
                    Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_FINISH_WAVE, "", (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
                    m_waveWriter.Flush();
                    m_waveWriter.Close();
                    m_waveWriter.Dispose();
                    m_waveWriter = null;
                }

                if (m_memWriter != null)
                {
                    m_memWriter.Flush();
                    m_memWriter.Close();
                    m_memWriter.Dispose();
                    m_memWriter = null;
                }

                if (m_memRemWriter != null)
                {
                    m_memRemWriter.Close();
                    m_memRemWriter.Dispose();
                    m_memRemWriter = null;
                }

                if (m_memLstnWriter != null)
                {
                    m_memLstnWriter.Close();
                    m_memLstnWriter.Dispose();
                    m_memLstnWriter = null;
                }

                if (m_wavLstnWriter != null)
                {
                    m_wavLstnWriter.Close();
                    m_wavLstnWriter.Dispose();
                    m_wavLstnWriter = null;
                }

            }
            catch (Exception pException)
            {
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_FLUSH_CLOSE_ERROR, "A problem was encountered finalizing wave writer " + m_strOutFilename.ToString(), (short)MXLOGGING.logDebugInfoLevel.LEVEL_ERROR, pException);
                throw new RaldeRenException("Exception during the flush and close of the wave writer", pException);
            }

            Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_ENTER_EXIT, "Exit", (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
            return (true);
        }

        /// <summary>
        /// Computes Position and Length in milliseconds and raises a position change. In insert
        /// mode the length adds the playing reader's total time to the duration still held in
        /// m_memRemWriter. Otherwise the reader is used when one exists, and the recording writer's
        /// size is used when none does. Exceptions are logged at LEVEL_MAX and swallowed.
        /// </summary>
        private void ProcessPositionInformation(bool blnStopping)
        {
            Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_ENTER_EXIT, "Enter", (short)MXLOGGING.logDebugInfoLevel.LEVEL_MAX);

            try
            {
                // Insert mode applies only to Standard, Expert and Player types that have a
                // reader; in any other case it leaves the values untouched and raises nothing.
                if (InsertMode)
                {
                    if (m_CurrRecType == Globals.DictationType.Standard ||
                        m_CurrRecType == Globals.DictationType.Expert ||
                        m_CurrRecType == Globals.DictationType.Player)
                    {
                        //Take the memory length and divide by the average bytes per second to obtain the seconds property for the memory stream
                        //We then need to convert to milliseconds by multiplying by 1000

                        if (m_rawSource != null)
                        {
                            TimeSpan remainingMemStreamTiming = default(TimeSpan);
                            // Pending duration is bytes divided by AverageBytesPerSecond. Example:
                            // 64,000 bytes at 32,000 bytes per second (16 kHz, 16-bit mono) is 2
                            // s, so 2,000 ms are added to the reader's total time. Without the
                            // writer the span stays zero.
                            if (m_memRemWriter != null)
                                remainingMemStreamTiming = TimeSpan.FromSeconds((double)m_memRemWriter.Length / m_memRemWriter.WaveFormat.AverageBytesPerSecond);

                            // Position comes from the reader alone, so only the length includes
                            // the pending data.
                            Position = (int)m_rawSource.CurrentTime.TotalMilliseconds;

                            Length = (int)(m_rawSource.TotalTime.TotalMilliseconds + remainingMemStreamTiming.TotalMilliseconds);


                            Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_RECORD_POSITION, "Process Position - ms: " + m_intPosition.ToString() +
                                                                                                                    " Length: " + m_intLength.ToString(),
                                                                                                                    (short)MXLOGGING.logDebugInfoLevel.LEVEL_MAX);
                            RaisePositionChange(m_intPosition, m_intLength);
                        }
                    }
                }
                else
                {
                    // With a reader, the non-insert case takes position and length from the reader
                    // and returns, so the writer-based branch below is used only when there is no
                    // reader or the type is another one.
                    if (m_CurrRecType == Globals.DictationType.Standard || m_CurrRecType == Globals.DictationType.Expert || m_CurrRecType == Globals.DictationType.Player)
                    {
                        if (m_rawSource != null)
                        {
                            Position = (int)m_rawSource.CurrentTime.TotalMilliseconds;
                            Length = (int)m_rawSource.TotalTime.TotalMilliseconds;

                            Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_RECORD_POSITION, String.Format("Process Position - ms: {0} Length: {1}", m_intPosition, m_rawSource.Length),
                                                                                                                    (short)MXLOGGING.logDebugInfoLevel.LEVEL_MAX);

                            // The event's length is read again from the reader rather than from
                            // Length.
                            RaisePositionChange(m_intPosition, (int)m_rawSource.TotalTime.TotalMilliseconds);
                            return;
                        }
                    }


                    if (m_memWriter != null)
                    {
                        // While recording, position and length are both the recorded duration.
                        // Example: 48,000 bytes at 32,000 bytes per second is 1.5 s, so both
                        // become 1,500 ms.
                        TimeSpan timeSpan = TimeSpan.FromSeconds((double)m_memWriter.Length / m_memWriter.WaveFormat.AverageBytesPerSecond);

                        Position = (int)timeSpan.TotalMilliseconds;
                        Length = (int)timeSpan.TotalMilliseconds;

                        Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_RECORD_POSITION, "Position - ms: " + m_intPosition.ToString() +
                                                                                                                " Length: " + m_memWriter.Length.ToString(),
                                                                                                                (short)MXLOGGING.logDebugInfoLevel.LEVEL_MAX);

                        // During recording the values are updated silently; the event is raised
                        // only when the caller reports that recording is stopping.
                        if (blnStopping)
                        {
                            RaisePositionChange(m_intPosition, m_intLength);
                        }
                    }
                }

            }
            catch
            {
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_RECORD_POSITION_ERROR, "Exception in Position", (short)MXLOGGING.logDebugInfoLevel.LEVEL_MAX);
            }
        }

        /// <summary>
        /// Updates playback position from the reader. When IsCitrixAudio is true it stores only the
        /// byte position in m_lngPosition, without changing Position or Length or raising an event.
        /// Otherwise it stores the byte position, sets Position and Length in milliseconds and
        /// raises a position change. With no reader nothing changes. Other exceptions are logged at
        /// LEVEL_MAX and swallowed.
        /// </summary>
        private void ProcessPlayingPosition()
        {
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_ENTER, "Enter", (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
                if (IsCitrixAudio)
                {
                    if (m_rawSource != null)
                    {
                        m_lngPosition = m_rawSource.Position;
                        // The logged millisecond position is the value from before this call,
                        // because Position is not updated in this branch.
                        Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_PLAY_POSITION, "Playing Position - ms: " + m_intPosition.ToString() +
                                                                                                                " Length: " + m_rawSource.TotalTime.TotalMilliseconds.ToString(),
                                                                                                                (short)MXLOGGING.logDebugInfoLevel.LEVEL_MAX);
                    }
                }
                else
                {
                    if (m_rawSource != null)
                    {
                        m_lngPosition = m_rawSource.Position;
                        Position = (int)m_rawSource.CurrentTime.TotalMilliseconds;
                        Length = (int)m_rawSource.TotalTime.TotalMilliseconds;

                        Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_PLAY_POSITION, "Playing Position - ms: " + m_intPosition.ToString() +
                                                                                                                " Length: " + m_rawSource.TotalTime.TotalMilliseconds.ToString(),
                                                                                                                (short)MXLOGGING.logDebugInfoLevel.LEVEL_MAX);


                        RaisePositionChange(m_intPosition, (int)m_rawSource.TotalTime.TotalMilliseconds);

                    }
                }
            }
            catch (ThreadAbortException)
            {
                // can occur when stopping when a fastforward has happened recently.
            }
            catch
            {
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_PLAY_POSITION_ERROR, "Exception in Playing Position ", (short)MXLOGGING.logDebugInfoLevel.LEVEL_MAX);
            }
        }

        /// <summary>
        /// Applies PlaybackVolume to the playback chain. The speed control takes it when it exists,
        /// otherwise the volume stage, so only one of those two gets the value. m_audioFileReader
        /// is set independently of both. Then it raises the volume change. If any step throws, the
        /// event is not raised and the exception is only logged at LEVEL_MAX.
        /// </summary>
        private void ProcessVolumeChange()
        {
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_ENTER, "Enter", (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
                if (m_spdPlaybackControl != null)
                {
                    m_spdPlaybackControl.Volume = PlaybackVolume;
                }
                else
                {
                    if (m_volSample != null)
                    {
                        m_volSample.Volume = PlaybackVolume;
                    }
                }

                if (m_audioFileReader != null)
                {
                    m_audioFileReader.Volume = PlaybackVolume;
                }

                RaiseVolumeChange();
            }
            catch
            {
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_VOLIUME_CHANGE, "Exception while processing volume change", (short)MXLOGGING.logDebugInfoLevel.LEVEL_MAX);
            }
        }

        /// <summary>
        /// Maps ToneLevel onto equaliser bands 1 to 4 with UpdateBand(band, value). Zero sets all
        /// four bands to 1. A positive level sets bands 1 and 2 to 0 and bands 3 and 4 to the
        /// level. A negative level does the reverse with its absolute value. Example: ToneLevel -3
        /// gives bands 1 and 2 the value 3 and bands 3 and 4 the value 0. The tone change is raised
        /// even when no equaliser exists.
        /// </summary>
        private void ProcessToneChange()
        {
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_ENTER, "Enter", (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
                if (m_eqPlayback != null)
                {
                    if (ToneLevel == 0)
                    {
                        m_eqPlayback.UpdateBand(1, 1);
                        m_eqPlayback.UpdateBand(2, 1);
                        m_eqPlayback.UpdateBand(3, 1);
                        m_eqPlayback.UpdateBand(4, 1);
                    }
                    else if (ToneLevel > 0)
                    {
                        m_eqPlayback.UpdateBand(1, 0);
                        m_eqPlayback.UpdateBand(2, 0);
                        m_eqPlayback.UpdateBand(3, ToneLevel);
                        m_eqPlayback.UpdateBand(4, ToneLevel);
                    }
                    else
                    {
                        m_eqPlayback.UpdateBand(1, Math.Abs(ToneLevel));
                        m_eqPlayback.UpdateBand(2, Math.Abs(ToneLevel));
                        m_eqPlayback.UpdateBand(3, 0);
                        m_eqPlayback.UpdateBand(4, 0);
                    }
                }

                RaiseToneChange();
            }
            catch
            {
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_TONE_CHANGE, "Exception while processing Tone change", (short)MXLOGGING.logDebugInfoLevel.LEVEL_MAX);
            }
        }

        /// <summary>
        /// Passes PlaybackSpeed to the speed control when one exists; with none the call does
        /// nothing. No change event is raised, unlike volume and tone, and exceptions are logged
        /// and swallowed.
        /// </summary>
        private void ProcessSpeedChange()
        {
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_ENTER, "Enter", (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
                if (m_spdPlaybackControl != null)
                {
                    m_spdPlaybackControl.PlaybackRate = PlaybackSpeed;
                }
            }
            catch
            {
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_SPEED_CHANGE, "Exception while processing Speed change", (short)MXLOGGING.logDebugInfoLevel.LEVEL_MAX);
            }
        }

        /// <summary>
        /// Returns the next chunk of recorded data and advances the shared cursor m_intCurPosition
        /// by the bytes returned. A chunk size of 0 asks for everything left. It returns an empty
        /// array when too little data is ready, when a copy fails (the cursor stays put so the same
        /// bytes are offered again), or for recording types neither branch covers. Other exceptions
        /// are logged, reported through RaiseErrorCondition and rethrown. Each read copies the
        /// whole stream with ToArray before slicing it.
        /// </summary>
        public byte[] GetData(int intChunkSize)
        {
            Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_ENTER, "Enter - ChunkSize :" + intChunkSize.ToString(), (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
            // Only real-time dictation waits for in-flight encoding before reading. Other modes
            // read whatever is already buffered.
            if (m_CurrRecType == Globals.DictationType.RealTime)
            {
                // The result of the wait is ignored; after about 1 s the read goes ahead even if
                // encoding is still running.
                WaitForEncodingToFinish(false);
            }

            // Set for a chunk size of 0, and also when OPUS or webm capture has stopped with less
            // than a chunk left.
            bool ReturnRemaining = false;

            //Shortcut for getting all data
            if (intChunkSize == 0)
            {
                ReturnRemaining = true;
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_GETDATA_ALL, "Return All Data", (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
            }

            try
            {
                byte[] buffer;
                byte[] returnBuffer;
                // Real-time dictation and any OPUS, webm or expert-OGG capture read from
                // m_memOGGStream. Only expert WAV capture reads m_memWavStream. Other types fall
                // through to the empty array at the end.
                if (m_CurrRecType == Globals.DictationType.RealTime || m_blnUseOPUS || m_blnUseWebmAudio || m_blnUseExpertOGG)
                {
                    // If less than a full chunk is available, plain real-time OGG returns nothing
                    // and waits for more data. OPUS or webm return the tail, but only once the
                    // device is stopped. Example: a 10,000-byte stream at position 8,192 with
                    // chunk 4,096 leaves 1,808 bytes, which are handed out only after stop.
                    if (m_memOGGStream.Length == 0 || (m_memOGGStream.Length - m_intCurPosition) < intChunkSize)
                    {
                        if (m_blnUseOPUS || m_blnUseWebmAudio)
                        {
                            if (DeviceAudioState == Globals.AudioState.Stopped)
                            {
                                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_GETDATA_ALLOPUS, "Return All OPUS Data", (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
                                ReturnRemaining = true;
                            }
                            else
                            {
                                return new byte[0];
                            }
                        }
                        else
                        {
                            return new byte[0];
                        }

                    }

                    string strMessage = m_blnUseWebmAudio ? "webm" : "OGG";
                    Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_GETDATA_OGG_SIZE, "Current buffer position " + m_intCurPosition.ToString() + " " + strMessage + " bytes " + m_memOGGStream.Length.ToString(),
                                                              (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
                    // Example of a full chunk: a 12,000-byte stream, cursor at 4,096 and chunk
                    // 4,096 returns bytes 4,096 to 8,191 and moves the cursor to 8,192.
                    if (m_intCurPosition < m_memOGGStream.Length || ReturnRemaining)
                    {

                        if (ReturnRemaining)
                        {
                            // The tail runs from the cursor to the end. Example: a 5,000-byte
                            // stream with the cursor at 4,096 returns 904 bytes and leaves the
                            // cursor at 5,000.
                            returnBuffer = new byte[m_memOGGStream.Length - m_intCurPosition];
                            buffer = m_memOGGStream.ToArray();

                            try
                            {
                                // The copy length comes from the ToArray snapshot. If the stream
                                // grew after the length was read, the copy does not fit the
                                // destination, the catch returns an empty array, and the cursor is
                                // unchanged.
                                Array.Copy(buffer, m_intCurPosition, returnBuffer, 0, buffer.Length - m_intCurPosition);
                            }
                            catch (Exception exp)
                            {
                                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_GETDATA_BUFFER_COPY, "Buffer copy issue " + buffer.Length.ToString() + " bytes of " + m_memOGGStream.Length.ToString() + " Msg:" + exp.Message,
                                                                      (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
                                return new byte[0];
                            }

                            m_intCurPosition += returnBuffer.Length;

                            Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_GETDATA_RETURN, "Returning " + returnBuffer.Length.ToString() + " bytes of " + m_memOGGStream.Length.ToString(),
                                                                    (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);

                            return returnBuffer;
                        }

                        returnBuffer = new byte[intChunkSize];
                        buffer = new byte[intChunkSize];
                        buffer = m_memOGGStream.ToArray();

                        try
                        {
                            Array.Copy(buffer, m_intCurPosition, returnBuffer, 0, intChunkSize);
                        }
                        catch (Exception exp)
                        {
                            Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_GETDATA_BUFFER_COPY, "Buffer copy issue " + buffer.Length.ToString() + " bytes of " + m_memOGGStream.Length.ToString() + " Msg:" + exp.Message,
                                                                  (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
                            return new byte[0];
                        }

                        // The cursor advances only after a successful copy, so a failed copy never
                        // skips data.
                        m_intCurPosition += intChunkSize;

                        Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_GETDATA_RETURN, "Returning " + returnBuffer.Length.ToString() + " bytes of " + m_memOGGStream.Length.ToString(),
                                                                (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);

                        return returnBuffer;
                    }
                    else
                    {
                        if (m_intCurPosition <= m_memOGGStream.Length || !ReturnRemaining)
                        {
                            returnBuffer = new byte[intChunkSize];
                            buffer = m_memOGGStream.ToArray();
                            try
                            {
                                Array.Copy(buffer, m_intCurPosition, returnBuffer, 0, intChunkSize);
                            }
                            catch (Exception exp)
                            {
                                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_GETDATA_BUFFER_COPY, "Buffer copy issue " + buffer.Length.ToString() + " bytes of " + m_memOGGStream.Length.ToString() + " Msg:" + exp.Message,
                                                                      (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
                                return new byte[0];
                            }
                            m_intCurPosition += intChunkSize;

                            Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_GETDATA_RETURN, "Returning " + returnBuffer.Length.ToString() + " bytes of " + m_memOGGStream.Length.ToString(),
                                                                    (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);

                            return returnBuffer;
                        }
                    }
                }
                else
                {
                    // Expert WAV data is read from m_memWavStream. An empty stream, or a cursor
                    // already at its end, yields an empty array.
                    if (m_CurrRecType == Globals.DictationType.Expert)
                    {
                        if ((m_memWavStream.Length == 0) || m_memWavStream.Length == m_intCurPosition)
                        {
                            return new byte[0];
                        }

                        Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_GETDATA_OGG_SIZE, "Current buffer position " + m_intCurPosition.ToString() + " OGG bytes " + m_memWavStream.Length.ToString(),
                                                              (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);

                        // Unlike the OGG path, expert WAV hands out a short tail at once, whatever
                        // the device state. Example: 7,000 bytes with the cursor at 4,096 and
                        // chunk 4,096 returns 2,904 bytes and moves the cursor to 7,000. A chunk
                        // size of 0 never meets this test and goes on to the return-all path.
                        if (((m_memWavStream.Length) - m_intCurPosition) < intChunkSize)
                        {
                            returnBuffer = new byte[(int)m_memWavStream.Length - m_intCurPosition];
                            buffer = m_memWavStream.ToArray();
                            try
                            {
                                Array.Copy(buffer, m_intCurPosition, returnBuffer, 0, buffer.Length - m_intCurPosition);
                            }
                            catch (Exception exp)
                            {
                                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_GETDATA_BUFFER_COPY, "Buffer copy issue " + buffer.Length.ToString() + " bytes of " + m_memWavStream.Length.ToString() + " Msg:" + exp.Message,
                                                                      (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
                                return new byte[0];
                            }

                            m_intCurPosition += returnBuffer.Length;

                            Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_GETDATA_RETURN, "Returning " + returnBuffer.Length.ToString() + " bytes of " + m_memWavStream.Length.ToString(),
                                                                    (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);

                            return returnBuffer;
                        }

                        if (m_intCurPosition < m_memWavStream.Length || ReturnRemaining)
                        {

                            if (ReturnRemaining)
                            {
                                // For a chunk size of 0 with nothing read yet, the cursor first
                                // jumps to 64, or to the end of a stream of 64 bytes or fewer, so
                                // those first bytes are left out. Example: a 1,000-byte stream
                                // returns 936 bytes and the cursor ends at 1,000.
                                if (m_intCurPosition == 0)
                                {
                                    m_intCurPosition = (m_memWavStream.Length > 64) ? 64 : Convert.ToInt32(m_memWavStream.Length);
                                }

                                returnBuffer = new byte[(int)m_memWavStream.Length - m_intCurPosition];
                                buffer = m_memWavStream.ToArray();

                                try
                                {    
                                    Array.Copy(buffer, m_intCurPosition, returnBuffer, 0, buffer.Length - m_intCurPosition);
                                }
                                catch (Exception exp)
                                {
                                    Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_GETDATA_BUFFER_COPY, "Buffer copy issue " + buffer.Length.ToString() + " bytes of " + m_memWavStream.Length.ToString() + " Msg:" + exp.Message,
                                                                          (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
                                    return new byte[0];
                                }

                                m_intCurPosition += returnBuffer.Length;

                                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_GETDATA_RETURNALL, String.Format("Returning {0} bytes of {1}", returnBuffer.Length, m_memWavStream.Length),
                                                                                                                                                (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);

                                return returnBuffer;
                            }

                            returnBuffer = new byte[intChunkSize];
                            buffer = new byte[intChunkSize];
                            buffer = m_memWavStream.ToArray();

                            try
                            {
                                Array.Copy(buffer, m_intCurPosition, returnBuffer, 0, intChunkSize);
                            }
                            catch (Exception exp)
                            {
                                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_GETDATA_BUFFER_COPY, "Buffer copy issue " + buffer.Length.ToString() + " bytes of " + m_memWavStream.Length.ToString() + " Msg:" + exp.Message,
                                                                      (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
                                return new byte[0];
                            }

                            m_intCurPosition += intChunkSize;

                            Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_GETDATA_RETURN, "Returning " + returnBuffer.Length.ToString() + " bytes of " + m_memWavStream.Length.ToString(),
                                                                    (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);

                            return returnBuffer;
                        }
                        else
                        {
                            if (m_intCurPosition <= m_memWavStream.Length || !ReturnRemaining)
                            {
                                returnBuffer = new byte[intChunkSize];
                                buffer = new byte[intChunkSize];
                                buffer = m_memWavStream.ToArray();
                                try
                                {
                                    Array.Copy(buffer, m_intCurPosition, returnBuffer, 0, intChunkSize);
                                }
                                catch (Exception exp)
                                {
                                    Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_GETDATA_BUFFER_COPY, "Buffer copy issue " + buffer.Length.ToString() + " bytes of " + m_memWavStream.Length.ToString() + " Msg:" + exp.Message,
                                                                           (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
                                    return new byte[0];
                                }
                                m_intCurPosition += intChunkSize;

                                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_GETDATA_RETURN, "Returning " + returnBuffer.Length.ToString() + " bytes of " + m_memWavStream.Length.ToString(),
                                                                        (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);

                                return returnBuffer;
                            }
                        }
                    }
                }
            }
            catch (Exception pException)
            {
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_PROCESS_CHUNK_ERROR, "Exception getting buffer data", (short)MXLOGGING.logDebugInfoLevel.LEVEL_ERROR, pException);
                RaiseErrorCondition(new RaldeRenException("Exception processing data chunk", pException));
                throw;
            }


            // Reached by recording types that match neither branch, for example Standard capture
            // without OPUS, webm or expert OGG.
            return new byte[0];

        }

        /// <summary>
        /// Chunked reader for Shortcut and Listening capture, taking data from m_memULawStream
        /// through the same m_intCurPosition cursor as GetData. It never waits for encoding and
        /// never returns a short tail: with fewer than intChunkSize bytes left it returns an empty
        /// array. A chunk size of 0 returns everything left. Copies are not guarded one by one, so
        /// a copy failure reaches the outer catch, which reports the error and rethrows.
        /// </summary>
        public byte[] GetShortcutData(int intChunkSize)
        {
            Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_ENTER, "Enter - ChunkSize :" + intChunkSize.ToString(), (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
            bool ReturnRemaining = false;

            //Shortcut for getting all data
            if (intChunkSize == 0)
            {
                ReturnRemaining = true;
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_GETDATA_ALL, "Return All Data", (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);
            }

            try
            {
                if ((m_CurrRecType == Globals.DictationType.Shortcut) ||
                    (m_CurrRecType == Globals.DictationType.Listening))
                {
                    // With a chunk size of 0 only an empty stream returns early, because the
                    // remaining count is never below zero while the cursor is within the stream.
                    if ((m_memULawStream.Length == 0) || ((m_memULawStream.Length - m_intCurPosition) < intChunkSize))
                    {
                        return new byte[0];
                    }

                    byte[] buffer;
                    byte[] returnBuffer;

                    if (m_intCurPosition < m_memULawStream.Length || ReturnRemaining)
                    {
                        if (ReturnRemaining)
                        {
                            // As in the expert WAV path, a first return-all read skips the first
                            // 64 bytes. Example: an 8,064-byte stream returns 8,000 bytes and
                            // leaves the cursor at 8,064.
                            if (m_intCurPosition == 0)
                            {
                                m_intCurPosition = (m_memULawStream.Length > 64) ? 64 : Convert.ToInt32(m_memULawStream.Length);
                            }

                            returnBuffer = new byte[m_memULawStream.Length - m_intCurPosition];
                            buffer = m_memULawStream.ToArray();

                            Array.Copy(buffer, m_intCurPosition, returnBuffer, 0, buffer.Length - m_intCurPosition);
                            m_intCurPosition += returnBuffer.Length;

                            Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_GETDATA_RETURN, "Returning " + returnBuffer.Length.ToString() + " bytes of " + m_memULawStream.Length.ToString(),
                                                                    (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);

                            return returnBuffer;
                        }

                        returnBuffer = new byte[intChunkSize];
                        buffer = new byte[intChunkSize];
                        buffer = m_memULawStream.ToArray();

                        // Example of a full chunk: a 4,000-byte stream with the cursor at 1,600
                        // and chunk 1,600 returns bytes 1,600 to 3,199 and moves the cursor to
                        // 3,200; a later call with 800 bytes left returns an empty array.
                        Array.Copy(buffer, m_intCurPosition, returnBuffer, 0, intChunkSize);
                        m_intCurPosition += intChunkSize;

                        Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_GETDATA_RETURN, "Returning " + returnBuffer.Length.ToString() + " bytes of " + m_memULawStream.Length.ToString(),
                                                                (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);

                        return returnBuffer;
                    }
                    else
                    {
                        if (m_intCurPosition <= m_memULawStream.Length || !ReturnRemaining)
                        {
                            returnBuffer = new byte[intChunkSize];
                            buffer = m_memULawStream.ToArray();
                            Array.Copy(buffer, m_intCurPosition, returnBuffer, 0, intChunkSize);
                            m_intCurPosition += intChunkSize;

                            Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_GETDATA_RETURN, "Returning " + returnBuffer.Length.ToString() + " bytes of " + m_memULawStream.Length.ToString(),
                                                                    (short)MXLOGGING.logDebugInfoLevel.LEVEL_MIN_KEY);

                            return returnBuffer;
                        }
                    }
                }
            }
            catch (Exception pException)
            {
                Globals.clsMxLogging.UpdateActivityLog(MXLOGGING.LoggingEventID.RALDEREN_PROCESS_CHUNK_ERROR, "Exception getting buffer data", (short)MXLOGGING.logDebugInfoLevel.LEVEL_ERROR, pException);
                RaiseErrorCondition(new RaldeRenException("Exception processing data chunk", pException));
                throw;
            }

            // Recording types other than Shortcut and Listening always get an empty array.
            return new byte[0];
        }

        #endregion

    }
}
