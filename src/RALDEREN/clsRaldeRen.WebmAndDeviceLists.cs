/*
 * Turns recorded or buffered PCM audio into Opus-in-WebM files, splices recorded and leftover
 * audio streams together, and feeds short prerecorded command clips into whichever encoder path is
 * active. It also keeps lists of capture and playback endpoints and reports their master volumes.
 * It reduces endpoint names to shorter forms and switches the system default devices. Each device
 * load builds a fresh MMDeviceEnumerator, finds the default endpoint, and keeps only endpoints
 * whose friendly names contain a WaveIn/WaveOut product name; the enumerator is disposed when the
 * load ends. Switching a default endpoint reloads both lists, and input switches reopen the
 * wave-in device on a new thread.
 */
using NAudio.CoreAudioApi;
using RALDEREN.Opus.Oggfile;
using Concentus.Structs; using Concentus.Enums;
using RALDEREN.Opus.WebmFile;
using RALDEREN.Policy;
using RALDEREN.Vorbis;
using NAudio.Wave;
using NAudio.Wave.SampleProviders;
using MXLOGGING;
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
// Disable warning for missing XML comment
#pragma warning disable 1591
#pragma warning disable 1573

namespace RALDEREN
{
    #region "Directory and Abstract class definitions for WAS API"
    public partial class clsRaldeRen : IDisposable
    {
        #region "METHODS"



        /// <summary>
        /// Encodes the webm buffer overload.  Used for Citrix.
        /// </summary>
        /// <param name="v_bytBuffer">The u_byt buffer.</param>
        /// <param name="v_strOutFileName">Name of the v_str out file.</param>
        /// <returns>System.Boolean.</returns>
        /// <exception cref="RaldeRenException">Exception encoding the webm file - System.Boolean</exception>
        public bool EncodeWebmBuffer(byte[] v_bytBuffer, string v_strOutFileName)
        {
            // If v_strOutFileName is null this stays empty, so the FileStream constructor below
            // throws; the catch block then logs it and the method returns false.
            string webmFileName = string.Empty; ;
            MemoryStream outputMemoryStream = new MemoryStream();
            MemoryStream InputMemoryStream = new MemoryStream(v_bytBuffer);

            Globals.clsMxLogging.UpdateActivityLog(940658, "Enter", 3, 4);
            try
            {
                if (v_strOutFileName != null)
                {
                    // Only a trailing ".ogg" is replaced, in any letter case: "rec.OGG" becomes
                    // "rec.webm". A name without that ending is used unchanged as the output path.
                    webmFileName = Regex.Replace(v_strOutFileName, @"\.ogg$", ".webm", RegexOptions.IgnoreCase);
                }

                // FileMode.Create overwrites any existing file of that name.
                using (FileStream fs = new FileStream(webmFileName, FileMode.Create))
                {
                    // The buffer goes to the writer without any conversion, so it must already be
                    // 16 kHz mono PCM to match this encoder; EncodeWebmFile resamples to this
                    // format before encoding.
                    OpusEncoder encoder = new OpusEncoder(16000, 1, OpusApplication.OPUS_APPLICATION_VOIP);
                    // With VBR on, 24000 bps is a target and the real rate varies. At a 16 kHz
                    // sample rate the signal cannot exceed 8 kHz, so the superwideband cap does
                    // not narrow it further.
                    encoder.Bitrate = 24000;
                    encoder.MaxBandwidth = OpusBandwidth.OPUS_BANDWIDTH_SUPERWIDEBAND;
                    encoder.UseVBR = true;

                    OpusWebmWriteStream outputStream = new OpusWebmWriteStream(encoder, fs, 16000);
                    outputStream.WriteSamples(v_bytBuffer, 0, v_bytBuffer.Length);
                    // Finish runs inside the using block, while fs is still open, so everything it
                    // writes reaches the file before the stream is closed.
                    outputStream.Finish();
                }
            }
            catch (Exception ex)
            {
                // The error is logged and passed to RaiseErrorCondition, not rethrown, so callers
                // only see the false return.
                Globals.clsMxLogging.UpdateActivityLog(940656, "There was a problem during webm file encoding", 1, ex, 4);
                RaldeRenException mxEx = new RaldeRenException("Exception encoding the webm file", ex);
                RaiseErrorCondition(mxEx);

                return false;
            }

            return true;
        }



        /// <summary>
        /// Encodes the webm file.
        /// </summary>
        /// <param name="strFileName">Name of the string file.</param>
        /// <param name="strOutFileName">Name of the string out file.</param>
        /// <returns>System.Boolean.</returns>
        /// <exception cref="RaldeRenException">Exception encoding the webm file - m_blnEncoderFinished</exception>
        public bool EncodeWebmFile(string strFileName, string strOutFileName = null)
        {               
                try
                {

                string webmFileName;

                // With no output name, the WebM file goes next to the input: "C:\a\note.WAV"
                // becomes "C:\a\note.webm". Only a trailing ".wav" is replaced, in any letter
                // case.
                if (strOutFileName == null) {
                    webmFileName = Regex.Replace(strFileName, @"\.wav$", ".webm", RegexOptions.IgnoreCase);
                }
                else
                {
                    webmFileName = Regex.Replace(strOutFileName, @"\.wav$", ".webm", RegexOptions.IgnoreCase);
                }

                Globals.clsMxLogging.UpdateActivityLog(940653, "Enter", 3, 4);

                //Convert the wav data to 16kHz 16 bit
                byte[] pcmData;
                // The WAV is read completely and its reader closed before the output file is
                // created further down, so the two files are never open at the same time.
                using (var waveReader = new WaveFileReader(strFileName))
                {
                    // Any input rate is resampled to 16 kHz and converted to 16-bit to match the
                    // encoder below; stereo input is mixed down to mono.
                    ISampleProvider sourceSamples = waveReader.ToSampleProvider();
                    // Only exactly two channels are mixed down; mono input, or input with any
                    // other channel count, goes to the resampler unchanged.
                    if (sourceSamples.WaveFormat.Channels == 2)
                    {
                        sourceSamples = new StereoToMonoSampleProvider(sourceSamples);
                    }
                    // ToWaveProvider16 converts the resampler's float samples to 16-bit PCM, so
                    // the mono result carries 16000 × 2 = 32000 bytes per second.
                    IWaveProvider wav16 = new WdlResamplingSampleProvider(sourceSamples, 16000).ToWaveProvider16();
                    using (MemoryStream ms = new MemoryStream())
                    {
                        // The read buffer holds one second of output: for mono 16 kHz 16-bit that
                        // is 32000 bytes per read.
                        byte[] bytes = new byte[wav16.WaveFormat.AverageBytesPerSecond];
                        while (true)
                        {
                            // A Read that returns 0 marks the end of the source; shorter reads are
                            // copied using only their actual byte count.
                            int read = wav16.Read(bytes, 0, bytes.Length);
                            if (read == 0)
                            {
                                break;
                            }
                            ms.Write(bytes, 0, read);
                        }

                        // The whole converted recording is held in memory: 60 seconds of audio
                        // gives 60 × 32000 = 1,920,000 bytes.
                        pcmData = ms.ToArray();
                    }
                }

                using (FileStream fs = new FileStream(webmFileName, FileMode.Create))
                {
                    OpusEncoder encoder = new OpusEncoder(16000, 1, OpusApplication.OPUS_APPLICATION_VOIP);
                    encoder.Bitrate = 24000;
                    encoder.MaxBandwidth = OpusBandwidth.OPUS_BANDWIDTH_SUPERWIDEBAND;
                    encoder.UseVBR = true;


                    OpusWebmWriteStream outputStream = new OpusWebmWriteStream(encoder, fs, 16000);
                    // The same encoder settings as EncodeWebmBuffer are used, so both methods
                    // write WebM files in the same format.
                    outputStream.WriteSamples(pcmData, 0, pcmData.Length);
                    outputStream.Finish();
                }
            }
            catch (Exception ex)
               {
                // As in EncodeWebmBuffer, the failure is logged and raised as a RaldeRenException,
                // and the method returns false rather than rethrowing.
                Globals.clsMxLogging.UpdateActivityLog(940654, "There was a problem during webm file encoding", 1, ex, 4);
                RaldeRenException mxEx = new RaldeRenException("Exception encoding the webm file", ex);
                    RaiseErrorCondition(mxEx);

                    return false; 
               }

            return true;
        } 
        //METHOD Concatenate a save command
        /// <summary>
        /// Concatenates this instance.
        /// </summary>
        public void Concatenate()
        {
            // A 1024-byte chunk buffer is used to copy the remnant stream into m_memWriter.
            byte[] buffer = new byte[1024];
            long lngLength = 0;

            Globals.clsMxLogging.UpdateActivityLog(940180, "Enter", 4, 4);
            try
            {
                // With no m_memWriter nothing happens, and the remnant stream is left untouched.
                if (m_memWriter != null)
                {
                    // m_rawSource is created once, over m_memWavStream with the wave-in format,
                    // and reused on later calls; on the first call m_waveIn must be set.
                    if (m_rawSource == null)
                        m_rawSource = new RawSourceWaveStream(m_memWavStream, m_waveIn.WaveFormat);

                    //Go to the begining of the memWav stream where the new data was written
                    m_rawSource.SetPosition(0);
                    //Write the stream into the output memWriter
                    m_memWriter.Write(m_memWavStream.ToArray(), 0, (int)m_memWavStream.Length);
                    // Just ensure that the last samples reach the output
                    m_memWriter.Flush();

                    //Go to the end of the file
                    m_rawSource.SetPosition(m_rawSource.Length);
                    //get the actual length of the stream - we will need it later
                    lngLength = m_rawSource.Length;

                    //Check if there is something written in the remnant writer
                    if (m_memRemnantStream != null)
                        // Go to the beginning of the wav data (sample data)
                        m_memRemnantStream.Position = 64L;

                    // Reading starts at offset 64, set just above, so the remnant's first 64 bytes
                    // are never appended. The copy runs in 1024-byte chunks until Read returns 0.
                    if (m_memRemnantStream != null)
                    {
                        int bytesRead;
                        // If there is something - Read it and append it to the end of the file
                        while ((bytesRead = m_memRemnantStream.Read(buffer, 0, buffer.Length)) > 0)
                        {
                            // Only bytesRead bytes are written, so the last, shorter chunk is not
                            // padded.
                            m_memWriter.Write(buffer, 0, bytesRead);
                        }
                        // Go to the end of the file
                        m_rawSource.SetPosition(lngLength);

                        // Clear the remnant stream
                        byte[] b_data = m_memRemnantStream.GetBuffer();
                        // GetBuffer returns the whole underlying array, which can be longer than
                        // the stream's Length, so the full allocation is zeroed and not just the
                        // used bytes.
                        Array.Clear(b_data, 0, b_data.Length);
                        m_memRemnantStream.Position = 0;
                        // Position and length are reset to zero so that later writes start an
                        // empty remnant; the allocated capacity is kept.
                        m_memRemnantStream.SetLength(0);

                        //Close and dispose the remnant output writer
                        if (m_memRemWriter != null)
                        {
                            // Setting the field to null makes a repeat call skip this
                            // close/dispose step.
                            m_memRemWriter.Close();
                            m_memRemWriter.Dispose();
                            m_memRemWriter = null;
                        }

                    }

                }
            }
            catch (Exception ex)
            {
                // Exceptions are only logged; the caller gets no return value or raised error to
                // show that the concatenation failed.
                Globals.clsMxLogging.UpdateActivityLog(940239, "Exception concatenating audio", 1, ex, 4);
            }
        }
        /// <summary>
        /// Inserts an audio resource.
        /// </summary>
        /// <param name="v_intResource">The v_int resource.</param>
        /// <returns>System.Int32.</returns>
        public int InsertAudioResource(Globals.CommandType v_intResource)
        {
            // Returns 0 on any exception; otherwise the clip length in milliseconds, even when
            // nothing is inserted.
            int intRetVal = 0;
            // The command's numeric enum value is what the Opus paths queue; the clip bytes are
            // not queued.
            int intCurrValue = Convert.ToInt32(v_intResource);

            Globals.clsMxLogging.UpdateActivityLog(940488, "Enter", 3, 4);
            try
            {
                byte[] buffer;
                // Any command type other than NextField, NextCheck or PrevCheck falls through to
                // the prevfield clip.
                if (v_intResource == Globals.CommandType.NextField)
                {
                    buffer = Properties.Resources.nextfield;
                }
                else if (v_intResource == Globals.CommandType.NextCheck)
                {
                    buffer = Properties.Resources.nextcheck;
                }
                else if (v_intResource == Globals.CommandType.PrevCheck)
                {
                    buffer = Properties.Resources.prevcheck;
                }
                else
                {
                    buffer = Properties.Resources.prevfield;
                }
                // Integer division truncates partial milliseconds: a 64000-byte clip gives 2000
                // ms, and 64010 bytes still gives 2000.
                intRetVal = buffer.Length / 32; //16 kHz with 16 bits per sample = 32 bytes per millisecond

                // Under Citrix audio nothing is inserted or queued, but the clip duration is still
                // returned.
                if (!IsCitrixAudio)
                {

                    // On the WebM and Ogg Opus paths, the command value is queued into
                    // qNonVocalQueue only while the writer is not finalized; after finalization
                    // the command is silently dropped.
                    if (m_blnUseWebmAudio)
                    {
                        if (m_WebmOpusOut != null)
                        {
                            if (!m_WebmOpusOut.IsFinalized)
                            {
                                qNonVocalQueue.Enqueue(intCurrValue);
                            }
                        }
                    }
                    else if (m_blnUseOPUS)
                    {
                        if (!m_OggOpusOut.IsFinalized)
                        {
                            qNonVocalQueue.Enqueue(intCurrValue);
                        }

                    }
                    else
                    {
                        // On the remaining path the clip bytes are encoded directly into the Ogg
                        // stream, and then flushed, but only once WaitForEncodingToFinish returns
                        // true and the encoder is not yet finished.
                        if (WaitForEncodingToFinish(true))
                        {
                            if (!m_blnEncoderFinished)
                            {
                                EncodeOggBuffer(buffer, buffer.Length);
                                m_encoderState.FlushOgg();
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940489, "Exception inserting audio command", 1, ex, 4);
                return 0;
            }

            return intRetVal;
        }
        /// <summary>
        /// Loads the audio devices.
        /// </summary>
        /// <returns>System.Boolean.</returns>
        public bool LoadAudioDevices()
        {
            Globals.clsMxLogging.UpdateActivityLog(940113, "Enter", 3, 4);
            // Always returns true; the results of the two loaders are ignored.
            bool blnRetVal = true;

            // Waits while another load has m_blnLoading set, for at most 75 sleeps of
            // Globals.ONE_HUNDRED_MILLISECOND each, then goes ahead even if the flag is still set.
            for (int x = 0; m_blnLoading && x < 75; x++)
            {
                Thread.Sleep(Globals.ONE_HUNDRED_MILLISECOND);
            }

            m_blnLoading = true;

            // Input devices are loaded before output devices; each loader creates and disposes its
            // own enumerator, so m_enuDeviceEnumerator is null after both.
            LoadInputDevices();
            LoadOutPutDevices();

            m_blnLoading = false;

            return blnRetVal;
        }
        /// <summary>
        /// Loads the input devices.
        /// </summary>
        /// <returns>System.Boolean.</returns>
        /// <exception cref="System.InvalidOperationException">Unable to open wave in device</exception>
        private bool LoadInputDevices()
        {
            bool blnRetVal = true;
            Globals.clsMxLogging.UpdateActivityLog(940114, "Enter", 3, 4);

            // Any existing enumerator is disposed and replaced so that the load sees current
            // endpoints; the finally block below disposes it again and nulls the field.
            if (m_enuDeviceEnumerator == null)
            {
                m_enuDeviceEnumerator = new MMDeviceEnumerator();
            }
            else
            {
                m_enuDeviceEnumerator.Dispose();
                m_enuDeviceEnumerator = new MMDeviceEnumerator();
            }

            MMDevice defaultEndpoint = null;

            try
            {
                // The Console-role default is tried first, with WasapiCapture as a fallback. If
                // both fail, defaultEndpoint stays null, and reading its ID in the endpoint loop
                // throws once any active device exists; the outer catch then logs it and the
                // method returns false.
                defaultEndpoint = m_enuDeviceEnumerator.GetDefaultAudioEndpoint(DataFlow.Capture, Role.Console);
                Globals.clsMxLogging.UpdateActivityLog(940142, "Default audio input device gathered through enumerator", 5, 4);
            }
            catch
            {
                try
                {
                    defaultEndpoint = WasapiCapture.GetDefaultCaptureDevice();
                    Globals.clsMxLogging.UpdateActivityLog(940143, "Default audio input device captured from WAS API", 5, 4);
                }
                catch
                {
                    Globals.clsMxLogging.UpdateActivityLog(940096, "There is no audio input device available", 1, 4);
                }
            }

            // The input device is reset before the lists are rebuilt.
            ResetInputDevice();

            Globals.clsMxLogging.UpdateActivityLog(940144, "************* Audio input device list *************", 4, 4);
            List<string> lstCleanedDeviceNames = new List<string>();

            //retrieve locally all WaveIn devices
            for (int device = 0, count = WaveIn.DeviceCount; device < count; device++)
            {
                // WaveIn product names come from the WinMM API, which limits them to 31
                // characters; that is why the pruning below matches them as substrings of the full
                // endpoint names.
                var capabilities = WaveIn.GetCapabilities(device);
                lock (lstCleanedDeviceNames) { lstCleanedDeviceNames.Add(capabilities.ProductName); }

                Globals.clsMxLogging.UpdateActivityLog(940253, string.Format("*****    WaveIn Device {0}: {1}", device, capabilities.ProductName), 5, 4);
            }

            //Work to get a cleaned up list of Wave In Devices to help identify name changes caused by pressing the bluetooth microphone buttons
            try
            {
                // The old list is cleared in place, so any other holder of the previous reference
                // sees it empty before the new list replaces it.
                if (m_lstInputDevices != null)
                {
                    m_lstInputDevices.Clear();
                    m_lstInputDevices = null;
                }
                m_lstInputDevices = new List<DeviceItem>();
                foreach (MMDevice mic in m_enuDeviceEnumerator.EnumerateAudioEndPoints(DataFlow.Capture,
                    DeviceState.Active))
                {

                    DeviceItem di = new DeviceItem();

                    di.Device = mic;
                    di.Default = (defaultEndpoint.ID == mic.ID);
                    // Index records the position in the unpruned list. After pruning, positions
                    // can shift: if the first of three endpoints is dropped, the others keep Index
                    // 1 and 2 but sit at 0 and 1.
                    di.Index = m_lstInputDevices.Count;
                    di.FriendlyName = CleanDeviceName(mic.FriendlyName);

                    lock (m_lstInputDevices) { m_lstInputDevices.Add(di); }

                    // m_itmInputDevice and m_RecordDevice follow the system default; if no
                    // enumerated endpoint matches the default, both keep their earlier values.
                    if (di.Default)
                    {
                        m_itmInputDevice = di;
                        m_RecordDevice = di;
                    }
                }
                // The pruned list is ordered by WaveIn device order. An endpoint matching two
                // product names appears twice, and an endpoint matching none is dropped. For
                // example, "Microphone (USB Audio" matches "Microphone (USB Audio Device)".
                if (m_lstInputDevices.Count > 0)
                {
                    List<DeviceItem> lstPrunedInput = new List<DeviceItem>();
                    foreach (string strCleanedRecName in lstCleanedDeviceNames)
                    {
                        foreach (DeviceItem di in m_lstInputDevices)
                        {
                            // The match uses the raw Device.FriendlyName, not the cleaned
                            // FriendlyName stored on the item.
                            if (di.Device.FriendlyName.Contains(strCleanedRecName))
                            {
                                lock (lstPrunedInput) { lstPrunedInput.Add(di); }
                            }
                        }
                    }
                    m_lstInputDevices = lstPrunedInput;
                    m_intInpElementNum = 0;
                }

                foreach (DeviceItem di in m_lstInputDevices)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940131, "*****    " + di.FriendlyName, 4, 4);
                    Globals.clsMxLogging.UpdateActivityLog(940132, "*****        ---- " + di.Device.ID, 5, 4);
                }

                // The wave-in device is created on its own thread, so this method returns without
                // waiting and m_waveIn may still be null afterwards.
                if (m_lstInputDevices.Count > 0 && m_waveIn == null)
                {
                    try
                    {
                        m_thrRecord = new Thread(CreateWaveInDevice);
                        m_thrRecord.Start();
                    }
                    catch (Exception ex)
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940465, "Exception opening Wave In device", 1, ex, 4);
                        // This exception is caught by the outer catch of this method, which logs
                        // it and returns false, so the Wireless Microphone entry is not added.
                        throw new InvalidOperationException("Unable to open wave in device");
                    }
                }

                //Add a Wireless Microphone device to the list of recording devices
                DeviceItem diWireless = new DeviceItem();

                // The Wireless Microphone entry has a null Device and is always appended last,
                // after pruning. ChangeDefaultInputDevice checks for the null Device to recognise
                // it.
                diWireless.Device = null;
                diWireless.Default = false;
                diWireless.Index = m_lstInputDevices.Count;
                diWireless.FriendlyName = "Wireless Microphone";

                lock (m_lstInputDevices) { m_lstInputDevices.Add(diWireless); }

                Globals.clsMxLogging.UpdateActivityLog(940145, "************* Audio input device list *************", 4, 4);

            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940094, "There was a problem loading audio input devices", 1, ex, 4);
                blnRetVal = false;
            }

            finally
            {
                // The enumerator is released whether or not the load succeeded.
                if (m_enuDeviceEnumerator != null)
                {
                    m_enuDeviceEnumerator.Dispose();
                    m_enuDeviceEnumerator = null;
                }
            }
            return blnRetVal;
        }

        /// <summary>
        /// Loads the out put devices.
        /// </summary>
        /// <returns>System.Boolean.</returns>
        private bool LoadOutPutDevices()
        {
            bool blnRetVal = true;

            // As for input, a fresh enumerator is used for each load and disposed in the finally
            // block below.
            if (m_enuDeviceEnumerator == null)
            {
                m_enuDeviceEnumerator = new MMDeviceEnumerator();
            }
            else
            {
                m_enuDeviceEnumerator.Dispose();
                m_enuDeviceEnumerator = new MMDeviceEnumerator();
            }

            MMDevice defaultEndpoint = null;

            Globals.clsMxLogging.UpdateActivityLog(940115, "Enter", 3, 4);
            try
            {
                // If neither lookup finds a default render device, the method returns false before
                // the list is rebuilt, so the previous m_lstOutputDevices and m_itmOutputDevice
                // are kept.
                defaultEndpoint = m_enuDeviceEnumerator.GetDefaultAudioEndpoint(DataFlow.Render, Role.Console);
                Globals.clsMxLogging.UpdateActivityLog(940116, "Default audio playback device gathered from enumerator", 5, 4);
            }
            catch
            {
                try
                {
                    defaultEndpoint = WasapiOut.GetDefaultAudioEndpoint();
                    Globals.clsMxLogging.UpdateActivityLog(940117, "Default audio playback device gathered by WAS API", 5, 4);
                }
                catch
                {
                    Globals.clsMxLogging.UpdateActivityLog(940097, "There is no audio output device available", 1, 4);
                    return false;
                }
            }

            Globals.clsMxLogging.UpdateActivityLog(940118, "************* Audio playback device list *************", 3, 4);

            List<string> lstCleanedDeviceNames = new List<string>();

            //retrieve locally all WaveOut devices
            for (int device = 0, count = WaveOut.DeviceCount; device < count; device++)
            {
                // WaveOut product names play the same role for pruning as the WaveIn names in
                // LoadInputDevices.
                var capabilities = WaveOut.GetCapabilities(device);
                lock (lstCleanedDeviceNames) { lstCleanedDeviceNames.Add(capabilities.ProductName); }
                Globals.clsMxLogging.UpdateActivityLog(940301, string.Format("*****    WaveOut Device {0}: {1}", device, capabilities.ProductName), 5, 4);
            }

            //work to get the list of available output devices
            try
            {
                if (m_lstOutputDevices != null)
                {
                    m_lstOutputDevices.Clear();
                    m_lstOutputDevices = null;
                }
                m_lstOutputDevices = new List<DeviceItem>();
                foreach (MMDevice speaker in m_enuDeviceEnumerator.EnumerateAudioEndPoints(DataFlow.Render,
                    DeviceState.Active))
                {
                    DeviceItem di = new DeviceItem();

                    di.Device = speaker;
                    di.Default = (defaultEndpoint.ID == speaker.ID);
                    di.Index = m_lstOutputDevices.Count;
                    di.FriendlyName = CleanDeviceName(speaker.FriendlyName);

                    lock (m_lstOutputDevices) { m_lstOutputDevices.Add(di); }

                    if (di.Default)
                    {
                        // Only m_itmOutputDevice follows the default here; m_PlaybackDevice is set
                        // only in ChangeDefaultOutputDevice.
                        m_itmOutputDevice = di;
                    }
                }
                // Pruning works as for input: the result is in WaveOut order, endpoints matching
                // several names repeat, and endpoints matching none are dropped.
                if (m_lstOutputDevices.Count > 0)
                {
                    List<DeviceItem> lstPrunedOutput = new List<DeviceItem>();
                    foreach (string strCleanedPlayName in lstCleanedDeviceNames)
                    {
                        foreach (DeviceItem di in m_lstOutputDevices)
                        {
                            if (di.Device.FriendlyName.Contains(strCleanedPlayName))
                            {
                                lock (lstPrunedOutput) { lstPrunedOutput.Add(di); }
                            }
                        }
                    }

                    m_lstOutputDevices = lstPrunedOutput;

                }

                // Pink noise is started after the output list is rebuilt, and never under Citrix
                // audio.
                if (!IsCitrixAudio)
                {
                    StartPinkNoise();
                }

                foreach (DeviceItem di in m_lstOutputDevices)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940150, "*****    " + di.FriendlyName, 4, 4);

                    Globals.clsMxLogging.UpdateActivityLog(940151, "*****        ---- " + di.Device.ID, 5, 4);
                }

                Globals.clsMxLogging.UpdateActivityLog(940148, "************* Audio playback device list *************", 3, 4);

            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940095, "There was a problem loading audio output devices", 1, ex, 4);
                blnRetVal = false;
            }

            finally
            {
                if (m_enuDeviceEnumerator != null)
                {
                    m_enuDeviceEnumerator.Dispose();
                    m_enuDeviceEnumerator = null;
                }
            }
            return blnRetVal;
        }

        /// <summary>
        /// Inputs the master volume.
        /// </summary>
        /// <returns>System.Int32.</returns>
        public int InputMasterVolume()
        {
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940119, "Enter", 4, 4);
                // The volume comes from m_itmInputDevice, then m_RecordDevice, then the system
                // default capture device. The 0–1 scalar is scaled and rounded: 0.456 gives 45.6,
                // which rounds to 46.
                if (m_itmInputDevice != null)
                {

                    try
                    {
                        return (int)Math.Round((float)(m_itmInputDevice.Device.AudioEndpointVolume.MasterVolumeLevelScalar * 100));
                    }
                    catch
                    {
                        // This fallback also covers the Wireless Microphone entry, whose null
                        // Device makes the first read throw.
                        return (int)Math.Round((float)(WasapiCapture.GetDefaultCaptureDevice().AudioEndpointVolume.MasterVolumeLevelScalar * 100));
                    }
                }
                else
                {
                    try
                    {
                        if (m_RecordDevice != null)
                        {
                            return (int)Math.Round((float)(m_RecordDevice.Device.AudioEndpointVolume.MasterVolumeLevelScalar * 100));
                        }
                        else
                        {
                            return (int)Math.Round((float)(WasapiCapture.GetDefaultCaptureDevice().AudioEndpointVolume.MasterVolumeLevelScalar * 100));
                        }
                    }
                    catch
                    {
                        return (int)Math.Round((float)(WasapiCapture.GetDefaultCaptureDevice().AudioEndpointVolume.MasterVolumeLevelScalar * 100));
                    }
                }
            }
            catch
            {
                // If even the fallback device cannot be read, the result is 0.
                return 0;
            }
        }
        /// <summary>
        /// Outputs the master volume.
        /// </summary>
        /// <returns>System.Int32.</returns>
        public int OutputMasterVolume()
        {

            float fltVolume = 0;
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940554, "Enter", 4, 4);
                // Until ChangeDefaultOutputDevice sets m_PlaybackDevice, the volume is read from
                // m_itmOutputDevice, the default found at load time.
                if (m_PlaybackDevice == null)
                {
                    try
                    {
                        fltVolume = m_itmOutputDevice.Device.AudioEndpointVolume.MasterVolumeLevelScalar;
                    }
                    catch
                    {
                        fltVolume = WasapiOut.GetDefaultAudioEndpoint().AudioEndpointVolume.MasterVolumeLevelScalar;
                    }
                    // PlaybackVolume is updated as a side effect with the raw 0–1 scalar, before
                    // the value is scaled for the return.
                    PlaybackVolume = fltVolume;
                    return (int)Math.Round((float)(fltVolume * 100));
                }
                else
                {
                    try
                    {
                        fltVolume = m_PlaybackDevice.Device.AudioEndpointVolume.MasterVolumeLevelScalar;
                    }
                    catch
                    {
                        fltVolume = WasapiOut.GetDefaultAudioEndpoint().AudioEndpointVolume.MasterVolumeLevelScalar;
                    }
                    PlaybackVolume = fltVolume;
                    return (int)Math.Round((float)(fltVolume * 100));
                }
            }
            catch
            {
                // When both reads fail, 0 is returned and PlaybackVolume is left unchanged.
                return 0;
            }
        }
        /// <summary>
        /// Cleans the name of the device.
        /// </summary>
        /// <param name="v_strMicName">Name of the v_STR mic.</param>
        /// <returns>System.String.</returns>
        public string CleanDeviceName(string v_strMicName)
        {
            int intPrune = 0;
            bool blnHyphen = false;
            int intPosition = 0;
            string strRetVal = v_strMicName;

            // The name changes only when it contains "- " and the character before the first '-'
            // is a digit. All other names are returned unchanged.
            if (strRetVal.Contains("- "))
            {
                intPrune = strRetVal.IndexOf("-");

                if (char.IsDigit(strRetVal[intPrune - 1]))
                {
                    blnHyphen = true;
                }
            }

            if (blnHyphen)
            {
                // Example: for "Headset Microphone (2- USB Audio Device)" this keeps "Headset
                // Microphone (", dropping the digit. Appending the trimmed text after the hyphen
                // then gives "Headset Microphone (USB Audio Device)".
                strRetVal = v_strMicName.Substring(0, intPrune - 1);
                if (strRetVal.Contains("("))
                {
                    intPosition = strRetVal.IndexOf("(");
                    // Whenever "(" is found this test is true, so the cut keeps everything up to
                    // and including the first "(", dropping any text between it and the digit.
                    if (intPosition < strRetVal.Length)
                    {
                        strRetVal = strRetVal.Substring(0, intPosition + 1);
                    }
                }
                strRetVal += v_strMicName.Substring(intPrune + 1).Trim();
            }

            return strRetVal;
        }
        /// <summary>
        /// Cleans the name of the full device.
        /// </summary>
        /// <param name="v_strMicName">Name of the v_STR mic.</param>
        /// <returns>System.String.</returns>
        public string CleanFullDeviceName(string v_strMicName)
        {
            int intPrune = 0;
            bool blnHyphen = false;
            int intPosition = 0;
            string strRetVal = v_strMicName;

            if (strRetVal.Contains("- "))
            {
                intPrune = strRetVal.IndexOf("-");

                if (char.IsDigit(strRetVal[intPrune - 1]))
                {
                    blnHyphen = true;
                }
            }
            // Remove drops "(Default)" and everything after it, with no Trim: "Speakers (Default)"
            // becomes "Speakers " with a trailing space.
            if (strRetVal.Contains("(Default)"))
            {
                intPosition = strRetVal.IndexOf("(Default)");
                strRetVal = v_strMicName.Remove(intPosition);
            }

            // This branch rebuilds from the original v_strMicName, so its result keeps any
            // "(Default)" text: "Speakers (2- USB Audio) (Default)" becomes "Speakers (USB Audio)
            // (Default)".
            if (blnHyphen)
            {
                strRetVal = v_strMicName.Substring(0, intPrune - 1);
                if (strRetVal.Contains("("))
                {
                    intPosition = strRetVal.IndexOf("(");
                    if (intPosition < strRetVal.Length)
                    {
                        strRetVal = strRetVal.Substring(0, intPosition + 1);
                    }
                }
                strRetVal += v_strMicName.Substring(intPrune + 1).Trim();
            }

            return strRetVal;
        }
        /// <summary>
        /// Gets the cleaned recording device.
        /// </summary>
        /// <returns>System.String.</returns>
        public string GetCleanedRecordingDevice()
        {
            try
            {
                // For the chosen device, the name already cleaned at load time is cleaned again
                // for saving; the Wireless Microphone entry passes through unchanged.
                if (m_RecordDevice != null)
                {
                    return CleanDeviceNameForSaving(m_RecordDevice.FriendlyName);
                }
                else
                {
                    // With no chosen record device, creating the wave-in device is started on a
                    // thread if m_waveIn is null; the name of the system default capture device is
                    // returned either way.
                    if (m_waveIn == null)
                    {
						try
						{
							m_thrRecord = new Thread(CreateWaveInDevice);
							m_thrRecord.Start();
						}
						catch (Exception ex)
						{
							Globals.clsMxLogging.UpdateActivityLog(940532, "Exception opening Wave In device", 1, ex, 4);
							throw new InvalidOperationException("Unable to open wave in device");
						}
					}

                    return CleanDeviceNameForSaving(WasapiCapture.GetDefaultCaptureDevice().FriendlyName);
                }
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940164, "There is no audio input device " + ex.Message, 3, 4);
                // Any failure returns "Unknown", including the wrapped thread-start failure thrown
                // above and a missing default capture device.
                return "Unknown";
            }
        }
        /// <summary>
        /// Gets the cleaned playback device.
        /// </summary>
        /// <returns>System.String.</returns>
        public string GetCleanedPlaybackDevice()
        {
            try
            {
                // m_PlaybackDevice is set only by ChangeDefaultOutputDevice; until then the system
                // default render endpoint's name is used.
                if (m_PlaybackDevice != null)
                {
                    return CleanDeviceNameForSaving(m_PlaybackDevice.FriendlyName);
                }
                else
                {
                    return CleanDeviceNameForSaving(WasapiOut.GetDefaultAudioEndpoint().FriendlyName);
                }
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940098, "There is no audio input device " + ex.Message, 3, 4);
                return "Unknown";
            }
        }
        /// <summary>
        /// Cleans the name of the device for saving.
        /// </summary>
        /// <param name="v_strMicName">Name of the v_STR mic.</param>
        /// <returns>System.String.</returns>
        public string CleanDeviceNameForSaving(string v_strMicName)
        {
            int intPrune = 0;
            int intPosition = 0;
            string strRetVal = v_strMicName;

            // "(Default)" is removed first so that its parenthesis cannot become the cut point:
            // "Speakers (Realtek) (Default)" becomes "Speakers (Realtek) ".
            if (strRetVal.Contains("(Default)"))
            {
                intPosition = strRetVal.IndexOf("(Default)");
                strRetVal = v_strMicName.Remove(intPosition);
            }

            if (strRetVal.Contains("("))
            {
                intPosition = strRetVal.IndexOf("(");
            }

            // The text after the first "(" is kept and trimmed. For "Speakers (Realtek) " that is
            // "Realtek)". Without "(", intPosition is 0 and the whole name is just trimmed.
            if (intPosition + 1 <= strRetVal.Length)
            {
                if (strRetVal.Contains("("))
                {
                    strRetVal = strRetVal.Substring(intPosition + 1).Trim();
                }
                else
                {
                    strRetVal = strRetVal.Substring(intPosition).Trim();
                }
            }
            else
            {
                strRetVal = strRetVal.Trim();
            }

            if (strRetVal.Contains("- "))
            {
                intPrune = strRetVal.IndexOf("-");
            }

            // Only a hyphen at index 1–3 counts, a short prefix such as "2- " or "12- ". Thus "2-
            // USB Audio Device)" becomes "USB Audio Device)".
            if (intPrune > 0 && intPrune < 4)
            {
                strRetVal = strRetVal.Substring(intPrune + 1).Trim();
            }

            if (strRetVal.Contains(")"))
            {
                // Everything from the last ")" onward is cut: "USB Audio Device)" becomes "USB
                // Audio Device" and "Realtek)" becomes "Realtek".
                strRetVal = strRetVal.Substring(0, strRetVal.LastIndexOf(")"));
            }

            return strRetVal;
        }
        /// <summary>
        /// Changes the default input device.
        /// </summary>
        /// <param name="intSelectedItemIndex">Index of the int selected item.</param>
        /// <returns>System.Boolean.</returns>
        public bool ChangeDefaultInputDevice(int intSelectedItemIndex)
        {
            bool blnRetVal = false;
            MMDevice defaultEndpoint = null;
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940121, "Enter", 4, 4);
                // A missing default (a message containing "Element not found") is tolerated, and
                // defaultEndpoint stays null; any other error returns false.
                try
                {
                    defaultEndpoint = WasapiCapture.GetDefaultCaptureDevice();
                }
                catch (Exception ex)
                {
                    if (ex.Message.Contains("Element not found"))
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940663, "There is no default input device", 1, 4);
                    }
                    else
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940555, "Exception getting default device ", 1, ex, 4);
                        return false;
                    }
                }
                m_itmInputDevice = null;
                // An index outside m_lstInputDevices throws; the outer catch returns false, and
                // m_itmInputDevice is left null from the line above.
                m_itmInputDevice = m_lstInputDevices[intSelectedItemIndex];
                m_RecordDevice = m_lstInputDevices[intSelectedItemIndex];

                if (m_itmInputDevice.Device == null)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940664, "Wireless microphone selected", 4, 4);
                }
                else
                {
                    // A switch is needed when there is no default capture device or the selected
                    // endpoint is not the current default.
                    if (m_itmInputDevice != null && (defaultEndpoint == null || m_itmInputDevice.Device.ID != defaultEndpoint.ID))
                    {
                        blnRetVal = true;
                    }
                }
                // The order is: stop pink noise, close wave-in, set the endpoint (which reloads
                // both device lists), clear m_strLastDeviceName, reopen wave-in on a new thread,
                // and restart pink noise.
                if (blnRetVal)
                {
                    StopPinkNoise();

                    CloseWaveInDevice();

                    try
                    {
                        SetDefaultAudioEndPoint(m_itmInputDevice?.Device?.ID);

                        Globals.clsMxLogging.UpdateActivityLog(940690, "The default microphone/recording device was changed to: " + m_itmInputDevice.FriendlyName + ", from: " + (defaultEndpoint != null ? defaultEndpoint.FriendlyName : "none"), 2, 4);
                        m_blnDefaultInputDeviceChanged = true;
                    }
                    catch (Exception ex)
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940689, "An error was encountered attempting to change the default recording device to: " + m_itmInputDevice.FriendlyName, 1, ex, 4);
                        // A failed endpoint switch still goes on to reopen wave-in and restart
                        // pink noise, but the method returns false.
                        blnRetVal = false;
                    }

                    m_strLastDeviceName = "";

                    try
                    {
                        m_thrRecord = new Thread(CreateWaveInDevice);
                        m_thrRecord.Start();
                    }
                    catch (Exception ex)
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940533, "Exception opening Wave In device", 1, ex, 4);
                        return false;
                    }

                    StartPinkNoise();
                }
                else
                {
                    // When the selected device is already the default but the open wave-in device
                    // has a different name, only wave-in is reopened; the system default is not
                    // changed, and the method returns true.
                    if (m_waveInDevice != null && m_waveIn != null && m_waveInDevice.DeviceFriendlyName != m_itmInputDevice.Device.DeviceFriendlyName)
                    {
                        Globals.clsMxLogging.UpdateActivityLog(940021, "Default microphone/recording device and selected device don't match, reset Wave In Device", 2, 4);

                        CloseWaveInDevice();

                        m_strLastDeviceName = "";

                        try
                        {
                            m_thrRecord = new Thread(CreateWaveInDevice);
                            m_thrRecord.Start();
                        }
                        catch (Exception ex)
                        {
                            Globals.clsMxLogging.UpdateActivityLog(940534, "Exception opening Wave In device", 1, ex, 4);
                            return false;
                        }

                        blnRetVal = true;
                    }
                }
            }
            catch (Exception ex)
            {
                // Any other exception, including a bad index, returns false.
                Globals.clsMxLogging.UpdateActivityLog(940691, "Exception checking for need to change the default microphone/recording device.", 1, ex, 4);
                return false;
            }
            return blnRetVal;
        }
        /// <summary>
        /// Changes the default output device.
        /// </summary>
        /// <param name="intSelectedItemIndex">Index of the int selected item.</param>
        /// <returns>System.Boolean.</returns>
        public bool ChangeDefaultOutputDevice(int intSelectedItemIndex)
        {

            bool blnRetVal = false;
            try
            {
                Globals.clsMxLogging.UpdateActivityLog(940128, "Enter", 4, 4);
                // There is no fallback here: if no default render device exists this throws and
                // the method returns false.
                MMDevice defaultEndpoint = WasapiOut.GetDefaultAudioEndpoint();
                m_itmOutputDevice = m_lstOutputDevices[intSelectedItemIndex];
                if (m_itmOutputDevice != null && m_itmOutputDevice.Device.ID != defaultEndpoint.ID)
                {
                    blnRetVal = true;
                }

                // When the selected device is already the default, nothing changes and false is
                // returned.
                if (blnRetVal)
                {
                    SetDefaultAudioEndPoint(m_itmOutputDevice?.Device?.ID);
                    // m_itmOutputDevice is read after SetDefaultAudioEndPoint has reloaded the
                    // lists, so it holds the item that reload marked as default if one matched,
                    // otherwise the item picked above.
                    m_PlaybackDevice = m_itmOutputDevice;
                }
            }
            catch
            {
                return false;
            }
            return blnRetVal;
        }
        /// <summary>
        /// Sets the default audio end point.
        /// </summary>
        /// <param name="devId">The dev identifier.</param>
        private void SetDefaultAudioEndPoint(string devId)
        {
            Globals.clsMxLogging.UpdateActivityLog(940122, "Set default Endpoint : " + devId, 3, 4);
            // Setting the endpoint for all three roles makes the device the default for console,
            // multimedia and communications use alike.
            PolicyConfigClient client = new PolicyConfigClient();
            client.SetDefaultEndpoint(devId, ERole.eCommunications);
            client.SetDefaultEndpoint(devId, ERole.eMultimedia);
            client.SetDefaultEndpoint(devId, ERole.eConsole);

            // The reload rebuilds both device lists and resets the default items; it also disposes
            // and nulls m_enuDeviceEnumerator.
            LoadAudioDevices();
        }
        /// <summary>
        /// Sets the default input device.
        /// </summary>
        /// <param name="strInputDevice">The string input device.</param>
        /// <returns>System.Boolean.</returns>
        /// <exception cref="System.InvalidOperationException">Unable to open wave in device</exception>
        public bool SetDefaultInputDevice(string strInputDevice)
        {
            bool blnRetVal = false;
            if (m_enuDeviceEnumerator == null)
            {
                m_enuDeviceEnumerator = new MMDeviceEnumerator();
            }
            else
            {
                m_enuDeviceEnumerator.Dispose();
                m_enuDeviceEnumerator = new MMDeviceEnumerator();
            }

            MMDevice defaultEndpoint = null;

            Globals.clsMxLogging.UpdateActivityLog(940123, "Enter", 4, 4);
            try
            {
                // As in LoadInputDevices, the Console-role default is tried first and
                // WasapiCapture is the fallback; here, failure of both returns false.
                defaultEndpoint = m_enuDeviceEnumerator.GetDefaultAudioEndpoint(DataFlow.Capture, Role.Console);
            }
            catch
            {
                try
                {
                    defaultEndpoint = WasapiCapture.GetDefaultCaptureDevice();
                }
                catch
                {
                    Globals.clsMxLogging.UpdateActivityLog(940112, "There is no audio input device available", 1, 4);
                    return false;
                }
            }
            try
            {
                foreach (MMDevice mic in m_enuDeviceEnumerator.EnumerateAudioEndPoints(DataFlow.Capture,
                    DeviceState.Active))
                {
                    // Matching is by substring of the raw FriendlyName, and the first active
                    // endpoint that matches wins.
                    if (mic.FriendlyName.Contains(strInputDevice))
                    {
                        if (defaultEndpoint.ID != mic.ID)
                        {
                            StopPinkNoise();
                            Globals.clsMxLogging.UpdateActivityLog(940130, "Input device found, Change device to " + strInputDevice, 4, 4);

                            CloseWaveInDevice();
                            // The reload inside SetDefaultAudioEndPoint nulls
                            // m_enuDeviceEnumerator, the enumerator this loop came from. The
                            // branch returns without further iteration, and the finally block
                            // below then finds the field null.
                            SetDefaultAudioEndPoint(mic.ID);

                            //Wave in is created asychnronously to prevent noticeable delays to the user.
                            try
                            {
                                m_thrRecord = new Thread(CreateWaveInDevice);
                                m_thrRecord.Start();
                            }
                            catch (Exception ex)
                            {
                                Globals.clsMxLogging.UpdateActivityLog(940535, "Exception opening Wave In device", 1, ex, 4);
                                // This exception is caught by the catch below, so the caller gets
                                // false rather than an exception.
                                throw new InvalidOperationException("Unable to open wave in device");
                            }

                            StartPinkNoise();
                            return true;
                        }
                        else
                        {
                            Globals.clsMxLogging.UpdateActivityLog(940133, "Input device found " + strInputDevice, 4, 4);
                            // An endpoint that is already the default returns true without
                            // touching wave-in or pink noise.
                            return true;
                        }
                    }
                }
            }
            catch
            {
                return false;
            }
            finally
            {
                if (m_enuDeviceEnumerator != null)
                {
                    m_enuDeviceEnumerator.Dispose();
                    m_enuDeviceEnumerator = null;
                }
            }
            // Reached only when no active endpoint's name contains strInputDevice, so the result
            // is false.
            return blnRetVal;
        }

        #endregion
    }
    #endregion
}
#pragma warning restore 1591
