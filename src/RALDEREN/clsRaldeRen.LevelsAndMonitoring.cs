/*
 * Sets capture and playback endpoint volumes and the default playback endpoint through Core Audio.
 * It also plays a very quiet pink-noise tone on a separate thread when the input device's friendly
 * name calls for a keep-alive, and runs a timed microphone tuning loop. BeginMonitoring moves the
 * VolumeAggregator peak event from the recorder handler to the tuning handler, forces input gain
 * to 100 and starts two timers. CheckLevel runs every 5 seconds and steps the gain down or up from
 * an averaged RMS list. CheckTuningLength gives a final verdict after 30 seconds. StopMonitoring
 * reverses the handler swap and disposes the timers. The RMS list, the clipping, quiet and good
 * counters, the tuning timers and m_rawSource are shared across these methods and the timer
 * threads.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using NAudio; using NAudio.Wave;
using NAudio.CoreAudioApi;
using System.IO;
using System.Timers;
using NAudio.Wave.SampleProviders;
using System.Windows.Forms;
using System.Threading;
using NAudio.Utils;
using System.Security.Cryptography;

namespace RALDEREN
{
    public partial class clsRaldeRen : IDisposable
    {
        #region Setup in/out levels
        /// <summary>
        /// Takes a 0–100 percentage and applies it as the capture endpoint's master scalar. It uses
        /// the open record device's endpoint, or the system default capture device when no record
        /// device exists. Returns false when a record device exists without an endpoint, in which
        /// case nothing is changed. It also returns false when any step throws.
        /// </summary>
        public bool SetInputLevel(int intInputLevel)
        {
            bool blnReturn = true;

            MMDevice mmcInputDevice = null;

            try
            {
                // Stored before any device work, so CheckTuningLength's "below 40" test sees the
                // last requested level even when applying it fails.
                m_intInputLevel = intInputLevel;
                Globals.clsMxLogging.UpdateActivityLog(940124, "Enter - Level : " + intInputLevel.ToString(), Globals.NORMAL);

                if (m_RecordDevice != null)
                {
                    if (m_RecordDevice.Device != null)
                    {
                        mmcInputDevice = m_RecordDevice.Device;
                    }
                    else
                    {
                        // mmcInputDevice stays null here, so the block below is skipped and only
                        // the false result reports the problem.
                        blnReturn = false;
                    }
                }
                else
                {
                    // Without an opened record device the default capture endpoint is adjusted
                    // instead, so the change can land on a different microphone than the one later
                    // recorded from.
                    mmcInputDevice = WasapiCapture.GetDefaultCaptureDevice();
                }

                if (mmcInputDevice != null)
                {
                    // The float cast matters: 75 becomes 75f / 100 = 0.75, whereas integer
                    // division would give 0. No clamping is done, so a value outside 0–100 reaches
                    // the endpoint as a scalar outside 0–1.
                    mmcInputDevice.AudioEndpointVolume.MasterVolumeLevelScalar = ((float)intInputLevel / 100);

                    // Under Citrix audio the local endpoint is still set, and the level is also
                    // raised through RaiseInputLevel.
                    if (IsCitrixAudio)
                    {
                        RaiseInputLevel(intInputLevel);
                    }
                }
            }
            catch
            {
                // Every failure, including a missing endpoint volume interface, is reported only
                // as false; nothing is logged here.
                return false;
            }

            return blnReturn;
        }

        /// <summary>
        /// Makes the first active render endpoint whose friendly name contains strPlaybackDevice
        /// the default, unless it already is the default communications endpoint. Returns true
        /// whenever a name matches and false when none does or the scan throws. The match is
        /// String.Contains, so it is case-sensitive. An empty string matches the first active
        /// endpoint, and null throws inside the try and yields false.
        /// </summary>
        public bool SetDefaultPlaybackDevice(string strPlaybackDevice)
        {
            bool blnReturn = false;

            #region Create device enumerator
            // A fresh enumerator is built on every call so the endpoint list reflects devices
            // plugged in or removed since the last call.
            if (m_enuDeviceEnumerator == null)
            {
                m_enuDeviceEnumerator = new MMDeviceEnumerator();
            }
            else
            {
                m_enuDeviceEnumerator.Dispose();
                m_enuDeviceEnumerator = new MMDeviceEnumerator();
            }
            #endregion

            MMDevice mmcSpeakerDevice = null;

            // Get the default device as a backup in case we can't get the specified device.
            try
            {
                // The communications-role default is fetched only as a reference ID to compare
                // against; it is not changed by this method unless a different match is found.
                mmcSpeakerDevice =
                    m_enuDeviceEnumerator.GetDefaultAudioEndpoint(
                    DataFlow.Render,
                    Role.Communications);
            }
            catch
            {
                // If the enumerator cannot give a communications default, WasapiOut's default
                // endpoint is used as the reference; if that also fails there is no playback
                // device and the method stops here.
                try
                {
                    mmcSpeakerDevice = WasapiOut.GetDefaultAudioEndpoint();
                }
                catch
                {
                    Globals.clsMxLogging.UpdateActivityLog(
                        940111,
                        "There is no audio playback device available",
                        Global_Constants.ERROR);

                    return false;
                }
            }

            try
            {
                // Endpoints are visited in enumeration order and the first name match ends the
                // method, so with two similarly named devices the earlier one wins.
                foreach (MMDevice mmcDevice in
                    m_enuDeviceEnumerator.EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active))
                {
                    if (mmcDevice.FriendlyName.Contains(strPlaybackDevice))
                    {
                        // IDs are compared rather than names, so a match that is already the
                        // default only logs and returns true without calling
                        // SetDefaultAudioEndPoint.
                        if (mmcSpeakerDevice.ID != mmcDevice.ID)
                        {
                            Globals.clsMxLogging.UpdateActivityLog(
                                940129,
                                "Playback device found, Change device to " + strPlaybackDevice,
                                Globals.NORMAL);

                            // The endpoint's ID string, not its friendly name, is what
                            // SetDefaultAudioEndPoint receives.
                            SetDefaultAudioEndPoint(mmcDevice.ID);

                            return true;
                        }

                        Globals.clsMxLogging.UpdateActivityLog(
                            940134,
                            "Playback device found " + strPlaybackDevice,
                            Globals.NORMAL);

                        return true;
                    }
                }
            }
            catch
            {
                // A failure while enumerating or switching is reported as false; the finally block
                // below still runs.
                return false;
            }
            finally
            {
                // Once the scan has started, the enumerator is released on every exit path,
                // including the early true returns, and the field is nulled so the next call
                // builds a new one.
                if (m_enuDeviceEnumerator != null)
                {
                    m_enuDeviceEnumerator.Dispose();
                    m_enuDeviceEnumerator = null;
                }
            }

            // Reached only when no active endpoint's name contains the requested text; blnReturn
            // is never changed from false.
            return blnReturn;
        }

        /// <summary>
        /// Mutes or unmutes the endpoint of the opened playback device, falling back to the default
        /// render endpoint when none is open. If the playback device exists but has no endpoint,
        /// nothing changes and true is still returned; any exception gives false.
        /// </summary>
        public bool SetSpeakerMute(bool blnMute)
        {
            bool blnReturn = true;

            MMDevice mmcOutdev = null;

            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940436, "Enter", Globals.NORMAL);

                if (m_PlaybackDevice != null)
                {
                    mmcOutdev = m_PlaybackDevice.Device;
                }
                else
                {
                    mmcOutdev = WasapiOut.GetDefaultAudioEndpoint();
                }

                if (mmcOutdev != null)
                {
                    mmcOutdev.AudioEndpointVolume.Mute = blnMute;
                }
            }
            catch
            {
                return false;
            }
            return blnReturn;
        }

        /// <summary>
        /// Uses the same endpoint choice as SetSpeakerMute and applies intSpeakerVol as a
        /// percentage of full scale. Any exception, including one from an out-of-range scalar, is
        /// returned as false.
        /// </summary>
        public bool SetSpeakerVolume(int intSpeakerVol)
        {
            bool blnReturn = true;

            MMDevice mmcOutdev = null;

            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940125, "Enter", Globals.NORMAL);

                if (m_PlaybackDevice != null)
                {
                    mmcOutdev = m_PlaybackDevice.Device;
                }
                else
                {
                    mmcOutdev = WasapiOut.GetDefaultAudioEndpoint();
                }

                if (mmcOutdev != null)
                {
                    // 50 becomes 50f / 100 = 0.5 of full scale; as with input, no clamping is
                    // applied.
                    mmcOutdev.AudioEndpointVolume.MasterVolumeLevelScalar = ((float)intSpeakerVol / 100);
                }
            }
            catch
            {
                return false;
            }
            return blnReturn;
        }

        /// <summary>
        /// Clears both headset flags; BoostLevel keeps its last value and is only replaced by the
        /// next CheckHeadSetProcessing.
        /// </summary>
        public void ResetBoostKeepAlive()
        {
            MicBoost = false;
            KeepMicAlive = false;
        }
        #endregion

        /// <summary>
        /// Replaces the keep-alive player with a new WaveOutEvent bound to the given output device
        /// number. It does not Init or Play it; PlayPinkNoise does both right after this returns.
        /// </summary>
        private void CreatePinkNoisePlayer(int iDevId)
        {
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(
                    940544,
                    "Enter",
                    Globals.DETAIL);

                // Any earlier player is stopped and disposed first so two players never hold the
                // same output at once.
                if (m_pinkNoisePlayer != null)
                {
                    m_pinkNoisePlayer.Stop();
                    m_pinkNoisePlayer.Dispose();
                    m_pinkNoisePlayer = null;
                }

                // 300 ms of desired latency trades responsiveness for fewer buffer underruns; the
                // tone is constant, so delay does not matter.
                this.m_pinkNoisePlayer = new WaveOutEvent()
                {
                    DeviceNumber = iDevId,
                    DesiredLatency = 300
                };
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(
                    940541,
                    "A problem was encountered while creating the pink noise player.",
                    Globals.ERROR,
                    ex);

                // The failure is logged and rethrown wrapped, so PlayPinkNoise's general catch
                // sees it and skips Init/Play.
                throw new RaldeRenException("Exception during creation of the playing interface", ex);
            }
        }

        /// <summary>
        /// Returns whether the player and input devices that are being used are HeadSets
        /// </summary>
        public void CheckHeadSetProcessing(string v_strInputDevice)
        {
            // Every branch below assigns this message, so the final log line always has text.
            // Branches are tested in order and the first substring match wins, so a name
            // containing two of the tested strings takes the earlier branch. All tests are
            // case-sensitive.
            string strLogMessage;

            // The name must not be null: the concatenation here tolerates null, but the first
            // Contains call below would throw, and nothing in this method catches it.
            Globals.clsMxLogging.UpdateActivityLog(940500, "Input Device : " + v_strInputDevice, 2);

            if (v_strInputDevice.Contains("Sennheiser"))
            {
                MicBoost = true;
                BoostLevel = 4.5f;
                KeepMicAlive = true;

                strLogMessage = "Applying a keep alive tone and boost of the microphone gain for the Sennheiser";
            }
            else if (v_strInputDevice.Contains("Dragon"))
            {
                MicBoost = true;
                BoostLevel = 2.2f;
                KeepMicAlive = true;

                strLogMessage = "Applying a keep alive tone and boost of the microphone gain for the microphone";
            }
            else if (v_strInputDevice.Contains("VXi"))
            {
                MicBoost = true;
                BoostLevel = 2.2f;
                KeepMicAlive = true;

                strLogMessage = "Applying a keep alive tone and boost of the microphone gain for the microphone";
            }
            else if (v_strInputDevice.Contains("SpeechWare") || v_strInputDevice.Contains("TableMike"))
            {
                MicBoost = false;
                BoostLevel = 0;
                KeepMicAlive = false;

                strLogMessage = "Not applying a Keep Alive tone or boost to for the SpeechWare device";
            }
            else if (v_strInputDevice.Contains("Gooseneck") || v_strInputDevice.Contains("GN-USB"))
            {
                KeepMicAlive = false;
                MicBoost = true;
                BoostLevel = 4.5f;

                strLogMessage = "Applying a boost but for the gooseneck mike";
            }
            else if (v_strInputDevice.Contains("Plantronics"))
            {
                // Within this brand only the two model substrings get the keep-alive tone; every
                // other model gets the same boost of 3 without it.
                if (v_strInputDevice.Contains("Savi") || v_strInputDevice.Contains("Voyager"))
                {
                    MicBoost = true;
                    BoostLevel = 3;
                    KeepMicAlive = true;

                    strLogMessage = "Applying a Keep Alive tone and boost to the Plantronics device";
                }
                else
                {
                    MicBoost = true;
                    BoostLevel = 3;
                    KeepMicAlive = false;

                    strLogMessage = "Not applying a Keep Alive tone to the Plantronics headset";
                }
            }
            else if (v_strInputDevice.Contains("Jabra"))
            {
                // Keep-alive without boost; BoostLevel is zeroed so an earlier device's boost does
                // not linger.
                MicBoost = false;
                KeepMicAlive = true;

                strLogMessage = "Setting Keep Alive tone for the Jabra";
                BoostLevel = 0;
            }
            else
            {
                // Any unrecognised name resets all three settings, so switching to an unknown
                // device clears a previous headset's profile.
                MicBoost = false;
                BoostLevel = 0;
                KeepMicAlive = false;

                strLogMessage = "Not applying a Keep Alive tone or boost for the selected device";
            }

            Globals.clsMxLogging.UpdateActivityLog(940501, strLogMessage, 2);
        }

        #region Headset Processing
        /// <summary>
        /// Begin processing a pink noise to keep the microphone active in the player
        /// </summary>
        public void StartPinkNoise()
        {
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(
                    940404,
                    "Enter", Globals.NORMAL);

                // If PlayPinkNoise is still inside its startup section, a second start is dropped
                // rather than racing it for the player.
                if (this.m_blnPinkStarting) { return; }

                // m_blnPinkNoise only marks that this method is running: the finally block clears
                // it on every exit, including the early returns inside the try, so it does not
                // record whether the tone is playing.
                if (this.m_blnPinkNoise) { return; }

                this.m_blnPinkNoise = true;

                // Opens the default record device.
                MMDevice mmcInputDevice = null;

                // An empty cached name means no device has been checked yet, or
                // ResetPinkNoiseDevice was called. In that case the default capture device is
                // looked up and its name is cached. Otherwise the cached name is reused, so a
                // change of default microphone is not noticed until the cache is reset.
                if (this.m_strLastDeviceName == "")
                {
                    try
                    {
                        // A failure here means no capture endpoint exists; the method logs and
                        // returns without touching the headset flags.
                        mmcInputDevice = WasapiCapture.GetDefaultCaptureDevice();
                    }
                    catch
                    {
                        Globals.clsMxLogging.UpdateActivityLog(
                            940549,
                            "There is no audio input device available",
                            Globals.ERROR);

                        return;
                    }

                    // The headset profile is applied before KeepMicAlive is read below, because
                    // that flag is set only by CheckHeadSetProcessing.
                    this.CheckHeadSetProcessing(mmcInputDevice.FriendlyName);

                    this.m_strLastDeviceName = mmcInputDevice.FriendlyName;
                }
                else
                {
                    this.CheckHeadSetProcessing(this.m_strLastDeviceName);
                }

                // Only devices whose profile sets KeepMicAlive get a tone thread; boost-only or
                // unknown devices leave any running player alone.
                if (this.KeepMicAlive)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940395, "KeepAlive", Global_Constants.NORMAL);

                    // First start: the tone is set up on a new thread so this call returns without
                    // waiting for device opening.
                    if (this.m_thrPinkNoise == null)
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940396, "Thread Null", Global_Constants.NORMAL);
                        this.m_thrPinkNoise = new Thread(PlayPinkNoise);
                        this.m_thrPinkNoise.Start();
                    }
                    else
                    {
                        // A thread reference already exists, as when StopPinkNoise was not called.
                        // The existing player is stopped, the old thread reference is dropped
                        // without joining it, and a new thread is started. The player object
                        // itself is not disposed here, so the new PlayPinkNoise re-initialises and
                        // reuses it.
                        try
                        {
                            Globals.clsMxLogging.UpdateActivityLog(940397, "Thread Still running", Global_Constants.NORMAL);

                            // If the old thread is still in its startup section, m_blnPinkStarting
                            // is set and the new thread's PlayPinkNoise returns immediately.
                            if (this.m_pinkNoisePlayer != null)
                            {
                                this.m_pinkNoisePlayer.Stop();

                                Thread.Sleep(20);

                                this.m_thrPinkNoise = null;

                                Thread.Sleep(20);

                                this.m_thrPinkNoise = new Thread(PlayPinkNoise);
                                this.m_thrPinkNoise.Start();
                            }
                            else
                            {
                                // With no player yet, only a 50 ms pause separates dropping the
                                // old reference and starting the new thread.
                                this.m_thrPinkNoise = null;

                                Thread.Sleep(50);

                                this.m_thrPinkNoise = new Thread(PlayPinkNoise);
                                this.m_thrPinkNoise.Start();
                            }
                        }
                        catch (ThreadAbortException)
                        {
                        }
                        catch (Exception ex)
                        {
                            Globals.clsMxLogging.UpdateActivityLog(
                                940428,
                                "Exception during keep mic active check",
                                Globals.ERROR,
                                ex);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(
                    940398,
                    "Exception keeping mic active ",
                    Globals.ERROR,
                    ex);
            }
            finally
            {
                // Runs after every path through the method, including the early returns, so a
                // later StartPinkNoise is never blocked by this flag.
                this.m_blnPinkNoise = false;

                Globals.clsMxLogging.UpdateActivityLog(
                    940522,
                    "Exit", Globals.DEBUG);
            }
        }

        /// <summary>
        /// Reset the last used device name to the empty string to ensure that the correct device gets picked up next time.
        /// </summary>
        public void ResetPinkNoiseDevice()
        {
            // StartPinkNoise compares against exactly this empty value to decide whether to query
            // the default capture device again.
            this.m_strLastDeviceName = "";
        }

        /// <summary>
        /// Play pink noise through the microphone drivers to keep the microphone active.
        /// </summary>
        private void PlayPinkNoise()
        {
            Globals.clsMxLogging.UpdateActivityLog(
                940579,
                "Enter",
                Globals.NORMAL);

            try
            {
                // Guards against two threads initialising the shared generator and player at once;
                // the finally block clears the flag even if setup throws.
                if (this.m_blnPinkStarting) { return; }

                this.m_blnPinkStarting = true;

                // Playback segment.
                if (MicBoost)
                {
                    this.m_sigPinkNoise = new SignalGenerator()
                    {
                        Gain = 0.0000004f,
                        Type = SignalGeneratorType.Pink
                    };
                }
                else
                {
                    this.m_sigPinkNoise = new SignalGenerator()
                    {
                        Gain = 0.0000004f,
                        Type = SignalGeneratorType.Pink
                    };
                }

                Globals.clsMxLogging.UpdateActivityLog(
                    940412,
                    "Create Pink Noise Player",
                    Globals.NORMAL);

                // With no player, a device number is obtained, a player is created on it, and then
                // it is initialised and started. An existing player is re-initialised with the new
                // generator on whatever device it was created for.
                if (this.m_pinkNoisePlayer == null)
                {
                    // The output device number is whatever GetMatchingPlaybackDevice returns;
                    // CreatePinkNoisePlayer passes it unchanged to WaveOutEvent.DeviceNumber.
                    int iDevID = this.GetMatchingPlaybackDevice();

                    this.CreatePinkNoisePlayer(iDevID);

                    // The false argument tells NAudio's Init extension not to convert the float
                    // samples to 16-bit, so the generator's 32-bit float output is played as is.
                    this.m_pinkNoisePlayer.Init(this.m_sigPinkNoise, false);

                    this.m_pinkNoisePlayer.Play();
                }
                else
                {
                    // Re-Init on the existing player swaps in the fresh generator that was just
                    // created.
                    this.m_pinkNoisePlayer.Init(this.m_sigPinkNoise, false);

                    this.m_pinkNoisePlayer.Play();
                }
            }
            catch (ThreadAbortException)
            {
                // do nothing.
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(
                    940413,
                    "Exception playing microphone keep alive sound",
                    Globals.ERROR,
                    ex);
            }
            finally
            {
                // Play on WaveOutEvent returns once playback has begun on the player's own thread,
                // so this thread finishes soon after and clears the flag.
                this.m_blnPinkStarting = false;
            }

            Globals.clsMxLogging.UpdateActivityLog(
                940414,
                "Exit",
                Globals.NORMAL);
        }


        /// <summary>
        /// Stop the pink noise player if it was running before.
        /// </summary>
        public void StopPinkNoise()
        {
            Globals.clsMxLogging.UpdateActivityLog(
                940580,
                "Enter",
                Globals.NORMAL);

            // Nothing happens if no tone thread was recorded. The player and generator are
            // released only inside this branch, so a player created without a recorded thread is
            // left running.
            if (this.m_thrPinkNoise != null)
            {
                if (this.m_thrPinkNoise.IsAlive)
                {
                    // sleep until thread is finished - 400 ms max
                    int iTries = 0;

                    // Polls IsAlive at most four times, sleeping ONE_HUNDRED_MILLISECOND each
                    // time, then carries on whether or not the thread has ended.
                    while (this.m_thrPinkNoise.IsAlive)
                    {
                        if (iTries >= 4)
                        {
                            break;
                        }

                        System.Threading.Thread.Sleep(Globals.ONE_HUNDRED_MILLISECOND);

                        iTries++;
                    }
                }

                Globals.clsMxLogging.UpdateActivityLog(
                    940445,
                    "Stop Pink Noise Player",
                    Globals.NORMAL);

                // Stop, Dispose and null together, so the next PlayPinkNoise sees no player and
                // creates a new one on a freshly matched device.
                if (this.m_pinkNoisePlayer != null)
                {
                    this.m_pinkNoisePlayer.Stop();
                    this.m_pinkNoisePlayer.Dispose();
                    this.m_pinkNoisePlayer = null;
                }

                // Clearing the thread reference makes the next StartPinkNoise take its first-start
                // branch instead of the restart branch.
                this.m_sigPinkNoise = null;
                this.m_thrPinkNoise = null;
            }
        }
        #endregion

        #region Tuning Functions
        /// <summary>
        /// Starts a tuning session on the capture device and returns false if any step throws. It
        /// must be followed by StopMonitoring, which undoes the handler swap. Calling it twice
        /// without StopMonitoring subscribes OnTuningMaximumCalculated a second time and leaves the
        /// first pair of timers running unreferenced. The gain change here is not reversed when
        /// tuning ends.
        /// </summary>
        public bool BeginMonitoring(int recordingDevice)
        {
            var audioState = DeviceAudioState;

            Globals.clsMxLogging.UpdateActivityLog(
                940126,
                "Enter",
                Globals.NORMAL);

            try
            {
                // Setup separate output stream for tuning.
                InitializeNewRecording(Globals.DictationType.Tuning, "", false);

                // Start recording
                StartDictation((int)Globals.DictationType.Tuning);

                // The wave-in device is created only if none exists, so an already open device
                // from dictation is reused for tuning.
                if (m_waveIn == null)
                {
                    // Setup device for recording and playback.
                    CreateWaveInDevice();
                }

                // With boost enabled a buffered provider on the capture format is wrapped in a
                // 16-bit volume stage whose Volume is the boost factor; for example, BoostLevel
                // 2.2 would multiply each sample by 2.2.
                if (m_blnBoost)
                {
                    // Set boost parameter if applicable.
                    m_bufferedWaveProvider = new BufferedWaveProvider(m_waveIn.WaveFormat);
                    m_volumeWaveProvider16 = new VolumeWaveProvider16(m_bufferedWaveProvider);
                    m_volumeWaveProvider16.Volume = m_fltBoostLevel;
                }

                // Peak events are redirected from the recorder handler to the tuning handler. The
                // FFT handler is detached so no spectrum processing runs while tuning.
                // StopMonitoring restores both.
                VolumeAggregator.MaximumCalculated -= new EventHandler<MaxSampleEventArgs>(OnRecorderMaximumCalculated);
                VolumeAggregator.MaximumCalculated += new EventHandler<MaxSampleEventArgs>(OnTuningMaximumCalculated);
                VolumeAggregator.FftCalculated -= new EventHandler<FftEventArgs>(OnFFTCalculated);

                // The handle returned here is kept so StopMonitoring can pass it back to
                // StopRecording.
                m_iptWaveInHandle = m_waveIn.StartRecording();

                // Raise the recording slow event.
                if (m_waveIn.blnOpenSlow)
                {
                    RaiseRecordingSlow();
                }

                // Manage timers.
                m_tmrTuningCheck = new System.Timers.Timer();
                m_tmrTuningLength = new System.Timers.Timer();

                // Set level to max before tuning.
                uint iInputLevel = (uint)InputMasterVolume();

                // The pre-tuning level is read and logged only; it is not restored afterwards.
                Globals.clsMxLogging.UpdateActivityLog(
                    940149,
                    "Input Level before tuning: " + iInputLevel.ToString(),
                    Globals.DETAIL);

                // Tuning always starts from full gain and CheckLevel then steps it down. Under
                // Citrix audio the level is raised through RaiseInputLevel instead of the
                // endpoint.
                if (!IsCitrixAudio)
                {
                    if (IsCitrix)
                    {
                        SetInputLevel(100);
                    }
                    else
                    {
                        SetInputLevel(100);
                    }
                }
                else
                {
                    RaiseInputLevel(100);
                }

                // Write data to multiple streams.
                m_tmrTuningCheck.Interval = 5000;
                // System.Timers.Timer raises Elapsed on thread-pool threads, so CheckLevel runs
                // concurrently with capture callbacks and touches the same RMS list and counters.
                m_tmrTuningCheck.Elapsed += new System.Timers.ElapsedEventHandler(CheckLevel);
                m_tmrTuningCheck.Start();

                // clear out your list of values to average before tuning begins
                m_lstRMS = new List<Double>();
                // The RMS list and counters are rebuilt after the check timer has started; this is
                // safe only because the first CheckLevel comes 5 seconds later.
                m_intClippingCount = 0;
                m_intQuietCount = 0;
                m_intGoodCount = 0;

                // force the first pass to check at a slightly lower level than the rest of the check passes
                m_blnTuningFirstPass = true;

                // The 30-second timer bounds the whole session: when it fires, CheckTuningLength
                // stops both timers and issues a final verdict even if CheckLevel never reached a
                // good level.
                m_tmrTuningLength.Interval = 30000;
                m_tmrTuningLength.Elapsed += new System.Timers.ElapsedEventHandler(CheckTuningLength);
                m_tmrTuningLength.Start();

                // State is set to Monitoring only after every step succeeded; on failure it keeps
                // whatever value it had before.
                DeviceAudioState = Globals.AudioState.Monitoring;
            }
            catch (System.Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(
                    940439,
                    "There was a problem tuning the microphone",
                    Globals.ERROR,
                    ex);

                // On failure the timers are stopped and the list dropped, but recording, the
                // handler swap and the forced gain are not undone here.
                if (m_tmrTuningCheck != null)
                {
                    m_tmrTuningCheck.Stop();
                    m_tmrTuningCheck = null;
                }
                if (m_tmrTuningLength != null)
                {
                    m_tmrTuningLength.Stop();
                    m_tmrTuningLength = null;
                }
                if (m_lstRMS != null)
                {
                    m_lstRMS.Clear();
                    m_lstRMS = null;
                }

                // The exception is logged, not rethrown; callers must check the result.
                return false;
            }

            return true;
        }

        /// <summary>
        /// Ends a tuning session: marks the device stopped, stops and detaches both timers, stops
        /// capture, and releases the in-memory WAV writer and stream. It then switches the peak and
        /// FFT handlers back to recording mode. Steps after a failing one are skipped. The finally
        /// block always clears InDictation and returns the recording type to RealTime.
        /// </summary>
        public void StopMonitoring(int recordingDevice)
        {
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(
                    940127,
                    "Enter",
                    Globals.NORMAL);

                // The state changes before any teardown, so code that checks DeviceAudioState
                // treats monitoring as over even while the timers are still being stopped.
                DeviceAudioState = Globals.AudioState.Stopped;

                if (m_tmrTuningCheck != null)
                {
                    m_tmrTuningCheck.Stop();
                    // A newly created delegate still removes the earlier subscription, because
                    // delegates compare equal by target object and method.
                    m_tmrTuningCheck.Elapsed -= new System.Timers.ElapsedEventHandler(CheckLevel);
                    m_tmrTuningCheck.Dispose();
                    m_tmrTuningCheck = null;
                }
                if (m_tmrTuningLength != null)
                {
                    m_tmrTuningLength.Stop();
                    m_tmrTuningLength.Elapsed -= new System.Timers.ElapsedEventHandler(CheckTuningLength);
                    m_tmrTuningLength.Dispose();
                    m_tmrTuningLength = null;
                }
                if (m_waveIn != null)
                {
                    // Uses the handle saved by BeginMonitoring; a device that has disappeared
                    // surfaces here as an MmException.
                    m_waveIn.StopRecording(m_iptWaveInHandle);
                }
                // Flushing before Close lets the WAV writer finish its data before the underlying
                // stream is released.
                if (m_memWriter != null)
                {
                    m_memWriter.Flush();
                    m_memWriter.Close();
                    m_memWriter.Dispose();
                    m_memWriter = null;
                }
                // The memory stream is truncated to zero length and then its reference is dropped;
                // it is not disposed.
                if (m_memWavStream != null)
                {
                    m_memWavStream.SetLength(0);
                    m_memWavStream = null;
                }

                // Mirror of the swap in BeginMonitoring: peak events go back to the recorder
                // handler and FFT events are enabled again.
                VolumeAggregator.MaximumCalculated -= new EventHandler<MaxSampleEventArgs>(OnTuningMaximumCalculated);
                VolumeAggregator.MaximumCalculated += new EventHandler<MaxSampleEventArgs>(OnRecorderMaximumCalculated);

                VolumeAggregator.FftCalculated += new EventHandler<FftEventArgs>(OnFFTCalculated);

                if (m_lstRMS != null)
                {
                    m_lstRMS.Clear();
                    m_lstRMS = null;
                }
            }
            catch (MmException ex)
            {
                // Only a NoDriver result is handled, by a full Cleanup and StopDictation. Any
                // other MmException result is swallowed without logging.
                if (ex.Result == MmResult.NoDriver)
                {
                    Globals.clsMxLogging.UpdateActivityLog(
                            940374,
                            "WaveIn Stopped, Device disconnected..",
                            Globals.DETAIL);

                    DeviceAudioState = Globals.AudioState.Stopped;
                    
                    // The handler swap and the writer release above were skipped by the exception;
                    // this path relies on Cleanup and StopDictation instead.
                    Cleanup(true, true);

                    StopDictation();
                }
            }
            catch (System.Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(
                    940110,
                    "There was an exception while stopping the monitor.",
                    Globals.ERROR,
                    ex);
            }
            finally
            {
                // Runs on every exit, so after this call the object is out of dictation and back
                // to the RealTime recording type even when teardown failed.
                InDictation = false;

                m_CurrRecType = Globals.DictationType.RealTime;
            }
        }

        private void OnMonitoringRecordingStopped(object sender, StoppedEventArgs e)
        {
        }

        private void OnTuningMaximumCalculated(object sender, MaxSampleEventArgs e)
        {
            // The peak magnitude is the larger of the positive peak and the absolute negative
            // peak, scaled by 100 and truncated. For example, MaxSample 0.42 and MinSample −0.6
            // give 0.6 and then 60; samples within ±1 give 0–100.
            m_intTuningVol = (int)(Math.Max(e.MaxSample, Math.Abs(e.MinSample)) * 100);

            RaiseMicLevelChange(m_intTuningVol);
        }

        private void OnMonitoringDataAvailable(object sender, WaveInEventArgs e)
        {
        }

        /// <summary>
        /// Returns how long a silent buffer lasts, or 0 if the buffer contains sound or no writer
        /// or buffer exists. As side effects it counts silent buffers and latches
        /// m_blnSoundDetected when sound appears. The duration is taken from byte length and the
        /// relevant byte rate.
        /// </summary>
        private double CheckSilence(byte[] bytBuffer)
        {
            Globals.clsMxLogging.UpdateActivityLog(
                940213,
                "Enter",
                Globals.DEBUG);

            double dblReturn = 0;

            // Both checks come first because the duration code reads m_memWriter's format and
            // IsSilence reads the buffer length.
            if (m_memWriter == null || bytBuffer == null)
            {
                return 0;
            }

            TimeSpan PlayedBackTime;

            // Handle muLaw encoding which will have been converted to PCM already.
            if (m_memWriter.WaveFormat.Encoding == WaveFormatEncoding.MuLaw && m_blnListenActive)
            {
                // For mu-law output while listening is active, the capture format's byte rate is
                // used and the result halved; m_waveIn must exist on this path.
                PlayedBackTime = TimeSpan.FromSeconds((double)bytBuffer.Length / (double)m_waveIn.WaveFormat.AverageBytesPerSecond / 2);
            }
            else if (m_memWriter.WaveFormat.Encoding == WaveFormatEncoding.MuLaw)
            {
                // The buffer is the 16 kHz 16-bit PCM capture, four times the bytes of 8 kHz muLaw.
                PlayedBackTime = TimeSpan.FromSeconds((double)bytBuffer.Length / (double)m_memWriter.WaveFormat.AverageBytesPerSecond / 4);
            }
            else
            {
                // Plain PCM: bytes divided by the writer's byte rate. For example, 16 kHz 16-bit
                // mono is 32000 bytes per second, so a 16000-byte buffer lasts 0.5 s. In the
                // mu-law branch above, 32000 bytes of capture ÷ 8000 B/s ÷ 4 gives 1 s.
                PlayedBackTime = TimeSpan.FromSeconds((double)bytBuffer.Length / (double)m_memWriter.WaveFormat.AverageBytesPerSecond);
            }

            if (IsSilence(bytBuffer))
            {
                Globals.clsMxLogging.UpdateActivityLog(
                    940215,
                    "Audio clip is silent  ",
                    Globals.DEBUG);

                m_intSilenceCount++;

                // TimeSpan.Milliseconds is the 0–999 millisecond component, not the total: 0.5 s
                // gives 500, 1.25 s gives 250 and exactly 1 s gives 0.
                dblReturn = PlayedBackTime.Milliseconds;
            }
            else
            {
                Globals.clsMxLogging.UpdateActivityLog(
                    940216,
                    "Audio clip has sound ",
                    Globals.DEBUG);

                // The flag is only ever set here, never cleared, so once any buffer has sound it
                // stays true until other code resets it.
                m_blnSoundDetected = true;

                dblReturn = 0;
            }

            Globals.clsMxLogging.UpdateActivityLog(
                940212,
                "Exit",
                Globals.DEBUG);

            return dblReturn;
        }

        /// <summary>
        /// Treats the bytes as 16-bit little-endian samples and reports silence only when every
        /// sample is below −25 dBFS; one louder sample makes the whole buffer non-silent. The
        /// buffer must not be null.
        /// </summary>
        private static bool IsSilence(byte[] audio_buffer)
        {
            var buffer = audio_buffer;

            // An odd trailing byte is ignored. An empty buffer yields an empty array, for which
            // TrueForAll returns true, so it counts as silent.
            var size = buffer.Length / 2;
            double[] dblBuffer = new double[size];
            // WaveBuffer overlays the byte array so ShortBuffer reads the same bytes as shorts
            // without copying.
            WaveBuffer b = new WaveBuffer(buffer);
            short[] Shorts = new short[size];

            for (int i = 0; i < size; i++)
            {
                Shorts[i] = b.ShortBuffer[i];

                // dBFS is 20·log10(|sample| / 32768). A sample of 1000 gives about −30.3 dB
                // (silent), and 2000 gives about −24.3 dB (sound). Zero gives negative infinity,
                // which counts as silent. The cut falls between magnitudes 1842 and 1843.
                dblBuffer[i] = 20 * Math.Log10(Math.Abs(Shorts[i] / 32768f));
            }

            // TrueForAll stops at the first sample that is not silent.
            return (Array.TrueForAll(dblBuffer, DBSilence));
        }

        private static bool DBSilence(double value)
        {
            // The comparison is strict, so a sample at exactly −25 dB counts as sound.
            const sbyte maxlevel = -25;
            return (value < maxlevel);
        }

        /// <summary>
        ///  Resets the monitor memory backing store so that it is empty.
        /// </summary>
        private void ResetMonitor()
        {
            // Rewinds the monitor source and wipes the memory stream that backs it, so a fresh RMS
            // window starts after a gain change. All errors are swallowed. m_rawSource is shared
            // with ResetListeningData, and this method always leaves it null.
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(
                940218,
                "Enter",
                Globals.NORMAL);

                // The wrapper is built over the monitor stream as 16 kHz, 16-bit mono only when
                // missing. An existing wrapper may be the one ResetListeningData built over the
                // listen stream, and it is then rewound instead.
                if (m_rawSource == null)
                {
                    m_rawSource = new RawSourceWaveStream(m_memWavStream, new WaveFormat(16000, 16, 1));
                }

                if (m_rawSource.Position == 0)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940161, "Already at beginning of file", Globals.DETAIL);
                }

                // Unlike ResetListeningData, a position already at 0 is only logged; the stream is
                // still cleared below.
                m_rawSource.SetPosition(0);

                // GetBuffer returns the whole backing array up to its capacity, so the clear
                // zeroes old bytes beyond the current length too. It throws for a stream whose
                // buffer is not exposed, and the empty catch then hides that failure.
                byte[] inData = m_memWavStream.GetBuffer();

                System.Array.Clear(inData, 0, inData.Length);
                m_memWavStream.Position = 0;
                m_memWavStream.SetLength(0);
            }
            catch
            {

            }
            finally
            {
                // Dropping the wrapper every time means the next user of m_rawSource builds one
                // over the stream it needs.
                m_rawSource = null;
            }
        }

        /// <summary>
        /// Elapsed handler for the listen-data timer; every tick empties the listen buffer.
        /// </summary>
        void m_tmrListenData_Elapsed(object sender, ElapsedEventArgs e)
        {
            ResetListeningData();
        }

        /// <summary>
        /// Ensures the listen stream and its 8 kHz WAV writer exist, then empties the stream and
        /// resets m_intListenPosition unless the shared source already reports position 0. All
        /// errors are swallowed, so a failed reset leaves the old data in place without any log.
        /// </summary>
        public void ResetListeningData()
        {
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940330, "Enter", Global_Constants.NORMAL);

                // m_intListenPosition is reset whenever a new stream is created, so it never
                // points past the start of a fresh stream.
                if (m_memLstnStream == null)
                {
                    m_memLstnStream = new MemoryStream();
                    m_intListenPosition = 0;

                }

                if (m_memLstnWriter == null)
                {
                    // The writer starts with 3200 zero bytes, which is 1600 samples or 0.2 s at 8
                    // kHz 16-bit mono (16000 bytes per second).
                    byte[] inData = new byte[3200];

                    for (int k = 0; k < inData.Length; k++)
                    {
                        inData[k] = 0;
                    }

                    // IgnoreDisposeStream keeps disposing the writer from closing m_memLstnStream,
                    // which other code goes on using.
                    m_memLstnWriter = new WaveFileWriter(new IgnoreDisposeStream(m_memLstnStream),
                        new WaveFormat(8000, 16, 1));

                    m_memLstnWriter.Write(inData, 0, inData.Length);
                }

                // When the shared wrapper is null, as after ResetMonitor, it is rebuilt over the
                // listen stream at 8 kHz.
                if (m_rawSource == null)
                {
                    m_rawSource = new RawSourceWaveStream(m_memLstnStream, new WaveFormat(8000, 16, 1));
                }

                // A source already at position 0 is taken to mean nothing has been read, and the
                // method returns without clearing the stream or the listen position.
                if (m_rawSource.Position == 0)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940329, "Already at beginning of file", Global_Constants.NORMAL);
                    return;
                }

                m_rawSource.SetPosition(0);

                // As in ResetMonitor, the whole backing array is zeroed before the length is
                // truncated, so stale audio cannot be read back through GetBuffer.
                byte[] bufData = m_memLstnStream.GetBuffer();

                System.Array.Clear(bufData, 0, bufData.Length);

                m_memLstnStream.Position = 0;
                m_memLstnStream.SetLength(0);

                m_intListenPosition = 0;
            }
            catch
            {

            }
        }

        /// <summary>
        ///  Calculate average RMS every 5 seconds - if too high or low, increase or decrease microphone gain.
        /// </summary>
        private void CheckLevel(object sender, ElapsedEventArgs e)
        {
            // Runs on a timer thread. It averages m_lstRMS after CalcRMS and classifies the result
            // as too loud, too quiet or good. It then steps the input gain, or reports the
            // microphone tuned. The timer is stopped during the pass and restarted for another 5
            // seconds only if no verdict was raised.
            double dblLevel;            
            bool blnAdvance = false;
            double dblActualRMS = 0;
            int intDecrement = 10;   // only used on gain test failures 
            double dblQuietRMS;             // the lowest RMS we will tolerate

            // The quiet limit is 600 while m_blnTuningFirstPass is set and 300 otherwise, so the
            // first pass needs a louder signal to count as good.
            if (m_blnTuningFirstPass)
            {
                dblQuietRMS = 600;  // a little forgiving first pass to better open rms channel
            }
            else
            {
                dblQuietRMS = 300;
            }

            // The timer is stopped first so a slow pass cannot overlap the next tick on another
            // thread.
            if (m_tmrTuningCheck != null)
            {
                m_tmrTuningCheck.Stop();
            }

            CalcRMS();

            if (m_lstRMS != null)
            {
                // The list must be non-empty when it exists, because Average throws on an empty
                // sequence; a null list leaves the average at 0.
                dblActualRMS = m_lstRMS.Average();
            }

            // An average of 0 or below changes no counter, but counters from earlier passes still
            // drive the gain steps below.
            if (dblActualRMS > 0)
            {
                if (dblActualRMS > UPPERRMS)      // if RMS is abnormally high - clipping threshold tested to 2700
                {
                    // logging
                    Globals.clsMxLogging.UpdateActivityLog(
                        940177,
                        "RMS too high: " + String.Format("{0:0.00}", dblActualRMS) + ", Upper RMS: " + UPPERRMS.ToString(),
                        Globals.NORMAL);

                    // try to figure out if it is a small, or large anomaly - decrement faster for large anomalies - can really hurt the RMS average
                    double dblPercent = Math.Abs((100.0 * (dblActualRMS - UPPERRMS) / ((dblActualRMS + UPPERRMS) / 2.0)));

                    Globals.clsMxLogging.UpdateActivityLog(940590, "Percent difference of upper limit := " + String.Format("{0:0.00}", dblPercent) + " AVG Results RMS: " + String.Format("{0:0.00}", dblActualRMS) + " Upper RMS: " + UPPERRMS.ToString(), Global_Constants.NORMAL);

                    m_intClippingCount++;

                    // The step size comes from the gap as a percentage of the mean of the average
                    // and the limit. If the limit were 2700 and the average 3000, that is
                    // 100·300/2850 ≈ 10.5%, so the step is 5; an average of 4000 gives about
                    // 38.8%, so the step is 10.
                    if (dblPercent < 25.0)  // number might need adjustment
                    {
                        intDecrement = 5;
                    }
                    else
                    {
                        intDecrement = 10;
                    }
                }
                else if(dblActualRMS < dblQuietRMS)                    // if RMS is registering too low, below the lower rms threshold
                {
                    // logging
                    Globals.clsMxLogging.UpdateActivityLog(
                        940437,
                        "RMS too low: " + String.Format("{0:0.00}", dblActualRMS) + ", Lower RMS: " + dblQuietRMS.ToString(),
                        Globals.NORMAL);

                    // try to figure out if it is a small, or large anomaly
                    double dblPercent = Math.Abs((100.0 * (dblQuietRMS - dblActualRMS) / ((dblActualRMS + dblQuietRMS) / 2.0)));

                    Globals.clsMxLogging.UpdateActivityLog(940591, "Percent difference of lower limit := " + String.Format("{0:0.00}", dblPercent) + " AVG Results RMS: " + String.Format("{0:0.00}", dblActualRMS) + " Lower RMS: " + dblQuietRMS.ToString(), Global_Constants.NORMAL);

                    m_intQuietCount++;

                    // The same rule applies below the quiet limit. With limit 300, an average of
                    // 250 gives 100·50/275 ≈ 18.2%, so the step is 5; an average of 200 gives 40%,
                    // so the step is 10.
                    if (dblPercent < 25.0)  // number might need adjustment
                    {
                        intDecrement = 5;
                    }
                    else
                    {
                        intDecrement = 10;
                    }
                }
                else    // in the goldilocks zone
                {
                    // The good counter is never reset in this method; one good pass is enough for
                    // the block below to declare success.
                    m_intGoodCount++;

                    Globals.clsMxLogging.UpdateActivityLog(
                        940106,
                        "Good tuning RMS : " + String.Format("{0:0.00}", dblActualRMS) + " between values Upper RMS: " + UPPERRMS.ToString() + " - Lower RMS: " + dblQuietRMS.ToString(),
                        Globals.NORMAL);
                }
            }

            // Clipping is checked before quiet, so if both counters are set, only the decrease
            // runs this pass. Each counter is cleared only when a gain change is actually applied.
            if (m_intClippingCount >= 1)
            {
                try
                {
                    Globals.clsMxLogging.UpdateActivityLog(
                        940178,
                        "Decrease microphone gain, Average RMS: " + dblActualRMS.ToString(),
                        Globals.NORMAL);

                    // Under Citrix audio the current level comes from m_intCitrixInputVol rather
                    // than the endpoint.
                    if (m_blnIsCitrixAudio)
                    {
                        dblLevel = m_intCitrixInputVol;
                    }
                    else
                    {
                        dblLevel = this.InputMasterVolume();
                    }

                    // For example, level 50 with step 10 becomes 40. A result that is not above 0
                    // falls through to the next branch, and a result of 100 or more changes
                    // nothing and keeps the counter set.
                    if (dblLevel - intDecrement > 0 && dblLevel - intDecrement < 100)
                    {
                        if (IsCitrixAudio)
                        {
                            RaiseInputLevel((int)(dblLevel - intDecrement));
                        }
                        else
                        {
                            SetInputLevel((int)(dblLevel - intDecrement));
                        }

                        m_intClippingCount = 0;

                        // After any gain change the monitor buffer and RMS list are emptied so the
                        // next average reflects only audio captured at the new level.
                        ResetMonitor();

                        if (m_lstRMS != null)
                        {
                            m_lstRMS.Clear();
                        }
                    }
                    else if (dblLevel - intDecrement < 5)
                    {
                        // For example, level 10 with step 10 gives 0, which fails the test above,
                        // so the level is set to 5 instead.
                        if (IsCitrixAudio)
                        {
                            RaiseInputLevel(5);
                        }
                        else
                        {
                            SetInputLevel(5);
                        }

                        m_intClippingCount = 0;

                        ResetMonitor();

                        if (m_lstRMS != null)
                        {
                            m_lstRMS.Clear();
                        }
                    }
                }
                catch (System.Exception ex)
                {
                    Globals.clsMxLogging.UpdateActivityLog(
                        940108,
                        "Exception decreasing gain",
                        Globals.ERROR,
                        ex);
                }
            }
            else if (m_intQuietCount >= 1)
            {
                try
                {
                    Globals.clsMxLogging.UpdateActivityLog(
                        940107,
                        "Increase microphone gain, Average RMS: " + dblActualRMS.ToString(),
                        Globals.NORMAL);

                    if (m_blnIsCitrixAudio)
                    {
                        dblLevel = m_intCitrixInputVol;
                    }
                    else
                    {
                        dblLevel = this.InputMasterVolume();
                    }

                    // The upper bound is inclusive: 90 + 10 = 100 is applied directly.
                    if (dblLevel + intDecrement > 0 && dblLevel + intDecrement <= 100)
                    {
                        if (IsCitrixAudio)
                        {
                            RaiseInputLevel((int)(dblLevel + intDecrement));
                        }
                        else
                        {
                            SetInputLevel((int)(dblLevel + intDecrement));
                        }

                        m_intQuietCount = 0;

                        ResetMonitor();

                        if (m_lstRMS != null)
                        {
                            m_lstRMS.Clear();
                        }
                    }
                    else if (dblLevel + intDecrement > 100)
                    {
                        // For example, level 95 with step 10 gives 105, so the level is capped at
                        // 100.
                        if (IsCitrixAudio)
                        {
                            RaiseInputLevel(100);
                        }
                        else
                        {
                            SetInputLevel(100);
                        }

                        m_intQuietCount = 0;

                        ResetMonitor();

                        if (m_lstRMS != null)
                        {
                            m_lstRMS.Clear();
                        }
                    }
                }
                catch (System.Exception ex)
                {
                    Globals.clsMxLogging.UpdateActivityLog(
                        940109,
                        "Exception increasing gain",
                        Globals.ERROR,
                        ex);
                }
            }

            // Success stops the timer, reports GAIN_GOOD and clears StopPressed, so the
            // stop-request block below is skipped in the same pass.
            if (m_intGoodCount >= 1)
            {
                if (m_tmrTuningCheck != null)
                {
                    m_tmrTuningCheck.Stop();
                }

                Globals.clsMxLogging.UpdateActivityLog(
                    940146,
                    "Microphone tuned Average RMS: " + dblActualRMS.ToString(),
                    Globals.DEBUG);

                if (m_lstRMS != null)
                {
                    m_lstRMS.Clear();
                }

                RaiseMicrophoneTuned((int)Microphone_Tuning_Constants.GAIN_GOOD);

                blnAdvance = true;

                StopPressed = false;
            }

            // StopPressed, set by other code, ends tuning at the next pass: GAIN_GOOD if any good
            // pass was counted, otherwise GAIN_FAILURE.
            if (StopPressed)
            {
                if (m_intGoodCount > 0)
                {
                    Globals.clsMxLogging.UpdateActivityLog(
                        940147,
                        "Good RMS for recording, advancing - " + dblActualRMS.ToString(),
                        Globals.NORMAL);

                    RaiseMicrophoneTuned((int)Microphone_Tuning_Constants.GAIN_GOOD);

                    blnAdvance = true;
                }
                else
                {
                    RaiseMicrophoneTuned((int)Microphone_Tuning_Constants.GAIN_FAILURE);

                    blnAdvance = true;
                }
            }

            // The timer is restarted only when no verdict was raised this pass; after a verdict it
            // stays stopped until StopMonitoring disposes it.
            if (m_tmrTuningCheck != null && !blnAdvance)
            {
                m_tmrTuningCheck.Interval = 5000;
                m_tmrTuningCheck.Start();
            }
        }

        /// <summary>
        /// Fires when the 30-second limit expires. It stops both tuning timers, so no further
        /// CheckLevel passes run, and reports one final verdict from the averaged RMS. It does not
        /// change DeviceAudioState or restore the event handlers; StopMonitoring still has to be
        /// called.
        /// </summary>
        private void CheckTuningLength(object sender, ElapsedEventArgs e)
        {
            double dblRMS = 0;

            Globals.clsMxLogging.UpdateActivityLog(
                940185,
                "Enter.",
                Globals.NORMAL);

            double dblLowerBoundary; // the lowest RMS we will tolerate

            // Uses the same 600 or 300 lower limit as CheckLevel, so both methods judge the same
            // pass by the same rule.
            if (m_blnTuningFirstPass)
            {
                dblLowerBoundary = 600;  // a little forgiving first pass to better open rms channel
            }
            else
            {
                dblLowerBoundary = 300;
            }

            try
            {
                // Both timers are stopped before the verdict so CheckLevel cannot raise a second,
                // conflicting tuned event afterwards.
                if (m_tmrTuningLength != null)
                {
                    m_tmrTuningLength.Stop();
                }
                if (m_tmrTuningCheck != null)
                {
                    m_tmrTuningCheck.Stop();
                }

                // count down timer expired ->.
                // Calculate average
                CalcRMS();

                // Both branches call Average. A null list throws NullReferenceException and an
                // empty list throws InvalidOperationException; either is caught below and reported
                // as GAIN_FAILURE.
                if (m_lstRMS != null && m_lstRMS.Count > 0)
                {
                    dblRMS = m_lstRMS.Average();
                }
                else
                {
                    dblRMS = m_lstRMS.Average();
                }

                Globals.clsMxLogging.UpdateActivityLog(
                    940207,
                    "Input RMS : " + dblRMS.ToString(),
                    Globals.NORMAL);

                // Both bounds are exclusive. An average exactly equal to the upper or lower limit
                // matches none of the three checks, so no tuned event is raised at all.
                if (dblRMS < UPPERRMS && dblRMS > dblLowerBoundary)
                {
                    RaiseMicrophoneTuned((int)Microphone_Tuning_Constants.GAIN_GOOD);

                    Globals.clsMxLogging.UpdateActivityLog(
                        940172,
                        "Input device tuned when the time was elapsed.",
                        Globals.NORMAL);
                }

                if (dblRMS > UPPERRMS)
                {
                    Globals.clsMxLogging.UpdateActivityLog(
                        940170,
                        "Tuning did not complete in an adequate time with input levels too high.",
                        Globals.NORMAL);

                    RaiseMicrophoneTuned((int)Microphone_Tuning_Constants.GAIN_TOO_LOUD);

                    // Check input level if too low, set to 40% 
                    if (m_intInputLevel < 40)
                    {
                        // The level is raised to 40 only when the value last passed to
                        // SetInputLevel is below 40. Since tuning starts at 100, this happens only
                        // after CheckLevel has stepped the gain down that far.
                        if (IsCitrixAudio)
                        {
                            RaiseInputLevel(40);
                        }
                        else
                        {
                            SetInputLevel(40);
                        } // else if IsCitrixAudio
                    } // if m_intInputLevel
                }
                else if (dblRMS < dblLowerBoundary)
                {
                    Globals.clsMxLogging.UpdateActivityLog(
                        940171,
                        "Tuning did not complete in an adequate time with input levels too low.",
                        Globals.NORMAL);

                    // Too quiet after the full session: the verdict is raised first, then the gain
                    // is set to full.
                    RaiseMicrophoneTuned((int)Microphone_Tuning_Constants.GAIN_TOO_QUIET);

                    // Maximize level.
                    if (IsCitrixAudio)
                    {
                        RaiseInputLevel(100);
                    }
                    else
                    {
                        SetInputLevel(100);
                    }
                }
            }
            catch (System.Exception ex)
            {
                // Any failure while computing or applying the verdict is logged at normal level
                // and reported to listeners as GAIN_FAILURE, so tuning always ends with an event.
                Globals.clsMxLogging.UpdateActivityLog(
                    940208,
                    "There was an exception during tuning, tuning did not complete - MSG: " + ex.Message.ToString(),
                    Globals.NORMAL);

                RaiseMicrophoneTuned((int)Microphone_Tuning_Constants.GAIN_FAILURE);
            }
        }
        #endregion
    }
}
