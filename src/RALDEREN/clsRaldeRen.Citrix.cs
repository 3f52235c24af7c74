namespace RALDEREN
{
    using NAudio.Utils;
    using NAudio.Wave;
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.IO;
    using System.Linq;
    using System.Text.RegularExpressions;
    using System.Threading;
    using System.Timers;

    public partial class clsRaldeRen : IDisposable
    {
        /// <summary>
        /// Tells the audio system that Citrix dictation is requested/starting for the current recording type.
        /// This could be a standard dictation, an audio tuning, listening, a shortcut, etc... any time the mic
        /// is turned on for audio.
        /// </summary>
        /// <param name="v_blnLocal"></param>
        /// <returns>boolean</returns>
        public bool StartCitrixDictation(bool v_blnLocal = false)
        {
            // Starts as true and is only set to false by the two guards. An unlisted recording
            // type therefore reaches the default case and returns true, with DeviceAudioState
            // still at RequestedStart.
            bool blnRetVal = true;

            try
            {
                // Between them, these two guards turn away every call made while InDictation is
                // true, before any state or buffer changes. The second guard differs only in its
                // log text, which covers a listening session that is still active.
                if (InDictation && !m_blnListenActive)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940438, "Already in a Citrix dictation", 4, (int)Globals.eMxElement.clsRaldeRen);
                    blnRetVal = false;
                    return blnRetVal;
                }
                else if (InDictation && m_blnListenActive)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940406, "Already Listening", 4, (int)Globals.eMxElement.clsRaldeRen);
                    blnRetVal = false;
                    return blnRetVal;
                }
                // A state exception is caught below, logged, and returned as false rather than
                // thrown. Any other exception is wrapped in RaldeRenException and rethrown.
                if (DeviceAudioState == Globals.AudioState.Recording || DeviceAudioState == Globals.AudioState.RequestedStart)
                {
                    throw new RaldeRenStateException("Invalid state, already in record");
                }
                // Set before any buffer work. Each case below replaces it with Recording,
                // Listening or Monitoring. The exception is Standard while Reloading, which leaves
                // the state at RequestedStart.
                DeviceAudioState = Globals.AudioState.RequestedStart;

                // These calls run only when not reloading. A reload skips them, and it also skips
                // the stream clearing in the Standard case, so the audio already held in memory is
                // kept for the reloaded session.
                if (!Reloading)
                {
                    FinalizeWaveFile();
                    DecodeOGGBufferDone();
                }

                Globals.clsMxLogging.UpdateActivityLog(940405, "Start Citrix Recording, Type := " +
                    m_CurrRecType.ToString(), 3, (int)Globals.eMxElement.clsRaldeRen);

                // Start the recording level check timer
                if (m_tmrRecLevel != null)
                {
                    // An existing level timer is reused. The Elapsed handler is attached only in
                    // the else branch, when the timer is first created, so restarting a session
                    // never adds a second subscription.
                    m_tmrRecLevel.Enabled = true;
                    m_tmrRecLevel.Start();
                }
                else
                {
                    m_tmrRecLevel = new System.Timers.Timer();
                    m_tmrRecLevel.Interval = RecordLevelChangeFrequency;
                    m_tmrRecLevel.Elapsed += new ElapsedEventHandler(tmrRecLevel_Elapsed);
                    m_tmrRecLevel.Enabled = true;
                    m_tmrRecLevel.Start();
                }

                // Start the position check timer
                if (m_tmrPosition != null)
                {
                    // AutoReset is false, so the position timer fires once,
                    // PositionChangeFrequency milliseconds after each Start, instead of repeating.
                    // It is set again on reuse so the timer stays one-shot whatever was done to it
                    // between sessions.
                    m_tmrPosition.Enabled = true;
                    m_tmrPosition.AutoReset = false;
                    m_tmrPosition.Start();
                }
                else
                {
                    m_tmrPosition = new System.Timers.Timer();
                    m_tmrPosition.Interval = PositionChangeFrequency;
                    m_tmrPosition.Elapsed += new ElapsedEventHandler(tmrPosition_Elapsed);
                    m_tmrPosition.Enabled = true;
                    m_tmrPosition.AutoReset = false;
                    m_tmrPosition.Start();
                }

                // These silence, duration and sound-detection values are reset for every recording
                // type before the switch. Each session therefore starts its counting from zero.
                m_intSilenceCount = 0;
                m_dblTotalMilliseconds = 0;
                m_blnSoundDetected = false;
                m_blnStartofBuffer = false;

                // Each case prepares its own buffers and writer and sets the device state.
                // Standard is the only case that treats Reloading specially.
                switch (m_CurrRecType)
                {
                    case Globals.DictationType.Standard:
                        Globals.clsMxLogging.UpdateActivityLog(940407, "Creating Standard Audio Stream", 2,
                            (int)Globals.eMxElement.clsRaldeRen);

                        // Create the wav holding bucket
                        if (m_memWavStream == null)
                        {
                            m_memWavStream = new MemoryStream();
                        }
                        else
                        {
                            // Outside a reload, the existing wave stream is emptied in place
                            // rather than replaced. The same MemoryStream object is kept, and
                            // m_memWriter and m_rawSource below are created only when null, so an
                            // existing writer and raw source still point at this stream.
                            if (!Reloading)
                            {
                                // Clear previous byte array
                                byte[] bytes = m_memWavStream.GetBuffer();
                                // GetBuffer returns the whole internal array, including any
                                // capacity beyond Length, so this zeroes every byte written in
                                // earlier sessions before the length is set to 0.
                                Array.Clear(bytes, 0, bytes.Length);

                                m_memWavStream.Position = 0;
                                m_memWavStream.SetLength(0);
                                m_intCurPosition = 0;
                            }
                        }

                        // Create the final ogg holding bucket
                        if (m_memOGGStream == null)
                        {
                            m_memOGGStream = new MemoryStream();
                        }
                        else
                        {
                            // Outside a reload, the final ogg stream is truncated and then swapped
                            // for a fresh instance. During a reload the existing ogg data is left
                            // untouched.
                            if (!Reloading)
                            {
                                m_memOGGStream.SetLength(0);
                                m_memOGGStream = null;
                                m_memOGGStream = new MemoryStream();
                                m_intCurPosition = 0;
                            }
                        }
                        // Create the temp ogg holding bucket
                        if (m_memTmpOGGStream != null)
                        {
                            // The temp ogg stream follows the same rule: it is replaced only when
                            // not reloading, and created if it does not exist yet.
                            if (!Reloading)
                            {
                                m_memTmpOGGStream.SetLength(0);
                                m_memTmpOGGStream = null;
                                m_memTmpOGGStream = new MemoryStream();
                            }
                        }
                        else
                        {
                            m_memTmpOGGStream = new MemoryStream();
                        }

                        // NotificationCount is set to the same 1600 samples here, in RealTime, in
                        // Listening and in Tuning. The Shortcut case does not set it.
                        VolumeAggregator.NotificationCount = 16000 / 10; // 16000/10 = 100 msec's

                        Globals.clsMxLogging.UpdateActivityLog(940408,
                            "Citrix Dictation - Standard path: " + Path.Combine(Globals.strStandardModeDictationPath,
                            m_strOutFilename), 4, (int)Globals.eMxElement.clsRaldeRen);

                        // The format is 16 kHz, 16-bit, mono, which is 32000 bytes per second.
                        // IgnoreDisposeStream means that disposing the writer leaves
                        // m_memWavStream open. The writer is built only when missing, so a
                        // repeated Standard start keeps writing through the same instance.
                        if (m_memWriter == null)
                        {
                            m_memWriter = new NAudio.Wave.WaveFileWriter(new NAudio.Utils.IgnoreDisposeStream(m_memWavStream), new WaveFormat(16000, 16, 1));
                        }
                        if (m_rawSource == null)
                        {
                            // The raw source reads the same m_memWavStream as headerless PCM.
                            // StartCitrixStandardInsert uses it for TotalTime and SetPosition.
                            m_rawSource = new NAudio.Wave.RawSourceWaveStream(m_memWavStream, new WaveFormat(16000, 16, 1));
                        }

                        if (!InDictation)
                        {
                            InDictation = true;
                        }

                        // With boost on, every start builds a new BufferedWaveProvider wrapped by
                        // a VolumeWaveProvider16 at m_fltBoostLevel. Every case repeats this
                        // block, using the format that matches its own writer.
                        if (m_blnBoost)
                        {
                            m_bufferedWaveProvider = new NAudio.Wave.BufferedWaveProvider(new WaveFormat(16000, 16, 1));
                            m_volumeWaveProvider16 = new NAudio.Wave.VolumeWaveProvider16(m_bufferedWaveProvider);
                            m_volumeWaveProvider16.Volume = m_fltBoostLevel;
                        }

                        // During a reload the state stays RequestedStart rather than Recording.
                        if (!Reloading)
                        {
                            DeviceAudioState = Globals.AudioState.Recording;
                        }
                        blnRetVal = true;
                        break;

                    // RealTime always creates a new wave writer and a new temp ogg stream. It also
                    // flushes the command, combo box, always-listen and spelling streams.
                    case Globals.DictationType.RealTime:
                        Globals.clsMxLogging.UpdateActivityLog(940409, "Creating Ogg Audio Stream", 2,
                            (int)Globals.eMxElement.clsRaldeRen);

                        // Create the ogg holding bucket
                        if (m_memOGGStream != null)
                        {
                            // The ogg stream is replaced only when no dictation is in progress or
                            // chunking has finished. Otherwise its contents are kept.
                            if (!InDictation || (InDictation && m_blnChunkingDone))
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

                        // Create the temp ogg holding bucket
                        if (m_memTmpOGGStream != null)
                        {
                            // Unlike Standard, RealTime replaces the temp ogg stream whether or
                            // not a reload is in progress.
                            m_memTmpOGGStream.SetLength(0);
                            m_memTmpOGGStream = null;
                            m_memTmpOGGStream = new MemoryStream();
                        }
                        else
                        {
                            m_memTmpOGGStream = new MemoryStream();
                        }

                        // Flush the original buffers
                        m_memCmdStrm.Flush();
                        m_memCmboBxStrm.Flush();
                        m_memAlwyLstnStrm.Flush();
                        m_memSpellingStrm.Flush();

                        if (!InDictation)
                        {
                            InDictation = true;
                        }

                        if (m_blnBoost)
                        {
                            m_bufferedWaveProvider = new NAudio.Wave.BufferedWaveProvider(new WaveFormat(16000, 16, 1));
                            m_volumeWaveProvider16 = new NAudio.Wave.VolumeWaveProvider16(m_bufferedWaveProvider);
                            m_volumeWaveProvider16.Volume = m_fltBoostLevel;
                        }

                        VolumeAggregator.NotificationCount = 16000 / 10; // 16000/10 = 100 msec's
                        // Create the wav holding bucket
                        if (m_memWavStream == null)
                        {
                            m_memWavStream = new MemoryStream();
                        }
                        // A new writer is created on every RealTime start, unlike Standard, which
                        // reuses an existing one. The wave stream itself is not cleared here; it
                        // is only created when null.
                        m_memWriter = new WaveFileWriter(new IgnoreDisposeStream(m_memWavStream), new WaveFormat(16000, 16, 1));

                        // Sound detection and the start-of-buffer flag are cleared a second time
                        // here. InsertMode is turned off, and the start timestamp is reset to
                        // DateTime.MinValue just before the state becomes Recording.
                        m_blnSoundDetected = false;
                        m_blnStartofBuffer = false;
                        InsertMode = false;
                        m_datStartingRecordingTimeStamp = DateTime.MinValue;
                        DeviceAudioState = Globals.AudioState.Recording;
                        blnRetVal = true;
                        break;

                    case Globals.DictationType.Shortcut:
                        Globals.clsMxLogging.UpdateActivityLog(940410, "Creating shortcut Audio Stream", 2,
                            (int)Globals.eMxElement.clsRaldeRen);
                        // The flag chooses the writer. When false, audio is written into a new or
                        // reset µ-law stream in Globals.uLawFormat. When true, no writer is
                        // created here, so m_memWriter keeps whatever stream it last wrapped.
                        m_blnLocalShortcuts = v_blnLocal;
                        if (!m_blnLocalShortcuts)
                        {
                            // Create the ulaw holding bucket
                            if (m_memULawStream != null)
                            {
                                // Same rule as the RealTime ogg stream: the µ-law stream is reset
                                // only when no dictation is in progress or chunking has finished.
                                if (!InDictation || (InDictation && m_blnChunkingDone))
                                {
                                    m_memULawStream.SetLength(0);
                                    m_memULawStream = null;
                                    m_memULawStream = new MemoryStream();
                                    m_intCurPosition = 0;
                                }
                            }
                            else
                            {
                                m_memULawStream = new MemoryStream();
                            }

                            if (m_blnBoost)
                            {
                                m_bufferedWaveProvider = new NAudio.Wave.BufferedWaveProvider(Globals.uLawFormat);
                                m_volumeWaveProvider16 = new NAudio.Wave.VolumeWaveProvider16(m_bufferedWaveProvider);
                                m_volumeWaveProvider16.Volume = m_fltBoostLevel;
                            }
                            // From here on, writes through m_memWriter go into the µ-law stream in
                            // Globals.uLawFormat.
                            m_memWriter = new NAudio.Wave.WaveFileWriter(new NAudio.Utils.IgnoreDisposeStream(m_memULawStream), Globals.uLawFormat);
                        }
                        else
                        {
                            // The local path sets up only the boost providers, at 16 kHz 16-bit
                            // mono.
                            if (m_blnBoost)
                            {
                                m_bufferedWaveProvider = new NAudio.Wave.BufferedWaveProvider(new WaveFormat(16000, 16, 1));
                                m_volumeWaveProvider16 = new NAudio.Wave.VolumeWaveProvider16(m_bufferedWaveProvider);
                                m_volumeWaveProvider16.Volume = m_fltBoostLevel;
                            }
                        }

                        // Create the temp ogg holding bucket
                        if (m_memTmpOGGStream != null)
                        {
                            // The temp ogg stream is always replaced for shortcuts, whichever path
                            // was taken.
                            m_memTmpOGGStream.SetLength(0);
                            m_memTmpOGGStream = null;
                            m_memTmpOGGStream = new MemoryStream();
                        }
                        else
                        {
                            m_memTmpOGGStream = new MemoryStream();
                        }
                        // Flush the original buffers
                        m_memCmdStrm.Flush();
                        m_memCmboBxStrm.Flush();
                        m_memAlwyLstnStrm.Flush();
                        m_memSpellingStrm.Flush();

                        // Set to be in a Shortocut Dictation
                        if (!InDictation)
                        {
                            InDictation = true;
                        }

                        // begin audio portion
                        DeviceAudioState = Globals.AudioState.Recording;

                        blnRetVal = true;
                        break;

                    case Globals.DictationType.Listening:
                        Globals.clsMxLogging.UpdateActivityLog(940411, "Creating Listening Audio Stream", 2,
                            (int)Globals.eMxElement.clsRaldeRen);
                        // Set first in this case. While it is true, a new start request is
                        // rejected with the "Already Listening" log. StopCitrixDictation's finally
                        // block checks it before stopping m_tmrListenData.
                        m_blnListenActive = true;
                        // Create the temp ogg holding bucket
                        if (m_memTmpOGGStream != null)
                        {
                            m_memTmpOGGStream.SetLength(0);
                            m_memTmpOGGStream = null;
                            m_memTmpOGGStream = new MemoryStream();
                        }
                        else
                        {
                            m_memTmpOGGStream = new MemoryStream();
                        }

                        // Flush the original buffers
                        m_memCmdStrm.Flush();
                        m_memAlwyLstnStrm.Flush();
                        m_memCmboBxStrm.Flush();
                        m_memSpellingStrm.Flush();

                        // Listening builds no wave stream and no writer. Apart from the temp ogg
                        // stream it only flushes the existing buffers and sets up boost.
                        if (m_blnBoost)
                        {
                            m_bufferedWaveProvider = new NAudio.Wave.BufferedWaveProvider(new WaveFormat(16000, 16, 1));
                            m_volumeWaveProvider16 = new NAudio.Wave.VolumeWaveProvider16(m_bufferedWaveProvider);
                            m_volumeWaveProvider16.Volume = m_fltBoostLevel;
                        }

                        VolumeAggregator.NotificationCount = 16000 / 10; // 16000/10 = 100 msec's

                        // Set to be in a Listening Dictation
                        if (!InDictation)
                        {
                            InDictation = true;
                        }

                        // begin audio portion
                        DeviceAudioState = Globals.AudioState.Listening;
                        break;

                    // Tuning always replaces the wave, ogg and temp ogg streams, with no Reloading
                    // check, so every tuning pass starts from empty buffers.
                    case Globals.DictationType.Tuning:
                        Globals.clsMxLogging.UpdateActivityLog(940424, "Creating Tuning Audio Stream", 2,
                            (int)Globals.eMxElement.clsRaldeRen);

                        // Create the wav holding bucket
                        if (m_memWavStream == null)
                        {
                            m_memWavStream = new MemoryStream();
                        }
                        else
                        {
                            m_memWavStream.SetLength(0);
                            m_memWavStream = null;
                            m_memWavStream = new MemoryStream();
                            m_intCurPosition = 0;
                        }
                        // Create the final ogg holding bucket
                        if (m_memOGGStream == null)
                        {
                            m_memOGGStream = new MemoryStream();
                        }
                        else
                        {
                            m_memOGGStream.SetLength(0);
                            m_memOGGStream = null;
                            m_memOGGStream = new MemoryStream();
                            m_intCurPosition = 0;
                        }
                        // Create the temp ogg holding bucket	
                        if (m_memTmpOGGStream != null)
                        {
                            m_memTmpOGGStream.SetLength(0);
                            m_memTmpOGGStream = null;
                            m_memTmpOGGStream = new MemoryStream();
                        }
                        else
                        {
                            m_memTmpOGGStream = new MemoryStream();
                        }

                        // The volume handlers are swapped for the whole tuning session: the FFT
                        // and recorder maximum handlers are removed and the tuning maximum handler
                        // is added. The Tuning case in StopCitrixDictation reverses exactly this
                        // swap. Removing a handler that is not attached does nothing.
                        VolumeAggregator.FftCalculated -= OnFFTCalculated;
                        VolumeAggregator.MaximumCalculated -= OnRecorderMaximumCalculated;
                        VolumeAggregator.MaximumCalculated += OnTuningMaximumCalculated;
                        VolumeAggregator.NotificationCount = 16000 / 10; // 16000/10 = 100 msec's
                        // Two new timers are created on each tuning start. CheckLevel runs every
                        // 5000 ms and CheckTuningLength every 30000 ms, both repeating under the
                        // default AutoReset. StopCitrixDictation stops, unsubscribes and disposes
                        // both of them.
                        m_tmrTuningCheck = new System.Timers.Timer();
                        m_tmrTuningLength = new System.Timers.Timer();
                        m_memWriter = new NAudio.Wave.WaveFileWriter(new NAudio.Utils.IgnoreDisposeStream(m_memWavStream), new WaveFormat(16000, 16, 1));
                        m_tmrTuningCheck.Interval = 5000;
                        m_tmrTuningCheck.Elapsed += new ElapsedEventHandler(CheckLevel);
                        m_tmrTuningCheck.Start();
                        // The RMS samples and the clipping, quiet and good counters start empty
                        // and at zero for each tuning pass. The first-pass flag is set.
                        m_lstRMS = new List<double>();
                        m_intClippingCount = 0;
                        m_intQuietCount = 0;
                        m_intGoodCount = 0;
                        m_blnTuningFirstPass = true;

                        // Set input to 100% so it doesnt matter what tablet when upgraded
                        RaiseInputLevel(100);
                        SetSpeakerVolume(50);

                        m_tmrTuningLength.Interval = 30000;
                        m_tmrTuningLength.Elapsed += new ElapsedEventHandler(CheckTuningLength);
                        m_tmrTuningLength.Start();

                        // Built only when null. The Tuning and Standard stop paths dispose
                        // m_rawSource and set it to null, so after those stops the next tuning
                        // start builds it over the wave stream just created above.
                        if (m_rawSource == null)
                        {
                            m_rawSource = new NAudio.Wave.RawSourceWaveStream(m_memWavStream, new WaveFormat(16000, 16, 1));
                        }

                        // Set to be in a Tuning Mode
                        if (!InDictation)
                        {
                            InDictation = true;
                        }

                        if (m_blnBoost)
                        {
                            m_bufferedWaveProvider = new NAudio.Wave.BufferedWaveProvider(new WaveFormat(16000, 16, 1));
                            m_volumeWaveProvider16 = new NAudio.Wave.VolumeWaveProvider16(m_bufferedWaveProvider);
                            m_volumeWaveProvider16.Volume = m_fltBoostLevel;
                        }

                        // Tuning reports Monitoring rather than Recording. Code that checks for
                        // Recording, such as the AGC branch in StopCitrixRecording, does not treat
                        // a tuning session as recording.
                        DeviceAudioState = Globals.AudioState.Monitoring;
                        blnRetVal = true;
                        break;

                    default:
                        break;
                }
                // Stored as an int. StopCitrixDictation sets it back to -1 after a final stop.
                m_intOrigRecType = (int)m_CurrRecType;
            }
            catch (RaldeRenStateException ex)
            {
                // The state exception is thrown only before DeviceAudioState is changed, so the
                // existing state is kept and the caller simply receives false.
                Globals.clsMxLogging.UpdateActivityLog(940425, ex.Message ?? "", 3, (int)Globals.eMxElement.clsRaldeRen);
                return false;
            }
            catch (Exception ex)
            {
                // Any other failure may occur after the state became RequestedStart; it is logged
                // and rethrown wrapped in RaldeRenException.
                Globals.clsMxLogging.UpdateActivityLog(940426, "There was a problem starting recording", 1, ex,
                    (int)Globals.eMxElement.clsRaldeRen);
                throw new RaldeRenException("Exception during start recording", ex);
            }
            // Return success if noone has thrown an exception
            return blnRetVal;
        }

        /// <summary>
        /// Tells the audio subsystem that the current audio position is within a standard dictation type
        /// of dictation and they have requested that the current stream be set to the current position
        /// of the player.
        /// </summary>
        /// <returns>boolean</returns>
        public bool StartCitrixStandardInsert()
        {
            #region exit conditions

            // With a negative position or no raw source there is nothing to cut. The method
            // returns true without touching the streams, so true does not mean that an insert took
            // place.
            if (m_lngPosition < 0 || m_rawSource == null)
            {
                return true;
            }

            // The total length comes from the raw source, at 32000 bytes per second. When its
            // Minutes component is 30 or more, RaiseStandardJobLengthNotice(2) is raised and the
            // insert is skipped; for example, 57,600,000 bytes is 1800 s, which is 30 minutes.
            var total = TimeSpan.FromMilliseconds(m_rawSource.TotalTime.TotalMilliseconds);
            if (total.Minutes >= 30)
            {
                RaiseStandardJobLengthNotice(2);
                return true;
            }

            #endregion exit conditions

            var memcopy = new byte[m_memWavStream.Length];

            // The insert point is taken from the player position, m_lngPosition.
            m_lngInsPos = m_lngPosition;

            byte[] memRemBuffer;
            // Four cases set the tail length. At Position 0, everything after the first 64 bytes
            // is cut. At the end, nothing is cut. When Position equals m_lngPosition, the bytes
            // from there to the end are cut. Otherwise the stream seeks to m_lngInsPos. For
            // example, with Length 96064 and Position 32064 equal to m_lngPosition, the tail is
            // 64000 bytes, which is 2 s.
            if (m_memWavStream.Position == 0)
            {
                // at the beginning of the stream.
                memRemBuffer = new byte[(int)m_memWavStream.Length - 64];
                // Seeking to 64 makes the tail copy below start after those bytes, so the first 64
                // bytes stay in the main stream.
                m_memWavStream.Position = 64;
            }
            else if (m_memWavStream.Position == m_memWavStream.Length)  // at the end of the current audio stream
            {
                memRemBuffer = new byte[0];
            }
            else if (m_lngPosition == m_memWavStream.Position)  // not playing or we have backspaced.
            {
                // This branch leaves Position where it is; it already equals m_lngPosition, so the
                // copy below starts at the insert point.
                memRemBuffer = new byte[(int)m_memWavStream.Length - m_lngPosition];
            }
            else
            {
                memRemBuffer = new byte[(int)m_memWavStream.Length - m_lngInsPos];
                m_memWavStream.Position = m_lngInsPos;
            }

            // A non-empty tail is moved into the remnant stream. An empty tail, meaning recording
            // at the end, just gets silence appended.
            if (memRemBuffer.Length != 0)
            {
                // (2) Start saving the starting point of our insert...
                memcopy = m_memWavStream.ToArray();
                // The copy runs from the current Position to the end of a snapshot of the stream.
                // In each branch above, that count equals memRemBuffer.Length.
                Array.Copy(memcopy, m_memWavStream.Position, memRemBuffer, 0,
                    memcopy.Length - m_memWavStream.Position);

                // (4) Copy stream to a memory stream.
                m_memRemnantStream = new MemoryStream();
                // The remnant writer uses the main writer's format and IgnoreDisposeStream, so
                // m_memRemnantStream stays open after the writer is disposed.
                m_memRemWriter = new NAudio.Wave.WaveFileWriter(new NAudio.Utils.IgnoreDisposeStream(m_memRemnantStream), m_memWriter.WaveFormat);
                // After the write, the main stream is truncated at Position and the raw source is
                // moved to the new end. New audio then continues from the insert point while the
                // old tail waits in m_memRemnantStream.
                m_memRemWriter.Write(memRemBuffer, 0, memRemBuffer.Length);

                // (5) trim the rest of the main stream from the position to the end of the stream.
                m_memWavStream.SetLength(m_memWavStream.Position);

                // (5a) Set the RawSourceWaveStream to be the new trimmed length of the stream.
                m_rawSource.SetPosition(m_memWavStream.Length);
            }
            else
            {
                // 4800 zero bytes are written directly into the stream, then written again over
                // the same bytes through m_memWriter so that its data length counts them.
                byte[] SilBytes = new byte[4800];
                for (int i = 0; i < SilBytes.Length; i++)
                {
                    SilBytes[i] = 0;
                }
                // 4800 bytes at 32000 bytes per second is 150 ms of silence appended at the end of
                // the stream.
                m_memWavStream.Position = m_memWavStream.Length;
                m_memWavStream.Write(SilBytes, 0, SilBytes.Length);
                m_memWavStream.Position = m_memWavStream.Length - SilBytes.Length;
                m_memWriter.Write(SilBytes, 0, SilBytes.Length);
            }

            return true;
        }

        /// <summary>
        /// Prepares a Standard session to be reloaded. The wave stream, raw source position, temp
        /// ogg stream and decode counters go back to empty or zero, while the existing objects are
        /// kept where possible. Failures are only logged, and the method always returns true.
        /// </summary>
        public bool StartCitrixStandardReload()
        {
            Globals.clsMxLogging.UpdateActivityLog(940581, "Enter", 3, (int)Globals.eMxElement.clsRaldeRen);
            try
            {
                // because we dont want the stream to go away.
                if (m_rawSource == null)
                {
                    // Built only when missing, so an existing raw source and the wave stream it
                    // wraps stay the same objects, and anything holding them keeps working.
                    m_rawSource = new NAudio.Wave.RawSourceWaveStream(m_memWavStream, new WaveFormat(16000, 16, 1));
                }

                // The raw source is rewound before its underlying wave stream is emptied below.
                m_rawSource.SetPosition(0);

                // Clear previous byte array
                byte[] bytes = m_memWavStream.GetBuffer();
                // Zeroes the whole internal buffer, including capacity beyond Length, before the
                // length is set to 0.
                Array.Clear(bytes, 0, bytes.Length);

                // Reset our main wav stream.
                m_memWavStream.Position = 0;
                m_memWavStream.SetLength(0);
                m_intCurPosition = 0;

                // Reset the temp ogg stream and decode vars.
                m_intTmpOggbytes = 0;
                // Together with m_intTmpOggbytes, these ogg buffer length and last decode position
                // counters are set back to zero. Decoding then counts from the start of the new
                // temp ogg data.
                m_intOggBufferLen = 0;
                m_lngLastDecodePosition = 0;

                // The vorbis object is disposed and set to null, so none of its state from the old
                // ogg data survives into the reload.
                if (m_vorbis != null)
                {
                    m_vorbis.Dispose();
                    m_vorbis = null;
                }

                // When the old temp ogg stream holds data, its buffer is zeroed before the stream
                // is truncated and replaced.
                if (m_memTmpOGGStream.Length > 0)
                {
                    bytes = m_memTmpOGGStream.GetBuffer();
                    Array.Clear(bytes, 0, bytes.Length);
                }
                m_memTmpOGGStream.SetLength(0);
                m_memTmpOGGStream = null;
                m_memTmpOGGStream = new MemoryStream();

                // Define the bufferedWaveProvider and volumeWaveProvider for Boost Capabilities
                if (m_blnBoost)
                {
                    // Unlike StartCitrixDictation, which always builds new boost providers, the
                    // reload creates them only when missing. An existing volume provider keeps its
                    // current Volume.
                    if (m_bufferedWaveProvider == null)
                    {
                        m_bufferedWaveProvider = new NAudio.Wave.BufferedWaveProvider(new WaveFormat(16000, 16, 1));
                    }

                    if (m_volumeWaveProvider16 == null)
                    {
                        m_volumeWaveProvider16 = new NAudio.Wave.VolumeWaveProvider16(m_bufferedWaveProvider);
                        m_volumeWaveProvider16.Volume = m_fltBoostLevel;
                    }
                }

            }
            catch (Exception ex)
            {
                // Only logged. The caller still receives true, even if the reset stopped partway.
                Globals.clsMxLogging.UpdateActivityLog(940431, "Exception reloading the OGG audio", 1, ex,
                    (int)Globals.eMxElement.clsRaldeRen);
            }
            return true;
        }

        /// <summary>
        /// Tells the audio subsystem that current recording session has been told to stop.  It may or may not be
        /// the final stop command.  Stopping restarts the voice level indicators since the speakers are no longer
        /// being used.  Also tells the audio subsystem that if the audio type is a standard record, that it will
        /// now be in a stop state and not require additional ProcessPositionInformation calls.
        /// </summary>
        /// <param name="blnFinal"></param>
        /// <returns>boolean</returns>
        public bool StopCitrixRecording(bool blnFinal)
        {
            // dblCurAgcGain receives CheckAGCProcess's result; total holds the recorded length in
            // seconds.
            double dblCurAgcGain = 0;
            double total = 0;

            Globals.clsMxLogging.UpdateActivityLog(940427, "Stop Citrix Recording - Final: " + blnFinal.ToString(),
                3, (int)Globals.eMxElement.clsRaldeRen);     
            try
            {
                // For every type except Standard, the state moves to RequestedStop at once unless
                // it is already Stopped. Standard does this later, because its AGC branch runs
                // only while the state is still Recording.
                if (m_CurrRecType != Globals.DictationType.Standard)
                {
                    if (DeviceAudioState != Globals.AudioState.Stopped)
                    {
                        DeviceAudioState = Globals.AudioState.RequestedStop;
                    }
                }

                if (m_CurrRecType == Globals.DictationType.RealTime)
                {
                    // For RealTime, position processing runs first. RMS is then computed over the
                    // whole wave stream, and total is its length divided by 32000 bytes per
                    // second; for example, 320000 bytes gives 10 s.
                    ProcessPositionInformation(true);
                    if (m_memWavStream != null)
                    {
                        CalcTotalRMS(m_memWavStream.ToArray());
                        total = TimeSpan.FromSeconds((double)m_memWavStream.Length /
                            (double)(new WaveFormat(16000, 16, 1)).AverageBytesPerSecond).TotalSeconds;
                        // AGC counting: on the first stop, where the previous value is 0, total is
                        // added and remembered. Later stops add total again only when it has grown
                        // by more than AGCBASECHECK since the last counted value. For example,
                        // with a previous value of 10 s and a total of 25 s, 25 is added only if
                        // 15 exceeds AGCBASECHECK.
                        if (m_dblPrvAGCcounter == 0)
                        {
                            m_dblAGCcounter = m_dblAGCcounter + total;
                            m_dblPrvAGCcounter = total;
                        }
                        else
                        {
                            if (total - m_dblPrvAGCcounter > AGCBASECHECK)
                            {
                                m_dblAGCcounter = m_dblAGCcounter + total;
                                m_dblPrvAGCcounter = total;
                            }
                        }
                    }

                    // A gain of 0 from CheckAGCProcess means no change, so the AGC change event is
                    // raised only when the gain is non-zero.
                    dblCurAgcGain = CheckAGCProcess();

                    if (dblCurAgcGain != 0)
                    {
                        RaiseAGCLevelChange(dblCurAgcGain);
                    }
                }
                else
                    if (m_CurrRecType == Globals.DictationType.Shortcut)
                    {
                        // A non-final shortcut stop changes nothing beyond the RequestedStop state
                        // set above. Only the final stop ends the session through
                        // StopCitrixDictation.
                        if (blnFinal)
                        {
                            StopCitrixDictation(blnFinal);
                        }
                    }
                    else
                        if (m_CurrRecType == Globals.DictationType.Standard)
                        {
                            // Check AGC Stuff
                            if (DeviceAudioState == Globals.AudioState.Recording)
                            {
                                // Standard repeats the RealTime AGC steps, without position
                                // processing, and only while Recording. This is why its
                                // RequestedStop assignment comes after this block.
                                if (m_memWavStream != null)
                                {
                                    CalcTotalRMS(m_memWavStream.ToArray());
                                    total = TimeSpan.FromSeconds((double)m_memWavStream.Length /
                                        (double)(new WaveFormat(16000, 16, 1)).AverageBytesPerSecond).TotalSeconds;
                                    if (m_dblPrvAGCcounter == 0)
                                    {
                                        m_dblAGCcounter = m_dblAGCcounter + total;
                                        m_dblPrvAGCcounter = total;
                                    }
                                    else
                                    {
                                        if ((total - m_dblPrvAGCcounter) > AGCBASECHECK)
                                        {
                                            m_dblAGCcounter = m_dblAGCcounter + total;
                                            m_dblPrvAGCcounter = total;
                                        }
                                    }
                                }

                                dblCurAgcGain = CheckAGCProcess();

                                if (dblCurAgcGain != 0)
                                {
                                    RaiseAGCLevelChange(dblCurAgcGain);
                                }
                            }

                            if (DeviceAudioState != Globals.AudioState.Stopped)
                            {
                                DeviceAudioState = Globals.AudioState.RequestedStop;
                            }
                        }
                        else
                            if (m_CurrRecType == Globals.DictationType.Listening)
                            {
                                Globals.clsMxLogging.UpdateActivityLog(940429,
                                "Stop Citrix Recording - Listening - Final: " + blnFinal.ToString(),
                                3, (int)Globals.eMxElement.clsRaldeRen);
                                // A non-final listening stop only logs and sets RequestedStop, so
                                // listening keeps running until a final stop.
                                if (blnFinal)
                                {
                                    StopCitrixDictation(blnFinal);
                                }
                            }
                            else
                                if (m_CurrRecType == Globals.DictationType.Tuning)
                                {
                                    Globals.clsMxLogging.UpdateActivityLog(940430,
                                    "Stop Citrix Recording - Tuning - Final: " + blnFinal.ToString(),
                                    3, (int)Globals.eMxElement.clsRaldeRen);
                                    // The tuning session, with its timers and handler swap, is
                                    // torn down only on the final stop.
                                    if (blnFinal)
                                    {
                                        Globals.clsMxLogging.UpdateActivityLog(940467, "Audio tuning complete",
                                            3, (int)Globals.eMxElement.clsRaldeRen);
                                        StopCitrixDictation(blnFinal);
                                    }
                                }
            }
            catch (Exception ex)
            {
                // The failure is logged, reported through Debug.Fail and rethrown to the caller.
                Globals.clsMxLogging.UpdateActivityLog(940582, "Stop Citrix Recording Failed, State restored.", 1,
                  ex, (int)Globals.eMxElement.clsRaldeRen);
                Debug.Fail("Stopping recording Failed: " + ex.Message);
                throw ex;
            }
            return true;
        }

        public bool StopCitrixDictation(bool blnFinal)
        {
            // The current state is saved so the outer catch can put DeviceAudioState back if a
            // stop step throws.
            Globals.AudioState currAudState = DeviceAudioState;
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940432, "Stop Citrix Dictation, Final: " + blnFinal.ToString(),
                    3, (int)Globals.eMxElement.clsRaldeRen);

                // A non-final call returns true without ending the session. The outer finally
                // block still runs, so the level and position timers are stopped even then.
                if (!blnFinal)
                {
                    return true;
                }

                switch (m_CurrRecType)
                {
                    case Globals.DictationType.RealTime:
                        {
                            Globals.clsMxLogging.UpdateActivityLog(940583, "Real Time Dictation", 3,
                                    (int)Globals.eMxElement.clsRaldeRen);
                            // A RealTime stop outside a dictation returns false. The finally block
                            // still stops the timers.
                            if (!InDictation)
                            {
                                return false;
                            }
                            // InDictation is cleared before the final position pass and before the
                            // state becomes Stopped, and only then are the wave file and ogg
                            // buffer finalized.
                            InDictation = false;
                            ProcessPositionInformation(true);
                            DeviceAudioState = Globals.AudioState.Stopped;
                            FinalizeWaveFile();
                            DecodeOGGBufferDone();
                            break;
                        }
                    case Globals.DictationType.Listening:
                        {
                            Globals.clsMxLogging.UpdateActivityLog(940584, "Listening", 3,
                                    (int)Globals.eMxElement.clsRaldeRen);
                            // The listening flag is cleared first so that the outer finally block
                            // also stops m_tmrListenData.
                            m_blnListenActive = false;
                            InDictation = false;
                            ProcessPositionInformation(true);
                            DeviceAudioState = Globals.AudioState.Stopped;
                            FinalizeWaveFile();
                            DecodeOGGBufferDone();
                            break;
                        }
                    case Globals.DictationType.Shortcut:
                        {
                            Globals.clsMxLogging.UpdateActivityLog(940585, "Shortcut", 3,
                                (int)Globals.eMxElement.clsRaldeRen);

                            // Need to set this var so that when 
                            // next DB the audio subsystem says not to restart recording
                            // we dont call FeedVoiceRecognition CheckRecordingStatus
                            // to restart recording.
                            InDictation = false;

                            // Shortcut runs no position processing before finalizing.
                            DeviceAudioState = Globals.AudioState.Stopped;
                            FinalizeWaveFile();
                            DecodeOGGBufferDone();
                            break;
                        }
                    case Globals.DictationType.Tuning:
                        {
                            // Need to set this var so that when 
                            // next DB the audio subsystem says not to restart recording
                            // we dont call FeedVoiceRecognition CheckRecordingStatus
                            // to restart recording.
                            InDictation = false;

                            Globals.clsMxLogging.UpdateActivityLog(940586, "Stop tuning", 3,
                                (int)Globals.eMxElement.clsRaldeRen);

                            // Both tuning timers are stopped, unsubscribed and disposed, then set
                            // to null, so the next tuning start creates fresh ones. Removing a
                            // newly constructed delegate still removes the matching subscription,
                            // because delegates compare by target and method.
                            if (m_tmrTuningCheck != null)
                            {
                                m_tmrTuningCheck.Stop();
                                m_tmrTuningCheck.Elapsed -= new ElapsedEventHandler(CheckLevel);
                                m_tmrTuningCheck.Dispose();
                                m_tmrTuningCheck = null;
                            }
                            if (m_tmrTuningLength != null)
                            {
                                m_tmrTuningLength.Stop();
                                m_tmrTuningLength.Elapsed -= new ElapsedEventHandler(CheckTuningLength);
                                m_tmrTuningLength.Dispose();
                                m_tmrTuningLength = null;
                            }

                            // The RMS list is cleared and set to null; StartCitrixDictation
                            // creates a new one for the next tuning pass.
                            if (m_lstRMS != null)
                            {
                                m_lstRMS.Clear();
                                m_lstRMS = null;
                            }

                            // Reverses the swap made at tuning start: the tuning maximum handler
                            // is removed, and the recorder maximum and FFT handlers are attached
                            // again.
                            VolumeAggregator.MaximumCalculated -= OnTuningMaximumCalculated;
                            VolumeAggregator.MaximumCalculated += OnRecorderMaximumCalculated;
                            VolumeAggregator.FftCalculated += OnFFTCalculated;

                            DeviceAudioState = Globals.AudioState.Stopped;
                            // Disposing and nulling the raw source lets the next tuning or
                            // Standard start build one over the current wave stream.
                            if (m_rawSource != null)
                            {
                                m_rawSource.Dispose();
                                m_rawSource = null;
                            }

                            FinalizeWaveFile();
                            DecodeOGGBufferDone();
                            break;
                        }
                    case Globals.DictationType.Standard:
                        {
                            Globals.clsMxLogging.UpdateActivityLog(940587, "Standard", 3,
                              (int)Globals.eMxElement.clsRaldeRen);
                            // Standard's inner try and finally make sure the state, position,
                            // cleanup and AGC reset below happen even when saving or encoding
                            // throws.
                            try
                            {
                                #region add audio to wav file.

                                try
                                {
                                    // Ensure to flush the audio streams.
                                    if (m_waveWriter != null)
                                    {
                                        m_waveWriter.Flush();
                                    }
                                    if (m_memWriter != null)
                                    {
                                        m_memWriter.Flush();
                                    }
                                    ProcessPositionInformation(true);
                                    FinalizeWaveFile();

                                    //save to a ogg file...
                                    if (m_memWavStream != null)
                                    {
                                        if (m_memWavStream.Length > 0)
                                        {
                                            //(6) Copy our saved audio up to the point of the insert.
                                            MemoryStream memTemp = new MemoryStream();
                                            WaveFileWriter memTempWrt = new WaveFileWriter(new NAudio.Utils.IgnoreDisposeStream(memTemp), new WaveFormat(16000, 16, 1));
                                            m_memWavStream.CopyTo(memTempWrt);
                                            memTemp.Position = 0;
                                            memTempWrt.Flush();
                                            memTempWrt.Dispose();
                                            // FileMode.Create overwrites any file of the same name
                                            // in the Standard dictation folder.
                                            using (FileStream fsTemp = new FileStream(Path.Combine(Globals.strStandardModeDictationPath,
                                                m_strOutFilename), FileMode.Create, FileAccess.Write))
                                            {
                                                memTemp.WriteTo(fsTemp);
                                                fsTemp.Flush();
                                            }
                                            memTemp.Dispose();
                                            memTemp = null;
                                            // A 100 ms pause is made before and after
                                            // EncodeOGGFile runs on the file just written.
                                            Thread.Sleep(Globals.ONE_HUNDRED_MILLISECOND);
                                            EncodeOGGFile(Path.Combine(Globals.strStandardModeDictationPath, m_strOutFilename), 
                                                null, false);
                                            Thread.Sleep(Globals.ONE_HUNDRED_MILLISECOND);
                                            try
                                            {
                                                // -1 marks a file that was not found. The ogg name
                                                // is the wave name with a final ".wav" replaced,
                                                // ignoring case, so "a.WAV" becomes "a.ogg".
                                                Int64 lngFinalSize = -1;
                                                if ((File.Exists(m_strOutFilename.ToString())))
                                                {
                                                    FileInfo fi = new FileInfo(m_strOutFilename.ToString());
                                                    lngFinalSize = fi.Length;
                                                }

                                                string oGGFile = Regex.Replace(m_strOutFilename, @"\.wav$", ".ogg", RegexOptions.IgnoreCase);
                                                Int64 lngOggSize = -1;
                                                if ((File.Exists(oGGFile)))
                                                {
                                                    FileInfo fi = new FileInfo(oGGFile);
                                                    lngOggSize = fi.Length;
                                                }

                                                // Sizes are logged only when the ogg file was found.
                                                if (lngOggSize != -1)
                                                {
                                                    Globals.clsMxLogging.UpdateActivityLog(940306,
                                                        "Final Recording, file := " + m_strOutFilename.ToString() +
                                                        ", FinalSize:=" + lngFinalSize.ToString() +
                                                        ", OggSize:=" + lngOggSize.ToString(), 2,
                                                        (int)Globals.eMxElement.clsRaldeRen);
                                                }

                                                // The ratio uses integer division. For example,
                                                // 1,000,000 / 120,000 gives 8, which is above 7 and
                                                // logs the lost-dictation or silence warning;
                                                // 800,000 / 120,000 gives 6 and logs nothing.
                                                if (lngOggSize == 0)
                                                {
                                                    Globals.clsMxLogging.UpdateActivityLog(940307,
                                                        "Error.  Ogg file is zero length!", 1,
                                                        (int)Globals.eMxElement.clsRaldeRen);
                                                }
                                                else
                                                    if (lngFinalSize == 0)
                                                    {
                                                        Globals.clsMxLogging.UpdateActivityLog(940310,
                                                            "Error.  Wav file is zero length!", 1,
                                                            (int)Globals.eMxElement.clsRaldeRen);
                                                    }
                                                    else
                                                        if ((lngFinalSize > 0) &&
                                                            (lngOggSize > 0))
                                                        {
                                                            Globals.clsMxLogging.UpdateActivityLog(940315,
                                                                "Compression ratio: " +
                                                                (lngFinalSize / lngOggSize).ToString(), 4,
                                                                (int)Globals.eMxElement.clsRaldeRen);
                                                            if ((lngFinalSize / lngOggSize) > 7)
                                                            {
                                                                Globals.clsMxLogging.UpdateActivityLog(940035,
                                                                    "Unexpected compression ratio. " +
                                                                    "Dictation may have been lost or has a lot of silence!",
                                                                    1, (int)Globals.eMxElement.clsRaldeRen);
                                                            }
                                                        }
                                            }
                                            catch
                                            { }
                                        } // >0 len
                                    } // stm !null

                                    // The file writer is closed and disposed, and the raw source
                                    // is released, each set to null. A failure here is logged on
                                    // its own so the outer handler is not reached.
                                    try
                                    {
                                        //close off the wavWriter
                                        if (m_waveWriter != null)
                                        {
                                            m_waveWriter.Close();
                                            m_waveWriter.Dispose();
                                            m_waveWriter = null;
                                        }
                                        if (m_rawSource != null)
                                        {
                                            m_rawSource.Dispose();
                                            m_rawSource = null;
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        Globals.clsMxLogging.UpdateActivityLog(940472,
                                            "Exception closing wave writer",
                                            1, ex, (int)Globals.eMxElement.clsRaldeRen);
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // Any other failure while saving is logged and reported
                                    // through Debug.Fail but not rethrown. The finally block below
                                    // still resets the session.
                                    Globals.clsMxLogging.UpdateActivityLog(940433, "Exception stopping Standard dictation", 1,
                                       ex, (int)Globals.eMxElement.clsRaldeRen);
                                    Debug.Fail("Exception during Stop Standard Dictation" + ex.Message);
                                }

                                #endregion
                            }
                            finally
                            {
                                // Runs whether or not saving succeeded. The state is set to
                                // Stopped, the position goes to 0, Cleanup releases the session
                                // data, and the AGC previous counter goes back to 0, so the next
                                // session's first stop in StopCitrixRecording counts afresh.
                                InDictation = false;
                                DeviceAudioState = Globals.AudioState.Stopped;
                                FinalizeWaveFile();
                                DecodeOGGBufferDone();
                                Position = 0;

                                // This is the preferred place and moment to clean up memory, because while
                                // we are standing here there is no more use for certain data stored away.
                                Cleanup(true, true);

                                // AGC reset.
                                m_dblPrvAGCcounter = 0;
                            }

                            break;
                        }
                    // Every case, and the default, continues to the reset of m_intOrigRecType to
                    // -1. Only a non-final call or a RealTime call outside a dictation returns
                    // before it.
                    default:
                        break;
                }

                // Reset the original rec type to invalid
                m_intOrigRecType = -1;

            }
            catch (Exception ex)
            {
                // The state saved on entry is restored before the failure is logged and rethrown.
                DeviceAudioState = currAudState;
                Globals.clsMxLogging.UpdateActivityLog(940434, "Stop Recording Failed, State restored.", 1,
                  ex, (int)Globals.eMxElement.clsRaldeRen);
                Debug.Fail("Stop Recording Failed: " + ex.Message);
                throw ex;
            }
            finally
            {
                // These timers are stopped on every call, final or not, and whether or not an
                // exception occurred.
                m_tmrRecLevel.Enabled = false;
                m_tmrRecLevel.Stop();

                m_tmrPosition.Enabled = false;
                m_tmrPosition.Stop();

                // The listen data timer is stopped only once no listening session is active,
                // meaning m_blnListenActive was cleared by a final listening stop or was never
                // set.
                if (!m_blnListenActive)
                {
                    if (m_tmrListenData != null)
                    {
                        m_tmrListenData.Stop();
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Method meant to begin the silence feed into the listening stream.
        /// </summary>
        /// <param name="v_strReason"></param>
        public void StartFeedingStream(string v_strReason)
        {
            Globals.clsMxLogging.UpdateActivityLog(940675,
                "Silence feeding started: " + v_strReason, 5, (int)Globals.eMxElement.clsRaldeRen);

            // The stop flag is cleared before a new thread running FeedListeningstreams starts.
            // Each call creates another thread, and StopFeedingStream sets the flag.
            m_blnStopFeed = false;
            m_thrFeedStream = new Thread(new ThreadStart(FeedListeningstreams));
            m_thrFeedStream.Start();
        }

        /// <summary>
        /// Method meant to stop the silence feed into the listening stream
        /// </summary>
        /// <param name="v_strReason"></param>
        public void StopFeedingStream(string v_strReason)
        {
            Globals.clsMxLogging.UpdateActivityLog(940510,
                "Silence feeding stopped: " + v_strReason, 5, (int)Globals.eMxElement.clsRaldeRen);
            // Stopping only sets the flag and drops the thread reference. It does not wait for the
            // thread or end it.
            m_blnStopFeed = true;
            m_thrFeedStream = null;
        }

        /// <summary>
        /// Appends v_intCount blocks of 3200 zero bytes to the command stream. In the 32000 bytes
        /// per second format used elsewhere in this class, each block is 100 ms, so a count of 5
        /// adds 16000 bytes, or 0.5 s. A count of 0 or less writes nothing, and write failures are
        /// logged but not thrown.
        /// </summary>
        public void AddStreamSilence(int v_intCount)
        {
            Globals.clsMxLogging.UpdateActivityLog(940649, "Enter", 5, (int)Globals.eMxElement.clsRaldeRen);
            try
            {
                byte[] tempBytes = new byte[3200];
                for (int i = 0; i < tempBytes.Length; i++)
                {
                    tempBytes[i] = 0;
                }

                for (int i = 0; i < v_intCount; i++)
                {
                    m_memCmdStrm.Write(tempBytes, 0, tempBytes.Length);
                }

            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940646, "Silence buffer issue ", 5, ex,
                    (int)Globals.eMxElement.clsRaldeRen);
            }

            Globals.clsMxLogging.UpdateActivityLog(940648, "Exit", 5, (int)Globals.eMxElement.clsRaldeRen);
        }
    }
}
