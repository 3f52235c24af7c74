/*
 * Handles audio endpoint selection and the start and stop of recording and playback sessions for
 * clsRaldeRen, a partial class whose fields and helpers are shared with its other parts. Device
 * selection resolves a name or a list index to a DeviceItem, often through a short-lived
 * MMDeviceEnumerator. The choice and its list position go into m_RecordDevice/m_PlaybackDevice and
 * m_intInpElementNum/m_intPlayElementNum, which IsInputOpenSlow and CheckChangedDevice later read.
 * Recording setup is two-step: InitializeNewRecording or InitializePlayer records the type, output
 * name and starting state, then BeginRecording, allowed only in listen mode, rebuilds the streams
 * and writers for that type and sets DeviceAudioState to Recording. Many methods log through
 * Globals.clsMxLogging and turn failures into false, -1, null or "Unknown" instead of throwing.
 */
#region MxUsing
using System;
using System.IO;
using Globals;
using NAudio; using NAudio.Wave;
using NAudio.Wave.SampleProviders;
using NAudio.CoreAudioApi;
using NAudio.Utils;
using MXWINDOWSCORE;
using System.Threading;
using System.Timers;
using MXWINDOWSCORE.Interop;
using System.Windows.Forms;
using System.Runtime.CompilerServices;

#endregion
namespace RALDEREN
{
    public partial class clsRaldeRen : IDisposable

    {
        #region MathWave

        #region RemediationMethods

        /// <summary>
        /// Select playback device based on provided name
        /// </summary>
        /// <param name="strDevice">name of device to select</param>
        /// <param name="intDeviceNum">Element number of selected device</param>
        /// <returns></returns>
        DeviceItem SelectPlaybackDevice(string strDevice, out int intDeviceNum)
        {
            // i counts list positions, so the out value is the index of the returned item in
            // m_lstOutputDevices.
            int i = 0;
            try
            {
                foreach (DeviceItem d in m_lstOutputDevices)
                {
                    // A match is the cleaned list name either containing strDevice as given or
                    // equal to strDevice trimmed, and the first match in list order wins. Because
                    // Contains is used, an empty strDevice matches the first device, while a null
                    // one throws into the catch below.
                    if (CleanDeviceName(d.Device.FriendlyName).Contains(strDevice) || CleanDeviceName(d.Device.FriendlyName).Equals(strDevice.Trim()))
                    {
                        intDeviceNum = i;
                        return d;
                    }
                    i++;
                }
            }
            catch { /* unexpected */ }
            // No match, or an exception while walking the list, yields null with index 0. Callers
            // must test the return value, because 0 is also the index of the first device.
            intDeviceNum = 0;
            return null;
        }


        /// <summary>
        /// method to init a input device based on input name
        /// </summary>
        /// <param name="strInputDevice">device name to get</param>
        /// <returns></returns>
        public bool GetInputDevice(string strInputDevice)
        {
            int intDeviceNum = 0;

            // Null or empty names are refused before the current record device is released, so
            // such a call leaves the existing selection in place.
            if (string.IsNullOrEmpty(strInputDevice))
            {
                return false;
            }

            try
            {
                // initialize new device
                if (m_RecordDevice !=null)
                {
                    if (m_RecordDevice.Device != null)
                    {
                        // The previous endpoint's MMDevice is disposed before the new lookup, so
                        // it is released even if nothing new is found.
                        m_RecordDevice.Device.Dispose();
                    }

                    m_RecordDevice = null;
                }

                m_RecordDevice = SelectDefaultRecordDevice(strInputDevice, out intDeviceNum);
                // The index is stored even when no device is found, so m_intInpElementNum then
                // holds whatever out value SelectDefaultRecordDevice produced.
                m_intInpElementNum = intDeviceNum;

                // false here means the name matched nothing, and m_RecordDevice is left null.
                if (m_RecordDevice == null)
                {
                    return false;
                }

                return true;
            }
            catch
            {
                return false;
            }

        }

        /// <summary>
        /// method to init an input device based on element number selected
        /// </summary>
        /// <param name="intSelectedItemIndex">selected combo box element</param>
        /// <returns></returns>
        public bool GetInputDevice(int intSelectedItemIndex)
        {
            try
            {
                // ChangeDefaultInputDevice runs first with the same list index, before any
                // enumerator is created.
                ChangeDefaultInputDevice(intSelectedItemIndex);
                // initialize new device
                if (m_enuDeviceEnumerator == null)
                {
                    m_enuDeviceEnumerator = new NAudio.CoreAudioApi.MMDeviceEnumerator();
                }
                else
                {
                    // An enumerator left from an earlier call is disposed and replaced, so each
                    // lookup works on a new instance that the finally block disposes and clears
                    // again.
                    m_enuDeviceEnumerator.Dispose();
                    m_enuDeviceEnumerator = new NAudio.CoreAudioApi.MMDeviceEnumerator();
                }

                DeviceItem d;
                // The device is fetched by the ID of the list entry. An index outside
                // m_lstInputDevices throws and the method returns false, while the finally block
                // still releases the enumerator.
                MMDevice mwvin = m_enuDeviceEnumerator.GetDevice(m_lstInputDevices[intSelectedItemIndex].Device.ID);

                // Default is true when the chosen ID equals the ID held in m_itmInputDevice. If
                // m_itmInputDevice or its Device is null, the comparison throws and the call
                // returns false. FriendlyName is stored already cleaned, and it is the name
                // CheckChangedDevice inspects.
                d = new DeviceItem()
                {
                    Device = mwvin,
                    Default = (m_itmInputDevice.Device.ID == mwvin.ID),
                    Index = m_lstInputDevices.Count,
                    FriendlyName = CleanDeviceName(mwvin.FriendlyName)
                };

                m_RecordDevice = d;

                // store selection index
                m_intInpElementNum = intSelectedItemIndex;
                return true;
            }
            catch
            {
                return false;
            }
            finally
            {
                // need to be dispose anytime you use enumerator
                if (m_enuDeviceEnumerator != null)
                {
                    m_enuDeviceEnumerator.Dispose();
                    m_enuDeviceEnumerator = null;
                }
            }
        }

        /// <summary>
        /// Endpoint volume callback. Outside tuning it either forwards the device level or, while
        /// recording, forces the device back to the stored m_intInputLevel. During tuning it only
        /// logs.
        /// </summary>
        private void AudioEndpointVolume_OnVolumeNotification(AudioVolumeNotificationData data)
        {
            try
            {
               
                if (this.m_CurrRecType != Globals.DictationType.Tuning)
                {
                       int input;
                       // Version.CompareTo is negative when m_clsLastTuned is below 4.0.1.1. In
                       // that case the device level is passed to RaiseInputLevel and the recording
                       // check below is skipped.
                       if(m_clsLastTuned.CompareTo(new Version("4.0.1.1")) < 0 )
					   {
					        // MasterVolume is a scalar from 0 to 1, so 0.456 becomes 45.6 and
					        // rounds to 46.
					        input = (int)Math.Round(data.MasterVolume * 100f);
                            Globals.clsMxLogging.UpdateActivityLog(940588, "Microphone last tuned version not set or lower than the check version, use the input level of (" + input.ToString() + ")", 3, 4);
                            RaiseInputLevel(input);
                            return;
					   }

                        if (this.DeviceAudioState == Globals.AudioState.Recording)
                    {
                        input = (int)Math.Round(data.MasterVolume * 100f);
                        Globals.clsMxLogging.UpdateActivityLog(940594, "Volume Level notification - " + input.ToString(), 5, 4);
                        // compare stored input level to volume notification, correct if needed
                        if (input != this.m_intInputLevel)
                        {
                            Globals.clsMxLogging.UpdateActivityLog(940528, "Volume Level (" + input.ToString() + ") not equal to stored input level (" + this.m_intInputLevel.ToString() + ") keep stored level.", 3, 4);
                            // Writing m_intInputLevel back undoes the reported change, so the
                            // device returns to the stored level while recording.
                            this.SetInputLevel(this.m_intInputLevel);
                        }

                    }
                }
                else
                {
                    // During tuning the level is only logged and is not corrected.
                    Globals.clsMxLogging.UpdateActivityLog(940235, "Tuning processing volume change - " + (data.MasterVolume * 100).ToString(), 5, 4);
                }

            }
            catch
            { /* most likely our dispose being called, just swallow */ }
        }
        /// <summary>
        /// Gets the GUID of the current recording device
        /// </summary>
        /// <returns></returns>
        public string GetInputDeviceGUID()
        {
            // Returns the default capture device's ID from its second brace group onward, or an
            // empty string on any failure.
            string strGUID = "";
            string strDeviceID = "";
            string strDeviceName = "";

            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940573, "Getting DeviceID from WasapiCapture", 3, 4);

                try
                {
                    // The default capture device is looked up twice, once for its ID and again for
                    // its name. If the first lookup fails, an empty string is returned at once.
                    strDeviceID = WasapiCapture.GetDefaultCaptureDevice().ID;
                }
                catch 
                {
                    Globals.clsMxLogging.UpdateActivityLog(940570, "Exception: Getting Device ID", 3, 4);
                    return "";
                }

                strDeviceName = CleanDeviceName(WasapiCapture.GetDefaultCaptureDevice().FriendlyName);

                string strSearch = strDeviceID;
                // For an ID shaped like {a}.{b}, IndexOf finds the closing brace of the first
                // group and i + 2 lands on the opening brace of the second, giving {b}. If the
                // marker is absent, i is -1 and the substring starts at index 1.
                int i = strSearch.IndexOf("}.{");
                strGUID = strSearch.Substring(i + 2).ToString();

                Globals.clsMxLogging.UpdateActivityLog(940571, "Getting GUID " + strGUID + " for device " + strDeviceName, 3, 4);
            }
            catch 
            {
                Globals.clsMxLogging.UpdateActivityLog(940572, "Exception: Getting Device GUID", 3, 4);
                return "";
            }

            return strGUID;
        }

        /// <summary>
        /// Check if selected input device is opening very slowly
        /// </summary>
        /// <returns></returns>
        public bool IsInputOpenSlow()
        {
            bool blnSlowOpen = false;
            
            Globals.clsMxLogging.UpdateActivityLog(940499, "Enter", 3, 4);

            try
            {
                try
                {
                    // This call only checks that a default capture device exists, and its result
                    // is discarded.
                    WasapiCapture.GetDefaultCaptureDevice();
                }
                catch
                {
                    Globals.clsMxLogging.UpdateActivityLog(940550, "There is no audio input device available", 1, 4);
                    return false;
                }

                // A separate WaveInEvent, opened at 16 kHz 16-bit mono on the selected input
                // number, probes the device without touching m_waveIn.
                WaveInEvent waveInTest = new WaveInEvent();
                waveInTest.WaveFormat = new WaveFormat(16000, 16, 1);
                waveInTest.DeviceNumber = m_intInpElementNum;
                waveInTest.OpenWaveInDevice();
                waveInTest.CloseWaveInDevice();

                // The test instance's blnOpenSlow flag, read after the open and close, decides the
                // result.
                if (waveInTest.blnOpenSlow)
                {
                    blnSlowOpen = true;
                }
                else
                {
                    blnSlowOpen = false;

                    // A fast open clears any slow flag left on m_waveIn. If m_waveIn is null this
                    // throws, and the catch returns false.
                    if (m_waveIn.blnOpenSlow)
                    {
                        m_waveIn.blnOpenSlow = false;
                    }

                }

                waveInTest.Dispose();

            }
            catch 
            {
                // Any failure in the probe is reported as not slow.
                blnSlowOpen = false;
            }

            return blnSlowOpen;

        }

        /// <summary>
        /// Check if device from USB has changed, for the purpose of 
        /// remediation path where we won't likely have to continue to 
        /// remediate.
        /// </summary>
        /// <param name="strDeviceName">Device name from system</param>
        /// <returns></returns>
        public bool CheckChangedDevice(string strDeviceName)
        {
            // mbInDev and mbOutDev record whether strDeviceName falls in the same keyword family
            // as the current input device and the current playback device.
            bool mbInDev = false;
            bool mbOutDev = false;

            // strDeviceName.ToString() runs before any other check, so a null name throws out of
            // this method, which catches nothing.
            Globals.clsMxLogging.UpdateActivityLog(940302, "Checking device change for : " + strDeviceName.ToString(), 3, 4);

           if (m_RecordDevice != null)
            {
                string strInDevice = m_RecordDevice.FriendlyName;

                Globals.clsMxLogging.UpdateActivityLog(940574, "Current input device : " + strInDevice.ToString(), 3, 4);

                // Only the first keyword family found in the current name is compared, in the
                // order tested here. The tests are case-sensitive Contains calls, so any name
                // holding the two-letter keywords counts as that family. A current name with none
                // of the keywords never sets the flag.
                if ((strInDevice.Contains("RM")) || (strInDevice.Contains("DR")))
                { 
                    if ((strDeviceName.Contains("RM")) || (strDeviceName.Contains("DR")))
                    {
                        mbInDev = true;
                    }
                }
                else if (strInDevice.Contains("SpeechMike"))
                {
                    if (strDeviceName.Contains("SpeechMike"))
                    {
                        mbInDev = true;
                    }
                }
                else if (strInDevice.Contains("PowerMic"))
                {
                    if (strDeviceName.Contains("PowerMic"))
                    {
                        mbInDev = true;
                    }
                }
                else if (strInDevice.Contains("Sennheiser"))
                {
                    if (strDeviceName.Contains("Sennheiser"))
                    {
                        mbInDev = true;
                    }
                }
                else if (strInDevice.Contains("Plantronics"))
                {
                    if (strDeviceName.Contains("Plantronics"))
                    {
                        mbInDev = true;
                    }
                }

            }

            if (m_PlaybackDevice != null)
            {
                string strOutDevice = m_PlaybackDevice.FriendlyName;

                Globals.clsMxLogging.UpdateActivityLog(940575, "Current playback device : " + strOutDevice.ToString(), 3, 4);

                // The playback device's name goes through the same keyword families, in the same
                // order, as the input check above.
                if ((strOutDevice.Contains("RM")) || (strOutDevice.Contains("DR")))
                {
                    if ((strDeviceName.Contains("RM")) || (strDeviceName.Contains("DR")))
                    {
                        mbOutDev = true;
                    }
                }
                else if (strOutDevice.Contains("SpeechMike"))
                {
                    if (strDeviceName.Contains("SpeechMike"))
                    {
                        mbOutDev = true;
                    }
                }
                else if (strOutDevice.Contains("PowerMic"))
                {
                    if (strDeviceName.Contains("PowerMic"))
                    {
                        mbOutDev = true;
                    }
                }
                else if (strOutDevice.Contains("Sennheiser"))
                {
                    if (strDeviceName.Contains("Sennheiser"))
                    {
                        mbOutDev = true;
                    }
                }
                else if (strOutDevice.Contains("Plantronics"))
                {
                    if (strDeviceName.Contains("Plantronics"))
                    {
                        mbOutDev = true;
                    }
                }

            }
             
            // An input match takes priority. Recording or monitoring is stopped, the wave-in
            // device is closed and the record device released, and true is returned without acting
            // on the playback side.
            if (mbInDev == true)
            {
                if (this.DeviceAudioState == Globals.AudioState.Recording || this.DeviceAudioState == Globals.AudioState.Monitoring)
                {
                    if (this.DeviceAudioState == Globals.AudioState.Monitoring)
                    {
                        // Whatever StopMonitoring(0) or StopRecording(false) leave behind,
                        // DeviceAudioState is then forced to Stopped.
                        this.StopMonitoring(0);
                    }
                    else
                    {
                        this.StopRecording(false);
                    }

                    this.DeviceAudioState = Globals.AudioState.Stopped;
                }

                if (m_waveIn != null)
                {
                    CloseWaveInDevice();

                }

                if (m_RecordDevice !=null)
                {
                    if (m_RecordDevice.Device != null)
                    {
                        m_RecordDevice.Device.Dispose();
                    }

                    m_RecordDevice = null;
                }
                // Resetting to 0 makes later opens that read this index, such as IsInputOpenSlow,
                // use the first input device until a new selection is made.
                this.m_intInpElementNum = 0;

                return true;
            }
            else
            {
                if (mbOutDev == true)
                {
                    // Only the Playing state is stopped here. Other states are left as they are
                    // before the playback device is released.
                    if (this.DeviceAudioState == Globals.AudioState.Playing)
                    {
                        this.StopPlayback();
                    }

                    if (m_PlaybackDevice !=null)
                    {
                        m_PlaybackDevice.Device.Dispose();
                        m_PlaybackDevice = null;
                    }

                    this.m_intPlayElementNum = 0;

                    return true;
                }

            }

            // false means neither current device shares a keyword family with strDeviceName, or no
            // device is selected.
            return false;

        }

        /// <summary>
        /// Releases the selected input device, sets the input index back to 0 and closes the
        /// wave-in device. This is the same teardown CheckChangedDevice does on an input match,
        /// except recording or monitoring is not stopped first.
        /// </summary>
        public void ResetInputDevice()
        {
            if (m_RecordDevice != null)
            {
                if (m_RecordDevice.Device != null)
                {
                    m_RecordDevice.Device.Dispose();
                }

                m_RecordDevice = null;
            }
            m_intInpElementNum = 0;

            CloseWaveInDevice();
        }
        #endregion

        #region InternalMethods

        /// <summary>
        /// method to select playback device by device name
        /// </summary>
        /// <param name="strPlaybackDevice">device name for playback</param>
        /// <returns></returns>
        public bool GetPlaybackDevice(string strPlaybackDevice)
        {
            int intDeviceNum = 0;

            Globals.clsMxLogging.UpdateActivityLog(940120, "Enter " , 4, 4);

            // Null or empty names are refused. An empty name would otherwise match the first
            // device through Contains.
            if (string.IsNullOrEmpty(strPlaybackDevice))
            {
                return false;
            }

            try
            {
                // SelectPlaybackDevice does not throw, so true only means the lookup ran. When
                // nothing matches, m_PlaybackDevice becomes null and the index 0.
                m_PlaybackDevice = SelectPlaybackDevice(strPlaybackDevice, out intDeviceNum);
                m_intPlayElementNum = intDeviceNum;

                return true;
            }
            catch
            {
                return false;
            }


        }

        /// <summary>
        /// method to select playback device from list
        /// </summary>
        /// <param name="intSelectedItemIndex">selected device element in listing</param>
        /// <returns></returns>
        public bool GetPlaybackDevice(int intSelectedItemIndex)
        {
            // Same lookup as the int overload of GetInputDevice, but over m_lstOutputDevices and
            // m_itmOutputDevice, and without a call to ChangeDefaultInputDevice.
            try
            {
                if (m_enuDeviceEnumerator == null)
                {
                    m_enuDeviceEnumerator = new NAudio.CoreAudioApi.MMDeviceEnumerator();
                }
                else
                {
                    m_enuDeviceEnumerator.Dispose();
                    m_enuDeviceEnumerator = new NAudio.CoreAudioApi.MMDeviceEnumerator();
                }
                DeviceItem d;
                // An index outside m_lstOutputDevices throws, so the method returns false and
                // leaves m_PlaybackDevice and m_intPlayElementNum unchanged.
                MMDevice wvoutdev = m_enuDeviceEnumerator.GetDevice(m_lstOutputDevices[intSelectedItemIndex].Device.ID);
                d = new DeviceItem { Device = wvoutdev, Default = (m_itmOutputDevice.Device.ID == wvoutdev.ID), Index = m_lstInputDevices.Count, FriendlyName = CleanDeviceName(wvoutdev.FriendlyName) };


                m_PlaybackDevice = d;
                m_intPlayElementNum = intSelectedItemIndex;

                return true;
            }
            catch
            {
                return false;
            }
            finally
            {
                // The enumerator is disposed and cleared on every path, so each call starts with a
                // new instance.
                if (m_enuDeviceEnumerator != null)
                {
                    m_enuDeviceEnumerator.Dispose();
                    m_enuDeviceEnumerator = null;
                }
            }
        }

        /// <summary>
        /// Method to get the output device that matches the input device
        /// </summary>
        /// <remarks>
        /// This method works in most cases, but if the are duplicate output or input devices 
        /// attached to the machine, it might fail since they can be the duplicate device 
        /// </remarks>
        public int GetMatchingPlaybackDevice()
        {
            try
            {
                if (m_enuDeviceEnumerator == null)
                {
                    m_enuDeviceEnumerator = new MMDeviceEnumerator();
                }
                else
                {
                    m_enuDeviceEnumerator.Dispose();
                    m_enuDeviceEnumerator = new MMDeviceEnumerator();
                }

                MMDevice wvinDevice = null;

                Globals.clsMxLogging.UpdateActivityLog(940556, "Enter", 4, 4);
                try
                {
                    // The console-role default capture endpoint is tried first. If that throws,
                    // WasapiCapture's default capture device is tried before the method gives up
                    // with -1.
                    wvinDevice = m_enuDeviceEnumerator.GetDefaultAudioEndpoint(DataFlow.Capture, Role.Console);
                }
                catch   // No audio input device
                {
                    try
                    {
                        wvinDevice = WasapiCapture.GetDefaultCaptureDevice();
                    }
                    catch   // No audio input device
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940553, "There is no audio input device available", 1, 4);
                        return -1;
                    }
                }

                // The search runs over waveOut device numbers 0 to DeviceCount - 1, so the value
                // returned is the waveOut number n.
                int waveOutDevices = WaveOut.DeviceCount;

                for (int n = 0; n < waveOutDevices; n++)
                {
                    WaveOutCapabilities deviceInfo = WaveOut.GetCapabilities(n);
                    // The first waveOut device, in number order, whose cleaned product name
                    // appears inside the cleaned input name is returned. The WinMM capabilities
                    // structure limits product names to 31 characters, and a containment test
                    // still matches a shortened name.
                    if (CleanDeviceNameForSaving(wvinDevice.FriendlyName).Contains(CleanDeviceNameForSaving(deviceInfo.ProductName)))
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940557, "Matching Output device found: " + wvinDevice.FriendlyName, 4, 4);
                        return n;

                    }
                }

                // -1 means no waveOut product name was found in the input name. It is also
                // returned on any exception.
                return -1;

            }
            catch
            {
                return -1;

            }
            finally
            {
                if (m_enuDeviceEnumerator != null)
                {
                    m_enuDeviceEnumerator.Dispose();
                    m_enuDeviceEnumerator = null;
                }
            }

        }



        /// <summary>
        /// method to get device name
        /// </summary>
        /// <returns>current device name</returns>
        public string GetPlaybackDevice()
        {
            try
            {
                // return the device name set above
                if (this.m_PlaybackDevice != null)
                {
                    // The stored FriendlyName is cleaned again before it is returned.
                    return CleanDeviceName(this.m_PlaybackDevice.FriendlyName);
                }

                // if there is no device selected, return default
                // this might not be correct - but it used to work anyway and we might be looking at something wrong
                // it would be better to throw an error here
                return CleanDeviceName(WasapiOut.GetDefaultAudioEndpoint().FriendlyName);
            }

            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940099, "There is no audio output device " + ex.Message, 3, 4);
                // "Unknown" is returned when neither a selected device nor a default output
                // endpoint can be read.
                return "Unknown";
            }

        }

        /// <summary>
        /// method to return full device name
        /// </summary>
        /// <returns></returns>
        public string GetFullPlaybackDevice()
        {
            try
            {
                // return the device name set
                if (this.m_PlaybackDevice != null)
                {
                    // Same fallback order as GetPlaybackDevice(), but the name goes through
                    // CleanFullDeviceName instead of CleanDeviceName.
                    return CleanFullDeviceName(this.m_PlaybackDevice.FriendlyName);
                }

                // if there is no device selected, return default
                // this might not be correct - but it used to work anyway and we might be looking at something wrong
                // it would be better to throw an error here
                return CleanFullDeviceName(WasapiOut.GetDefaultAudioEndpoint().FriendlyName);
            }

            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940368, "There is no audio output device " + ex.Message, 3, 4);
                return "Unknown";
            }

        }

        /// <summary>
        /// method to get current output element
        /// </summary>
        /// <returns></returns>
        public int GetSelectedPlaybackDeviceIndex()
        {
            try
            {
                if (this.m_PlaybackDevice != null)
                {
                    int deviceIndex;
                    // The index is recomputed by looking up the stored name in m_lstOutputDevices
                    // again, so it follows the device if the list order has changed. If the name
                    // is no longer found, the out value 0 is what gets stored.
                    SelectPlaybackDevice(this.m_PlaybackDevice.FriendlyName, out deviceIndex);
                    m_intPlayElementNum = deviceIndex;
                    return m_intPlayElementNum;
                }
                return 0; // first device
            }

            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940327, "There is no audio output device " + ex.Message, 3, 4);
                return 0;
            }

        }
        #endregion

        #region RecordMethods
        /// <summary>
        /// Converts the recorded buffer into float samples and feeds each one to VolumeAggregator.
        /// The buffer is read as 16-bit little-endian PCM.
        /// </summary>
        public void GetRecordingLevel(WaveInEventArgs e)
        {
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940056, "Enter", 6, 4);
                for (int index = 0; index < e.BytesRecorded; index += 2)
                {
                    // Each byte pair is a little-endian signed 16-bit sample. Bytes 0x00, 0x40
                    // give 0x4000 = 16384, and dividing by 32768 gives 0.5, so samples fall
                    // between -1 and just under 1.
                    var sample = (short)((e.Buffer[index + 1] << 8) | e.Buffer[index + 0]);
                    var sample32 = sample / 32768f;
                    VolumeAggregator.Add(sample32);
                }
                
            }
            catch (Exception ex)
            {
                // Errors are logged and raised through RaiseErrorCondition instead of being thrown
                // to the caller.
                Globals.clsMxLogging.UpdateActivityLog(940057, "Exception while checking record level", 1, ex, 4);
                RaldeRenException aex = new RaldeRenException("Exception during record level check", ex);
                RaiseErrorCondition(aex);
            }
        }

        /// <summary>
        /// method to get the stream of the last local shortcut
        /// </summary>
        /// <returns></returns>
        public MemoryStream GetLastShortcutStream()
        {
            // The field itself is returned, so the caller holds the same stream object this class
            // holds until the field is reassigned.
            return m_memLastLocalShortcut;
        }
        #endregion



        #endregion

        #region Initializations

        /// <summary>
        /// Resets all listening vars to create a clean environment
        /// </summary>
        public bool InitializeNewRecording(Globals.DictationType recType, string strOutFileName, bool blnReload = false)
        {
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940001, "Enter", 2, 4);

                // Reloading is set before the state check, so even a refused call changes it.
                this.Reloading = blnReload;

                // Starting again while recording, or while a start is pending, is refused with
                // false rather than an exception. Any other failure is wrapped in RaldeRenException
                // and thrown.
                if (this.DeviceAudioState == Globals.AudioState.Recording || this.DeviceAudioState == Globals.AudioState.RequestedStart)
                {
                    throw new RaldeRenStateException("Invalid state, already in record");
                }

                // -1 marks that no dictation type has been recorded yet, and the first call stores
                // its type as the original.
                if (m_intOrigRecType == -1)
                {
                    m_intOrigRecType = (int)recType;
                }
                else if ((m_blnIsCitrixAudio == true) && (m_intOrigRecType != (int)recType) && (InDictation == true))
                {
                    // if started as one RT type and changing, start new if in a dictation already.  This is to address
                    // Citrix Virtual Audio drivers returning on stop sometimes during a dictation.
                    Globals.clsMxLogging.UpdateActivityLog(940589, "Citrix virtual audio recording types do not match, clear previous dictation information", 2, 4);
                    Globals.clsMxLogging.UpdateActivityLog(940589, "***** Recording type " + recType.ToString() + " Original Type " + ((Globals.DictationType)m_intOrigRecType).ToString() + " *****", 2, 4);
                    // InDictation and the state are cleared first, then the wave file and OGG
                    // buffer are finished off. The new type then becomes the original, so a
                    // following call with the same type does not repeat this reset.
                    InDictation = false;
                    this.DeviceAudioState = Globals.AudioState.Stopped;
                    this.FinalizeWaveFile();
                    this.DecodeOGGBufferDone();
                    m_intOrigRecType = (int)recType;

                }

                m_CurrRecType = recType;

                if (recType != Globals.DictationType.Expert)
                {
                    // Only Expert keeps the current m_blnUseOPUS value; every other type turns it
                    // off.
                    m_blnUseOPUS = false;
                }

                // The output name is replaced only when no dictation is running or listen mode is
                // active, so a dictation keeps its first file name across calls.
                if (!InDictation || m_blnListenActive)
                {
                    m_strOutFilename = strOutFileName;
                }

                if (Reloading)
                {
                    if (m_memWavStream == null)
                    {
                        m_memWavStream = new MemoryStream();
                    }
                    else
                    {
                        //memory stream exists already - erase old content from memory
                        if (m_memWavStream.Length > 0)
                        {
                            // GetBuffer returns the whole backing array, including spare capacity
                            // past Length. Clearing it wipes the old audio before the stream is
                            // dropped.
                            byte[] buffer = m_memWavStream.GetBuffer();
                            Array.Clear(buffer, 0, buffer.Length);
                        }

                        m_memWavStream.SetLength(0);
                        m_memWavStream = null;
                        m_memWavStream = new MemoryStream();
                        // m_intCurPosition is reset only when an existing stream is replaced; a
                        // newly created stream leaves it as it was.
                        m_intCurPosition = 0;
                    }

                    // When IsCitrixAudio is set, the reload is skipped and the new stream stays
                    // empty.
                    if (!this.IsCitrixAudio)
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940191, "Reloading file - " + strOutFileName, 3, 4);
                        ReloadFile(strOutFileName);
                    }
                }

                // A Listening state is kept and copied to m_stPrevious, which InitializePlayer
                // reads. Every other state becomes Idle, and m_stPrevious keeps its older value.
                if (this.DeviceAudioState == Globals.AudioState.Listening)
                {
                    this.m_stPrevious = this.DeviceAudioState;
                }
                else
                {
                    this.DeviceAudioState = Globals.AudioState.Idle;
                }
                
            }
            catch (RaldeRenStateException ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940047, ex.Message??"", 3, 4);
                return false;
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940025, "There was a problem during initialization", 1, ex, 4);
                RaldeRenException aex = new RaldeRenException("Exception during initialization", ex);
                throw aex;
            }

            return true;
        }

        /// <summary>
        /// Resets all listening vars to create a clean environment
        /// </summary>
        public bool InitializePlayer(string strOutFileName)
        {
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940254, "Enter", 2, 4);

                // The same recording states refuse the player, and the catch below turns the
                // refusal into false.
                if (this.DeviceAudioState == Globals.AudioState.Recording || this.DeviceAudioState == Globals.AudioState.RequestedStart)
                {
                    throw new RaldeRenStateException("Invalid state, already in record");
                }

                if (m_intOrigRecType == -1)
                {
                    // Player becomes the original type only if no type was recorded before; an
                    // earlier type is kept.
                    m_intOrigRecType = (int)Globals.DictationType.Player;
                }

                m_CurrRecType = Globals.DictationType.Player;

                // Unlike InitializeNewRecording, listen mode does not let the output name change
                // during a dictation.
                if (!InDictation)
                {
                    m_strOutFilename = strOutFileName;
                }

                // Variable playback is switched on for every player session and is not switched
                // off in this method.
                m_blnVariablePlayback = true;

                // restore listening mode state if active, which would have been stored in state during InitializeNewRecording
                // if not, set idle, getting ready to record
                if (m_stPrevious == Globals.AudioState.Listening)
                {
                    this.DeviceAudioState = Globals.AudioState.Listening;
                }
                else
                {
                    this.DeviceAudioState = Globals.AudioState.Idle;
                }

            }
            catch (RaldeRenStateException ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940255, ex.Message ?? "", 3, 4);
                return false;
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940256, "There was a problem during initialization", 1, ex, 4);
                RaldeRenException aex = new RaldeRenException("Exception during initialization", ex);
                throw aex;
            }

            return true;
        }

        public bool ClosePlayer()
        {

            // The entry state is saved so that an unexpected exception can restore it before being
            // rethrown.
            Globals.AudioState asOriginal = this.DeviceAudioState;

            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940419, "Enter", 2, 4);

                try
                {
                    // While winding, m_intWindDir picks the action: 1 stops the rewind and 2 stops
                    // the fast-forward, each leaving the state Stopped, and any other value leaves
                    // it Winding. The early return skips closing wave-out and the stream cleanup,
                    // though the finally block still stops the timers.
                    if (this.DeviceAudioState == Globals.AudioState.Winding)
                    {
                        switch (m_intWindDir)
                        {
                            case 1:
                                this.StopRewind();
                                this.DeviceAudioState = Globals.AudioState.Stopped;
                                break;
                            case 2:
                                this.StopFastForward();
                                this.DeviceAudioState = Globals.AudioState.Stopped;
                                break;
                        }

                        return true;
                    }
                    else if (this.DeviceAudioState == Globals.AudioState.Playing)
                    {
                        
                        this.StopPlaying();
                    }

                    CloseWaveOut();

                    if (m_memWavStream != null)
                    {

                        // m_memWavStream is emptied and dropped only when it holds data; an empty
                        // stream stays assigned.
                        if (m_memWavStream.Length > 0)
                        {
                            m_memWavStream.SetLength(0);
                            m_memWavStream = null;
                        }                        
                    }

                    if (m_memWriter != null)
                    {
                        // m_memWriter is flushed, closed, disposed and cleared. The Standard and
                        // Express setups in BeginRecording test it for null, so they then create a
                        // new one.
                        m_memWriter.Flush();

                        m_memWriter.Close();

                        m_memWriter.Dispose();
                        m_memWriter = null;
                    }
                }
                catch (MmException ex)
                {
                    // A device lost with NoDriver is treated as stopped and wave-out is closed
                    // again. Any other MmException is swallowed, and the method still returns
                    // true.
                    if (ex.Result == MmResult.NoDriver)
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940420, "WaveIn Stopped, Device disconnected..", 3, 4);
                        this.DeviceAudioState = Globals.AudioState.Stopped;
                        CloseWaveOut();
                    }
                }
                
                catch (RaldeRenStateException ex)
                {
                    // A state exception whose message contains "Stopped" counts as success once
                    // wave-out is closed; any other returns false. Both returns still run the
                    // finally block.
                    if (ex.Message.Contains("Stopped"))
                    {
                        CloseWaveOut();
                        return true;
                    }
                    Globals.clsMxLogging.UpdateActivityLog(940423, ex.Message ?? "", 3, 4);
                    return false;
                }


            }
            catch (Exception ex)
            {
                this.DeviceAudioState = asOriginal;
                Globals.clsMxLogging.UpdateActivityLog(940421, "Stop Recording Failed, State restored.", 1, ex, 4);
                // rethrow the exception, Orchestrator will handle.
                throw ex;
            }
            finally
            {
                // Both timers are stopped on every exit, including the early winding return and
                // rethrown exceptions.
                m_tmrRecLevel.Enabled = false;
                m_tmrRecLevel.Stop();

                m_tmrPosition.Enabled = false;
                m_tmrPosition.Stop();
            }
            // This exit log is reached only on the normal path, not on the early returns above.
            Globals.clsMxLogging.UpdateActivityLog(940422, "Exit", 2, 4);
            return true;
        }
        /// <summary>
        /// Async beginning of recording process
        /// </summary>
        /// <remarks>
        /// The method handles the inizialization for recording.
        /// </remarks>
        public bool BeginRecording(Globals.DictationType recType, string strOutFileName, bool blnReload = false)
        {
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940028, "Enter", 2, 4);                

                // Reloading is stored before the listen-mode check, as in InitializeNewRecording.
                this.Reloading = blnReload;

                // Can only begin recording if in listen mode BEFORE recording requested, any other type is the intended recording
                if (m_blnListenActive != true)
                {
                    // Outside listen mode the call is refused and returns false through the
                    // state-exception catch.
                    throw new RaldeRenStateException("Invalid state, must be in Listen mode first");
                }

                if (m_intOrigRecType == -1)
                {
                    // An original type that was never recorded defaults to Shortcut here.
                    m_intOrigRecType = (int)Globals.DictationType.Shortcut;
                }

                ResetListeningData();

                try
                {
                    // Each existing buffer (OGG, u-law, WAV) has its whole backing array zeroed
                    // and is replaced with an empty stream. A null buffer stays null here and is
                    // created by the branch that needs it. A failure during this clearing is only
                    // logged, and setup continues.
                    if (m_memOGGStream != null)
                    {
                         if (m_memOGGStream.Length > 0)
                        {
                            byte[] buffer = m_memOGGStream.GetBuffer();
                            Array.Clear(buffer, 0, buffer.Length);
                        }

                        m_memOGGStream.SetLength(0);
                        m_memOGGStream = null;

                        m_memOGGStream = new MemoryStream();
                        m_intCurPosition = 0;
                    }

                    if (m_memULawStream != null)
                    {
                        if (m_memULawStream.Length > 0)
                        {
                            byte[] buffer = m_memULawStream.GetBuffer();
                            Array.Clear(buffer, 0, buffer.Length);
                        }

                        m_memULawStream.SetLength(0);
                        m_memULawStream = null;

                        m_memULawStream = new MemoryStream();
                        m_intCurPosition = 0;
                    }

                    if (m_memWavStream != null)
                    {
                        //memory stream exists already - erase old content from memory
                        if (m_memWavStream.Length > 0)
                        {
                            byte[] buffer = m_memWavStream.GetBuffer();
                            Array.Clear(buffer, 0, buffer.Length);
                        }

                        m_memWavStream.SetLength(0);
                        m_memWavStream = null;

                        m_memWavStream = new MemoryStream();
                        m_intCurPosition = 0;
                    }
                }
                catch (Exception ex)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940359, "There was a problem clearing the buffers: " + ex.Message, 2, 4);
                }

                // The position counter is reset whether or not any stream was replaced.
                m_intCurPosition = 0;

                //-- initialize dictaphone style (MathWave)
                if (recType == Globals.DictationType.Standard)
                {
                    // Together the two branches replace the output name unless a dictation is
                    // running outside listen mode.
                    if (!InDictation && !m_blnListenActive)
                    {
                        m_strOutFilename = strOutFileName;
                    }
                    else if (m_blnListenActive)
                    {
                        m_strOutFilename = strOutFileName;
                    }

                    // An existing position timer is restarted. A new one gets
                    // PositionChangeFrequency as its interval and AutoReset off, so each Start
                    // produces one Elapsed call to tmrPosition_Elapsed.
                    if (m_tmrPosition != null)
                    {
                        m_tmrPosition.Enabled = true;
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

                    // Silence and sound-detection tracking starts from zero for each Standard
                    // recording.
                    m_intSilenceCount = 0;
                    m_dblTotalMilliseconds = 0;
                    m_blnSoundDetected = false;
                    m_blnStartofBuffer = false;

                    // On reload, ReloadFile runs only after m_memWavStream is known to exist.
                    if (Reloading)
                    {
                        if (m_memWavStream == null)
                        {
                            m_memWavStream = new MemoryStream();
                        }
                        
                        Globals.clsMxLogging.UpdateActivityLog(940321, "Reloading file - " + strOutFileName, 3, 4);
                        ReloadFile(strOutFileName);
                    }

                    

                    // The writers and the raw source are built only when no file writer exists
                    // yet; a running writer is reused. Both writers and the raw source take
                    // m_waveIn.WaveFormat, so m_waveIn must already be set.
                    if (m_waveWriter == null)
                    {
                        if (m_memWavStream == null)
                        {
                            m_memWavStream = new MemoryStream();
                            m_intCurPosition = 0;
                        }

                        if (m_memWriter == null)
                        {
                            // IgnoreDisposeStream keeps m_memWavStream open when this writer is
                            // disposed, so the audio stays available in memory.
                            m_memWriter = new WaveFileWriter(new IgnoreDisposeStream(m_memWavStream), m_waveIn.WaveFormat);
                         }
                        // The file is written under Globals.strStandardModeDictationPath with the
                        // current output name.
                        m_waveWriter = new WaveFileWriter(Path.Combine(Globals.strStandardModeDictationPath, m_strOutFilename), m_waveIn.WaveFormat);

                        if (m_rawSource == null)
                        {
                            // The raw source is created over m_memWavStream, the same stream the
                            // memory writer fills.
                            m_rawSource = new RawSourceWaveStream(m_memWavStream, m_waveIn.WaveFormat);
                        }

                        if (Reloading)
                        {
                            // reset start of raw source to ensure complete file saved
                            m_rawSource.SetPosition(0);

                            // need to write reloaded file to wav write to avoid using full file to re-save in memory
                            m_waveWriter.Write(m_memWavStream.ToArray(), 0, (int)m_memWavStream.Length); 
                            m_waveWriter.Flush();
                    
                            //shift source pointer back to end of copied file
                            m_rawSource.SetPosition(m_rawSource.Length);            
                        }                        
                    }

                    //***** Prepare memory streams for masking insert from the point indicated and copy remaining from insert point for later restoration
                    if ((m_lngPosition >= 0 && m_rawSource != null) && (InsertMode))
                    {
                        // Insert mode splits the recorded audio at m_lngPosition. The tail after
                        // that point moves to m_memRemnantStream through m_memRemWriter,
                        // m_memWavStream is cut back to the split point, and m_lngInsPos stores
                        // that point.
                        byte[] insBytes = new byte[m_memWavStream.Length];
                        m_lngInsPos = m_lngPosition;

                        byte[] buffer;

                        //-- set to full buffer from current to end minus position at beginning of 'data' chunk
                        if (m_memWavStream.Position == 0)
                        {
                            // With the stream at 0, the tail is everything from byte 64 onward.
                            // For a 1064-byte stream the buffer holds 1000 bytes and copying
                            // starts at 64.
                            buffer = new byte[m_memWavStream.Length - 64];
                            //-- start copying after the 'data' chunk position
                            m_memWavStream.Position = 64;
                        }
                        else if (m_memWavStream.Position == m_memWavStream.Length)
                        {
                            // With the stream already at its end there is no tail; the buffer is
                            // empty and nothing is split.
                            buffer = new byte[0];
                        }
                        else
                        {
                            // Otherwise the tail starts at m_lngPosition, and the stream is first
                            // moved there if it is elsewhere. For a 1064-byte stream with
                            // m_lngPosition 500, the buffer holds 564 bytes, bytes 500 to 1063 are
                            // copied, and the stream is cut to 500 bytes.
                            if (m_lngPosition == m_memWavStream.Position)
                            {
                                buffer = new byte[m_memWavStream.Length - m_lngPosition];
                            }
                            else
                            {
                                buffer = new byte[m_memWavStream.Length - m_lngInsPos];
                                m_memWavStream.Position = m_lngInsPos;
                            }
                        }


                        if (buffer.Length > 0)
                        {
                            //--copy the remaining from the inset point
                            insBytes = m_memWavStream.ToArray();
                            // The copy reads the full stream contents from the current position,
                            // which the branches above set to the start of the tail.
                            Array.Copy(insBytes, m_memWavStream.Position, buffer, 0, insBytes.Length - m_memWavStream.Position);

                            m_memRemnantStream = new MemoryStream();
                    
                            // The remnant writer uses the memory writer's format, so the tail
                            // keeps the format it was recorded in.
                            m_memRemWriter = new WaveFileWriter(new IgnoreDisposeStream(m_memRemnantStream), m_memWriter.WaveFormat);
                            m_memRemWriter.Write(buffer, 0, buffer.Length);

                            //-- limit buffer to insert position
                            m_memWavStream.SetLength(m_memWavStream.Position);                    

                            //-- position to end of limited buffer
                            m_rawSource.SetPosition(m_memWavStream.Length);
                        }
                    }

                    // Standard mode is marked Recording only after the writers and the insert
                    // split are in place. An exception before this point leaves the state
                    // unchanged and is rethrown wrapped.
                    this.DeviceAudioState = Globals.AudioState.Recording;
                }

                //-- initialize express style (NuanceOgg)
                if (recType == Globals.DictationType.Express)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940320, "Creating Ogg Audio Stream", 2, 4);
                    // A new OGG stream is made whether or not one existed, replacing the one
                    // cleared above.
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

                    try
                    {
                        // A new encode into the fresh OGG stream, with the output name added as a
                        // comment, starts only when no dictation is running, a chunk has finished,
                        // or listen mode is active. Otherwise the existing m_encoderState is kept.
                        if (!InDictation || m_blnChunkingDone || m_blnListenActive)
                        {
                            m_encoderSetup.Comments.AddComment(m_strOutFilename);

                            m_encoderState = m_encoderSetup.StartEncode(m_memOGGStream);
                            m_blnEncoderFinished = false;
                        }

                        // The sample counter restarts for every Express recording, whether or not
                        // the encoder was restarted.
                        m_lngSampleCount = 0;
                    }
                    catch (Exception ex)
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940319, "There was a problem during OGG encoder setup", 1, ex, 4);
                        RaldeRenException aex = new RaldeRenException("Exception setting up the OGG encoder", ex);
                        // Encoder setup errors are raised through RaiseErrorCondition but do not
                        // stop the method, and the state still becomes Recording.
                        RaiseErrorCondition(aex);
                    }

                    // The aggregator count is a tenth of the sample rate: at 16000 Hz it is 1600
                    // samples, a tenth of a second of audio.
                    VolumeAggregator.NotificationCount = m_waveIn.WaveFormat.SampleRate / 10;

                    // If no memory WAV writer exists, one is created in m_waveIn's format
                    // alongside the OGG stream.
                    if (m_memWriter == null)
                    {
                        if (m_memWavStream == null)
                        {
                            m_memWavStream = new MemoryStream();
                        }

                        m_memWriter = new WaveFileWriter(new IgnoreDisposeStream(m_memWavStream), m_waveIn.WaveFormat);
                    }
                    m_blnSoundDetected = false;
                    m_blnStartofBuffer = false;

                    this.DeviceAudioState = Globals.AudioState.Recording;
                }

                //--initialize save to silent memory stream as ulaw wav, which will keep a 2 second buffer of all levels of input.
                if (recType == Globals.DictationType.Shortcut)
                {
                    // The listen-data timer is stopped before the capture buffer is replaced.
                    if (m_tmrListenData != null)
                    {
                        m_tmrListenData.Stop();
                    }
                    

                    
                    //-- Make sure the memory stream buffer is still intact
                    if (m_memULawStream == null)
                    {
                        m_memULawStream = new MemoryStream();
                        m_intCurPosition = 0;
                    }


                    if (m_memULawStream != null)
                    {
                        m_memULawStream.SetLength(0);
                        m_memULawStream = null;

                        m_memULawStream = new MemoryStream();
                        m_intCurPosition = 0;
                    }
                    else
                    {
                        m_memULawStream = new MemoryStream();
                        m_intCurPosition = 0;
                    }

                    // For shortcuts the writer targets the u-law stream in Globals.uLawFormat
                    // instead of m_waveIn's format, and any earlier m_memWriter is replaced.
                    m_memWriter = new WaveFileWriter(new IgnoreDisposeStream(m_memULawStream), Globals.uLawFormat);
                    m_blnSoundDetected = false;
                    m_blnStartofBuffer = false;

                    this.DeviceAudioState = Globals.AudioState.Recording;
                }

                if (recType == Globals.DictationType.LocalShortcutStreaming)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940318, "Enter", 3, 4);

                    // As for Shortcut, the listen-data timer is stopped first. Then m_memCmdStrm
                    // is flushed and silence is appended through AddStreamSilence before the WAV
                    // buffer is reset.
                    if (m_tmrListenData != null)
                    {
                        m_tmrListenData.Stop();
                    }

                    //Add silence to play back prior stream 
                    m_memCmdStrm.Flush();
                    this.AddStreamSilence(2); // 500ms per 128 samples
                    
                    if (m_memWavStream != null)
                    {
                        m_memWavStream.SetLength(0);
                        m_memWavStream = null;

                        m_memWavStream = new MemoryStream();
                        m_intCurPosition = 0;
                    }
                    else
                    {
                        m_memWavStream = new MemoryStream();
                        m_intCurPosition = 0;
                    }

                    // Streaming shortcuts record into a new WAV stream in m_waveIn's format.
                    m_memWriter = new WaveFileWriter(new IgnoreDisposeStream(m_memWavStream), m_waveIn.WaveFormat);
                    m_blnSoundDetected = false;
                    m_blnStartofBuffer = false;

                    this.DeviceAudioState = Globals.AudioState.Recording;
                } 
            }
            catch (RaldeRenStateException ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940323, ex.Message ?? "", 3, 4);
                // Refusals, including the listen-mode check, return false. Other failures are
                // rethrown wrapped in RaldeRenException.
                return false;
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940317, "There was a problem during initialization", 1, ex, 4);
                RaldeRenException aex = new RaldeRenException("Exception during initialization", ex);
                throw aex;
            }

            // A type handled by none of the four branches, such as Expert or Player, returns true
            // with DeviceAudioState unchanged.
            return true;
        }
        #endregion
    }
}
