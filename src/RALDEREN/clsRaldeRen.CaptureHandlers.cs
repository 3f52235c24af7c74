/*
 * Handles the capture device's buffer and stop callbacks for the recorder, routing each incoming
 * PCM buffer by the current dictation type (m_CurrRecType) and the device state. For each buffer
 * the handler may boost the volume in place, keeps a running silence total that raises silence
 * events, raises the 25- and 30-minute notices for Standard jobs, and writes the audio to wave
 * writers, an Opus or Vorbis encoder, or an 8 kHz μ-law stream. On stop, the matching type block
 * flushes writers, computes the overall RMS of m_memWavStream, updates the AGC time counter and
 * sets the state to Stopped. Fields such as m_dblTotalMilliseconds, m_blnSoundDetected,
 * m_blnStartofBuffer and the boost providers persist across calls, so how one buffer is handled
 * depends on the buffers before it.
 */
using System;
using System.Collections.Generic;
using System.Text;
using NAudio.Wave;
using System.Threading;
using NAudio.Wave;
using NAudio.Wave.Compression;
using System.IO;
using NAudio.Wave;
using RALDEREN.Vorbis;
using System.Drawing;
using RALDEREN.Opus;
using RALDEREN.Opus.Oggfile;
using RALDEREN.Vorbis.Enc;
using RALDEREN.Opus.WebmFile;
using System.Timers;
using RALDEREN.Properties;

using Globals;

using RALDEREN;

namespace RALDEREN
{
    public partial class clsRaldeRen : IDisposable
    {
        #region Private Methods

        /// <summary>
        /// Computes the RMS of the audio written to m_memWavStream and stores it in m_dblRMSTotals,
        /// replacing the previous value. It also appends the value to m_lstRMS, creating the list
        /// on first use. Returns false if any step throws. For example, samples 3 and -4 give (9 +
        /// 16) / 2 = 12.5, so the RMS is about 3.54.
        /// </summary>
        private bool CalcRMS()
        {
            // Declared outside the try so the finally block can drop the reference whether the
            // calculation succeeds or throws.
            short[] shtSamples;
            try
            {
                // ToArray copies everything written to the stream so far, so the RMS covers the
                // whole stream and not just the latest buffer; BlockCopy then reads the bytes as
                // 16-bit samples in the machine's byte order.
                byte[] arrbytBuffer = m_memWavStream.ToArray();
                // There are half as many samples as bytes; an odd byte count leaves the
                // destination one byte short, so BlockCopy throws and the catch turns that into a
                // false return.
                shtSamples  = new Int16[arrbytBuffer.Length / 2];
                Buffer.BlockCopy(arrbytBuffer, 0, shtSamples , 0, arrbytBuffer.Length);
                double dblRMSAmount = 0;
                double dblSum = 0;
                double dblRMS;
                // Each sample is squared as a double, so the sum has ample range: 1000 samples at
                // full scale add up to only about 1.07e12.
                for (int i = 0; i < shtSamples.Length; i++)
                {
                    dblSum += Math.Pow(shtSamples[i], 2);
                }
                dblRMSAmount = dblRMSAmount + dblSum;
                // An empty stream gives 0 / 0, which in double arithmetic is NaN rather than an
                // exception, so NaN would be stored, logged and appended.
                dblRMS = Math.Sqrt(dblRMSAmount / shtSamples.Length);
                //Add new RMS to the main one
                m_dblRMSTotals = dblRMS;
                clsMxLogging.UpdateActivityLog(940152, "Calculate RMS on monitor amount : " + m_dblRMSTotals.ToString(), 5, 4);
                // Each successful call adds exactly one value, so the list length equals the
                // number of successful calculations since the list was created.
                if (m_lstRMS != null)
                {
                    m_lstRMS.Add(dblRMS);
                }
                else 
                {
                    m_lstRMS = new List<double>();
                    m_lstRMS.Add(dblRMS);
                }
                return true;
            }
            catch (Exception ex)
            {
                // Callers see only the false return; if the failure comes before the assignment,
                // m_dblRMSTotals keeps its previous value.
                clsMxLogging.UpdateActivityLog(940160, "Exception calculating the RMS for the audio", 1, ex, 4);
                return false;
            }
            finally
            {
                shtSamples = null;
            }
        }

        /// <summary>
        /// Computes the RMS of a whole PCM byte buffer in the same way as CalcRMS, overwrites
        /// m_dblRMSTotals with it and appends it to m_lstAGCRMS. The stop handler calls it once per
        /// stopped Standard, Realtime or Expert job. It has no catch of its own, so an odd-length
        /// buffer, which makes BlockCopy throw, sends the exception to the caller's try block.
        /// </summary>
        private void CalcTotalRMS(byte[] v_buffer)
        {
            short[] shtSamples;
            shtSamples = new Int16[v_buffer.Length / 2];
            Buffer.BlockCopy(v_buffer, 0, shtSamples, 0, v_buffer.Length);
            double dblRMSAmount = 0;
            double dblSum = 0;
            double dblRMS;
            for (int i = 0; i < shtSamples.Length; i++)
            {
                dblSum += Math.Pow(shtSamples[i], 2);
            }
            dblRMSAmount = dblRMSAmount + dblSum;
            // For samples 100, -100, 100, -100 the mean square is 10000 and the RMS is 100; an
            // empty buffer gives NaN.
            dblRMS = Math.Sqrt(dblRMSAmount / shtSamples.Length);
            //Add new RMS to the main one
            m_dblRMSTotals = dblRMS;
            // Logged at level 2 together with the byte length; if the buffer is 16 kHz 16-bit
            // mono, as the stop handler assumes, 64000 bytes is two seconds of audio.
            clsMxLogging.UpdateActivityLog(940153, "Completed Dictation RMS (overall audio level):=" + m_dblRMSTotals.ToString() + ", Length:=" + v_buffer.Length.ToString() + " bytes", 2, 4);
            //Add new RMS to the main processing file RMS
            if (m_lstAGCRMS != null)
            {
                m_lstAGCRMS.Add(dblRMS);
            }
            else
            {
                m_lstAGCRMS = new List<double>();
                m_lstAGCRMS.Add(dblRMS);
            }
        }

        /// <summary>
        /// Runs for every captured buffer. Only the first e.BytesRecorded bytes of e.Buffer hold
        /// new audio, and each writer below is given that count. Exceptions in the branches are
        /// caught, logged and reported through RaiseErrorCondition rather than passed back to the
        /// capture device.
        /// </summary>
        private void OnDataAvailable(object sender, WaveInEventArgs e)
        {
            // If true continue to record, use to limit time if not live
            bool blnContinueRecording = true;
            try
            {
                // Logged at level 6 for every buffer, before any filtering by state or type.
                clsMxLogging.UpdateActivityLog(940011, "Bytes Recorded: " + e.BytesRecorded.ToString() + " Type: " + m_CurrRecType.ToString(), 6, 4);
                // Listening, check sate and write to stream
                if (m_CurrRecType == Globals.DictationType.Listening || m_blnListenActive == true)
                {
                    if (DeviceAudioState == Globals.AudioState.Listening || m_blnListenActive == true)
                    {               
                        clsMxLogging.UpdateActivityLog(940313, "Listening", 6, 4);
                        // Listening to Dictation
                        if (m_memLstnWriter != null)
                        {
                            // Flushed after each buffer so the listen stream holds all audio
                            // received so far.
                            m_memLstnWriter.Write(e.Buffer, 0, e.BytesRecorded);
                            m_memLstnWriter.Flush();
                        }
                    }
                }
                // Any other state ends the call here and also skips the level update at the end;
                // the listen write above has already happened by this point.
                if (DeviceAudioState != Globals.AudioState.Recording && DeviceAudioState != Globals.AudioState.Monitoring)
                {
                    clsMxLogging.UpdateActivityLog(940640, "Device state not in Recording or Monitoring state - " + DeviceAudioState.ToString(), 4, 4);
                    return;
                }                
                //Standard Recording
                if (m_CurrRecType == Globals.DictationType.Standard)
                {                    
                    try
                    {
                        //Add boost if needed
                        if (m_blnBoost)
                        {
                            // The boost chain is built once and then reused: samples go into the
                            // buffered provider, then the volume provider reads the same number of
                            // bytes back into e.Buffer and replaces the raw audio in place.
                            // Everything after this step, including the silence checks and all
                            // writers, sees the boosted samples.
                            if (m_bufferedWaveProvider == null)
                            {
                                m_bufferedWaveProvider = new BufferedWaveProvider(new WaveFormat(16000, 16, 1));
                            }

                            if (m_volumeWaveProvider16 == null)
                            {
                                m_volumeWaveProvider16 = new VolumeWaveProvider16(m_bufferedWaveProvider);
                                // The boost level is read only when the provider is first created,
                                // so a later change to m_fltBoostLevel has no effect while this
                                // provider exists.
                                m_volumeWaveProvider16.Volume = m_fltBoostLevel;
                            }

                            if (e.Buffer != null)
                            {
                                m_bufferedWaveProvider.AddSamples(e.Buffer, 0, e.BytesRecorded);
                                // Reads back exactly the bytes just added: with 3200 bytes in,
                                // 3200 scaled bytes overwrite the start of e.Buffer and the
                                // buffered samples are consumed.
                                m_volumeWaveProvider16.Read(e.Buffer, 0, e.BytesRecorded);
                            }
                        }
                        clsMxLogging.UpdateActivityLog(940639, "Enter: Device state - " + DeviceAudioState.ToString(), 4 , 4);
                        // Checked after the boost step, which skips a null buffer by itself; a
                        // null buffer ends the call with no write and no level update.
                        if (e.Buffer == null)
                        {
                            clsMxLogging.UpdateActivityLog(940644, "Data buffer is null", 2, 4);
                            return;
                        }
                        byte[] BufferWithBoost = e.Buffer;
                        double dblbufferSilenceMS = 0;
                        // A result of 0 from CheckSilence resets the running total; any other
                        // value is added to it in one of the two branches below.
                        dblbufferSilenceMS = CheckSilence(BufferWithBoost);
                        if (dblbufferSilenceMS == 0)
                        {
                            m_dblTotalMilliseconds = 0;
                        }else if (m_intPosition == 0 && m_blnSoundDetected == false)
                        {                            
                            m_blnStartofBuffer = true;
                            m_dblTotalMilliseconds = m_dblTotalMilliseconds + dblbufferSilenceMS;
                        }
                        else 
                        {
                            m_dblTotalMilliseconds = m_dblTotalMilliseconds + dblbufferSilenceMS;
                        }

                        if (m_blnSoundDetected == true)
                        {
                            m_blnStartofBuffer = false;
                        }

                        // These are exact comparisons on a double, so they fire only when the
                        // total lands exactly on a threshold; with buffers that add 100 ms each
                        // and a threshold of 3000, the 30th silent buffer in a row fires it, while
                        // a total that steps past the value never does.
                        if (m_dblTotalMilliseconds == m_intInitialSilenceMSMsg1 || m_dblTotalMilliseconds == m_intInitialSilenceMSMsg2)
                        {
                            if (m_blnSoundDetected == false && m_blnStartofBuffer == true)
                            {
                                //This is used to raise continuing events every 3 seconds
                                this.RaiseSilenceDetected(1);
                            }
                        }

                        // Event 2 has two triggers: leading silence that reaches
                        // m_intMaxInitialSilenceMS before any sound, or silence after sound that
                        // reaches m_intMaxSilenceMS; the m_blnStartofBuffer test keeps each limit
                        // to its own phase.
                        if (((m_dblTotalMilliseconds == m_intMaxInitialSilenceMS) && m_blnSoundDetected == false && m_blnStartofBuffer == true) ||
                            ((m_dblTotalMilliseconds == m_intMaxSilenceMS) && m_blnSoundDetected == true && m_blnStartofBuffer == false))
                        {
                            clsMxLogging.UpdateActivityLog(940214, "Silence time : " + m_dblTotalMilliseconds.ToString(), 4, 4);
                            this.RaiseSilenceDetected(2);
                        }
                        TimeSpan lengthofBuffer;
                        if (m_memWriter != null)
                        {
                            // Duration of e.Buffer.Length bytes at the writer's byte rate; for 16
                            // kHz 16-bit mono that rate is 32000 bytes per second, so 3200 bytes
                            // is 100 ms.
                            lengthofBuffer = TimeSpan.FromSeconds((double)e.Buffer.Length / (double)this.m_memWriter.WaveFormat.AverageBytesPerSecond);
                        }
                        else
                        {
                            // Without a writer the same 16 kHz 16-bit mono format is assumed,
                            // which gives the same 32000 bytes per second.
                            lengthofBuffer = TimeSpan.FromSeconds((double)e.Buffer.Length / (double)new WaveFormat(16000, 16, 1).AverageBytesPerSecond);
                        }
                        TimeSpan ttRem = new TimeSpan();
                        TimeSpan ttMain = new TimeSpan();
                        TimeSpan ttAllFiles = new TimeSpan();
                        //Total insert file time to 
                        TimeSpan ttTotalTime = new TimeSpan();
                        double dblTotMillisecondsCheck = 0;
                        // In insert mode the pending insert audio in m_memRemWriter counts toward
                        // the total; otherwise it adds nothing.
                        if (m_memRemWriter != null && this.InsertMode == true)
                        {
                            ttRem = TimeSpan.FromSeconds((double)m_memRemWriter.Length / (double)m_memRemWriter.WaveFormat.AverageBytesPerSecond);
                        }
                        else
                        {
                            ttRem = TimeSpan.FromMilliseconds(0);
                        }
                        // The all-files total is the source's full length plus the insert audio
                        // plus this buffer, so a 20-minute source with 4 minutes of insert and a
                        // 100 ms buffer gives 24:00.1; with m_rawSource null this total and ttMain
                        // both stay zero, and neither time notice below can fire.
                        if (m_rawSource != null)
                        {
                            dblTotMillisecondsCheck = m_rawSource.TotalTime.TotalMilliseconds + ttRem.TotalMilliseconds + lengthofBuffer.TotalMilliseconds;
                        }
                        ttAllFiles = TimeSpan.FromMilliseconds(dblTotMillisecondsCheck);
                        if (m_rawSource != null)
                        {
                            // Outside insert mode only the current position plus this buffer
                            // counts, so any audio past that position is left out of the length.
                            ttMain = TimeSpan.FromMilliseconds(m_rawSource.CurrentTime.TotalMilliseconds + lengthofBuffer.TotalMilliseconds);
                        }
                        if (this.InsertMode == false)
                        {
                            ttTotalTime = ttMain;
                        }
                        else
                        {
                            ttTotalTime = ttAllFiles;
                        }
                        // Raise event if recording type is standard and length is 25 minutes, this is used to give  user ability to continue  or stop recording 
                        if (this.m_CurrRecType == Globals.DictationType.Standard && ttTotalTime.Minutes == 25 && ttTotalTime.Seconds < 1 && ttTotalTime.Milliseconds <= 100)
                        {
                            clsMxLogging.UpdateActivityLog(940373, "Standard recording is at 25 minutes: " + m_intLength.ToString(), 4, 4);
                            this.RaiseStandardJobLengthNotice(1);
                        }
                        // Raise event if recording type is standard and length is 30 minutes stop the recording      
                        if (this.m_CurrRecType == Globals.DictationType.Standard && ttTotalTime.Minutes >= 30 && this.m_blnTimeLimitReached == false)
                        {
                            m_blnTimeLimitReached = true;
                            clsMxLogging.UpdateActivityLog(940384, "Standard recording is at 30 minutes, stop the recording: " + m_intLength.ToString(), 4, 4);
                            this.RaiseStandardJobLengthNotice(2);
                            blnContinueRecording = false;
                        }
                        // Both writers get the same, possibly boosted, bytes and are flushed on
                        // every buffer, so the file copy and the memory copy stay in step.
                        if (m_waveWriter != null)
                        {
                            this.m_waveWriter.Write(e.Buffer, 0, e.BytesRecorded);
                            this.m_waveWriter.Flush();
                        }
                        if (m_memWriter != null)
                        {                           
                            m_memWriter.Write(e.Buffer, 0, e.BytesRecorded);
                            m_memWriter.Flush();
                        }
                        if (blnContinueRecording == true)
                        {
                            this.ProcessPositionInformation(false);
                        }
                    }
                    catch (Exception ex)
                    {
                        // After this catch, flow continues to the shared level update at the end
                        // of the method.
                        clsMxLogging.UpdateActivityLog(940304, "A problem was encountered while recording a Standard dictation:  " 
                                                      + this.m_strOutFilename.ToString(), 1, ex, 4);
                        RaldeRenException wavInExceptionMsg = new RaldeRenException("Exception during the PCM buffer processing", ex);
                        this.RaiseErrorCondition(wavInExceptionMsg);
                    }
                }
                //Local Shortctu Streaming
                if (m_CurrRecType == Globals.DictationType.LocalShortcutStreaming)
                {
                    try
                    {
                        // No boost is applied in this branch; the raw buffer goes to m_memCmdStrm
                        // and, if one exists, to m_memWriter.
                        if (e.Buffer == null)
                        {
                            clsMxLogging.UpdateActivityLog(940643, "Data buffer is null", 2, 4);   
                            return;
                        }
                        byte[] BufferWithBoost = e.Buffer;
                        clsMxLogging.UpdateActivityLog(940312, "Enter: Device state - " + DeviceAudioState.ToString(), 4, 4);                                                
                        // Unlike m_memWriter, this stream is written for every buffer without a
                        // flush.
                        m_memCmdStrm.Write(e.Buffer, 0, e.BytesRecorded);                 
                        if (m_memWriter != null)
                        {
                            m_memWriter.Write(e.Buffer, 0, e.BytesRecorded);
                            m_memWriter.Flush();
                        }
                    }
                    catch (Exception ex)
                    {
                        clsMxLogging.UpdateActivityLog(940311, 
                            "A problem was encountered while recording a Local Shortcut " + m_strOutFilename.ToString(), 1, ex, 4);
                        RaldeRenException wavInExceptionMsg = new RaldeRenException("Exception processing the PCM wave buffer", ex);
                        this.RaiseErrorCondition(wavInExceptionMsg);
                    }
                }
                //Realtime Recording
                else if (m_CurrRecType == Globals.DictationType.Realtime)
                {
                    // Realtime shares the boost and silence handling of Standard but has no time
                    // limits, and it sends audio to a streaming encoder instead of a wave file
                    // writer.
                    try
                    {
                        //Add boost if needed
                        if (m_blnBoost)
                        {
                            if (m_bufferedWaveProvider == null)
                            {
                                m_bufferedWaveProvider = new BufferedWaveProvider(new WaveFormat(16000, 16, 1));
                            }

                            if (m_volumeWaveProvider16 == null)
                            {
                                m_volumeWaveProvider16 = new VolumeWaveProvider16(m_bufferedWaveProvider);
                                m_volumeWaveProvider16.Volume = m_fltBoostLevel;
                            }

                            if (e.Buffer != null)
                            {
                                m_bufferedWaveProvider.AddSamples(e.Buffer, 0, e.BytesRecorded);
                                m_volumeWaveProvider16.Read(e.Buffer, 0, e.BytesRecorded);
                            }
                        }
                        if (e.Buffer == null)
                        {
                            clsMxLogging.UpdateActivityLog(940642, "Data buffer is null", 2, 4);
                            return;
                        }
                        byte[] BufferWithBoost = e.Buffer;
                        double dblbufferSilenceMS = 0;
                        clsMxLogging.UpdateActivityLog(940037, "Enter: Device state - " + DeviceAudioState.ToString(), 4, 4);
                        dblbufferSilenceMS = CheckSilence(BufferWithBoost);
                        // Same silence handling as the Standard branch, using the same
                        // m_dblTotalMilliseconds, m_blnStartofBuffer and thresholds.
                        if (dblbufferSilenceMS == 0)
                        {
                            m_dblTotalMilliseconds = 0;
                        }
                        else if (m_intPosition == 0 && m_blnSoundDetected == false)
                        {
                            m_blnStartofBuffer = true;
                            m_dblTotalMilliseconds = m_dblTotalMilliseconds + dblbufferSilenceMS;
                        }
                        else
                        {
                            m_dblTotalMilliseconds = m_dblTotalMilliseconds + dblbufferSilenceMS;
                        }
                        if (m_blnSoundDetected == true)
                        {
                            m_blnStartofBuffer = false;
                        }                        
                        if (m_dblTotalMilliseconds == m_intInitialSilenceMSMsg1 || m_dblTotalMilliseconds == m_intInitialSilenceMSMsg2)
                        {
                            if (m_blnSoundDetected == false && m_blnStartofBuffer == true)
                            {
                                //This is used to raise continuing events every 3 seconds
                                this.RaiseSilenceDetected(1);
                            }
                        }

                        if (((m_dblTotalMilliseconds == m_intMaxInitialSilenceMS) && m_blnSoundDetected == false && m_blnStartofBuffer == true) ||
                            ((m_dblTotalMilliseconds == m_intMaxSilenceMS) && m_blnSoundDetected == true && m_blnStartofBuffer == false))
                        {
                            clsMxLogging.UpdateActivityLog(940214, "Silence time : " + m_dblTotalMilliseconds.ToString(), 4, 4);
                            this.RaiseSilenceDetected(2);
                        }                       
                        if (m_memWriter != null)
                        {
                            m_memWriter.Write(e.Buffer, 0, e.BytesRecorded);
                            m_memWriter.Flush();
                        }
                        // PCM has already gone to m_memWriter; the encoder is WebM Opus when
                        // m_blnUseWebmAudio is set and Ogg Vorbis otherwise.
                        if (m_blnUseWebmAudio)
                        {
                            byte[] shortedBuffer = e.Buffer;
                            // Once the WebM writer is finalized, neither buffers nor queued
                            // commands are written, and any queued commands stay in
                            // qNonVocalQueue.
                            if (!m_WebmOpusOut.IsFinalized)
                            {
                                m_WebmOpusOut.WriteSamples(shortedBuffer, 0, e.BytesRecorded);
                                // Pending non-vocal commands are drained after the buffer's
                                // samples, so each marker sound lands at that buffer's end in the
                                // stream; command values other than NextField, NextCheck and
                                // PrevCheck all map to the prevfield sound.
                                while (qNonVocalQueue.Count > 0)
                                {
                                    int intCommandType = qNonVocalQueue.Dequeue();
                                    byte[] NonvocalBytes;
                                    if (intCommandType == Convert.ToInt32(Globals.CommandType.NextField))
                                    {
                                        NonvocalBytes = Resources.nextfield;
                                    }
                                    else if (intCommandType == Convert.ToInt32(Globals.CommandType.NextCheck))
                                    {
                                        NonvocalBytes = Resources.nextcheck;
                                    }
                                    else if (intCommandType == Convert.ToInt32(Globals.CommandType.PrevCheck))
                                    {
                                        NonvocalBytes = Resources.prevcheck;
                                    }
                                    else
                                    {
                                        NonvocalBytes = Resources.prevfield;
                                    }
                                    // The whole resource array is written as samples, so its
                                    // length decides how much marker audio is inserted.
                                    m_WebmOpusOut.WriteSamples(NonvocalBytes, 0, NonvocalBytes.Length);
                                }
                            }
                        }
                        else
                        {
                            // Once m_blnEncoderFinished is set, nothing more is encoded; before
                            // that, each buffer runs WaitForEncodingToFinish(true), then the
                            // encode of the recorded bytes, then FlushOgg, in that order.
                            if (!m_blnEncoderFinished)
                            {
                                this.WaitForEncodingToFinish(true);
                                this.EncodeOggBuffer(e.Buffer, e.BytesRecorded);
                                m_encoderState.FlushOgg();
                                clsMxLogging.UpdateActivityLog(940198, "Current Ogg Stream Size:=" + m_memOGGStream.Length.ToString(), 4, 4);
                            }
                        }
                        // The level is taken here and again by the call after the type branches,
                        // so the Realtime branch computes it twice per buffer.
                        GetRecordingLevel(e);
                        this.ProcessPositionInformation(false);
                    }
                    catch (Exception ex)
                    {
                        clsMxLogging.UpdateActivityLog(940022, "A problem was encountered during a Realtime recording " 
                                                      + this.m_strOutFilename.ToString(), 1, ex, 4);
                        RaldeRenException wavInExceptionMsg = new RaldeRenException("Exception processing the PCM buffer", ex);
                        this.RaiseErrorCondition(wavInExceptionMsg);
                    }
                }
                else if (m_CurrRecType == Globals.DictationType.Shortcut)
                {
                    //Server Shortcuts
                    try
                    {
                        //Add boost if needed
                        if (m_blnBoost)
                        {
                            // The Shortcut branch boosts the buffer in the same way as the other
                            // branches, sharing the same two provider fields.
                            if (m_bufferedWaveProvider == null)
                            {
                                m_bufferedWaveProvider = new BufferedWaveProvider(new WaveFormat(16000, 16, 1));
                            }

                            if (m_volumeWaveProvider16 == null)
                            {
                                m_volumeWaveProvider16 = new VolumeWaveProvider16(m_bufferedWaveProvider);
                                m_volumeWaveProvider16.Volume = m_fltBoostLevel;
                            }

                            if (e.Buffer != null)
                            {
                                m_bufferedWaveProvider.AddSamples(e.Buffer, 0, e.BytesRecorded);
                                m_volumeWaveProvider16.Read(e.Buffer, 0, e.BytesRecorded);
                            }
                        }
                        if (e.Buffer == null)
                        {
                            clsMxLogging.UpdateActivityLog(940641, "Data buffer is null", 2, 4);
                            return;
                        }
                        byte[] BufferWithBoost = e.Buffer;
                        double dblbufferSilenceMS = 0;
                        clsMxLogging.UpdateActivityLog(940576, "Enter: Device state - " + DeviceAudioState.ToString(), 4, 4);
                        dblbufferSilenceMS = CheckSilence(BufferWithBoost);
                        // Silence handling here is different: a silent buffer that follows
                        // detected sound resets the total to 0 and clears m_blnSoundDetected, so
                        // counting starts only with the next silent buffer.
                        if (dblbufferSilenceMS == 0)
                        {
                            m_dblTotalMilliseconds = 0;
                        }
                        else if (m_blnSoundDetected == true)
                        {
                            m_dblTotalMilliseconds = 0;
                            m_blnSoundDetected = false;
                        }
                        else
                        {
                            m_dblTotalMilliseconds = m_dblTotalMilliseconds + dblbufferSilenceMS;
                        }
                        // Fires only when the total equals 3000 exactly, for example after 30
                        // silent buffers of 100 ms each, and this branch uses event code 3.
                        if (m_dblTotalMilliseconds == 3000) // 3 seconds introduced as a lag time by the client
                        {
                            // Silence detected:                      
                            this.RaiseSilenceDetected(3);
                        } 
                        if (m_memWriter != null)
                        {
                            //***** Shortcuts use the 8 khz codec to reduce the network traffic
                            int outputBytes = 0;
                            // A new 16 kHz to 8 kHz ACM converter is created and disposed for
                            // every buffer, so no converter state carries over from one buffer to
                            // the next.
                            AcmStream converter = new AcmStream(new WaveFormat(16000, 16, 1), new WaveFormat(8000, 16, 1));
                            // The recorded part of the buffer is copied in, so it must fit in
                            // converter.SourceBuffer.
                            Buffer.BlockCopy(BufferWithBoost, 0, converter.SourceBuffer, 0, e.BytesRecorded);
                            // Convert returns the number of bytes written to DestBuffer, and the
                            // out value reports how many source bytes were used; halving the rate
                            // roughly halves the bytes, so 3200 bytes (100 ms) become about 1600.
                            int nrConverted = converter.Convert(e.BytesRecorded, out outputBytes);
                            byte[] convertedBytes = new byte[nrConverted];
                            Buffer.BlockCopy(converter.DestBuffer, 0, convertedBytes, 0, nrConverted);
                            // Disposed only after the output has been copied out, because
                            // DestBuffer belongs to the converter.
                            converter.Dispose();
                            // **********************************
                            byte[] convertedBytesULAW = Globals.uLawCodec.Encode(convertedBytes, 0, convertedBytes.Length);
                            // m_memWriter receives the output of Globals.uLawCodec.Encode for the
                            // 8 kHz audio here, not the 16 kHz PCM that the other branches write.
                            m_memWriter.Write(convertedBytesULAW, 0, convertedBytesULAW.Length);
                            m_memWriter.Flush();
                        }
                    }
                    catch (Exception ex)
                    {
                        clsMxLogging.UpdateActivityLog(940264, "A problem was encountered while recording a Server shortcut " 
                                                      + this.m_strOutFilename.ToString(), 1, ex, 4);
                        RaldeRenException wavInExceptionMsg = new RaldeRenException("Exception during the PCM buffer processing", ex);
                        this.RaiseErrorCondition(wavInExceptionMsg);
                    }
                }
                else if (m_CurrRecType == Globals.DictationType.Expert)
                {
                    // Exprt mode recording
                    try
                    {
                        // Expert mode applies no boost and no silence tracking; it only encodes
                        // and writes.
                        clsMxLogging.UpdateActivityLog(940263, "Bytes Recorded: " + e.BytesRecorded.ToString(), 4, 4);
                        // In the Listening state only the raw PCM is stored in m_memWriter, and
                        // the encoders, the wave file and the position update are skipped.
                        if (DeviceAudioState != Globals.AudioState.Listening)
                        {
                            // Encoders are chosen in the order Ogg Opus, WebM Opus, Ogg Vorbis, so
                            // if both Opus flags are set, only the Ogg stream receives audio.
                            if (m_blnUseOPUS == true)
                            {
                                byte[] shortedBuffer = e.Buffer;
                                if (!m_OggOpusOut.IsFinalized)
                                {
                                    m_OggOpusOut.WriteSamples(shortedBuffer, 0, e.BytesRecorded);

                                    // Same command-to-sound mapping as the Realtime WebM path,
                                    // written here into the Ogg Opus stream after this buffer's
                                    // samples.
                                    while (qNonVocalQueue.Count > 0)
                                    {
                                        int intCommandType = qNonVocalQueue.Dequeue();
                                        byte[] NonvocalBytes;
                                        if (intCommandType == Convert.ToInt32(Globals.CommandType.NextField))
                                        {
                                            NonvocalBytes = Resources.nextfield;
                                        }
                                        else if (intCommandType == Convert.ToInt32(Globals.CommandType.NextCheck))
                                        {
                                            NonvocalBytes = Resources.nextcheck;
                                        }
                                        else if (intCommandType == Convert.ToInt32(Globals.CommandType.PrevCheck))
                                        {
                                            NonvocalBytes = Resources.prevcheck;
                                        }
                                        else
                                        {
                                            NonvocalBytes = Resources.prevfield;
                                        }
                                        m_OggOpusOut.WriteSamples(NonvocalBytes, 0, NonvocalBytes.Length);                                        
                                    }
                                }
                            }
                            else if (m_blnUseWebmAudio == true)
                            {
                                byte[] shortedBuffer = e.Buffer;
                                if (!m_WebmOpusOut.IsFinalized)
                                {
                                    m_WebmOpusOut.WriteSamples(shortedBuffer, 0, e.BytesRecorded);
                                    while (qNonVocalQueue.Count > 0)
                                    {
                                        int intCommandType = qNonVocalQueue.Dequeue();
                                        byte[] NonvocalBytes;
                                        if (intCommandType == Convert.ToInt32(Globals.CommandType.NextField))
                                        {
                                            NonvocalBytes = Resources.nextfield;
                                        }
                                        else if (intCommandType == Convert.ToInt32(Globals.CommandType.NextCheck))
                                        {
                                            NonvocalBytes = Resources.nextcheck;
                                        }
                                        else if (intCommandType == Convert.ToInt32(Globals.CommandType.PrevCheck))
                                        {
                                            NonvocalBytes = Resources.prevcheck;
                                        }
                                        else
                                        {
                                            NonvocalBytes = Resources.prevfield;
                                        }
                                        m_WebmOpusOut.WriteSamples(NonvocalBytes, 0, NonvocalBytes.Length);
                                    }
                                }
                            }
                            else
                            {
                                // Vorbis
                                if (!m_blnEncoderFinished)
                                {
                                    // The Vorbis path runs the same wait, encode and flush
                                    // sequence as in Realtime, and it stops once
                                    // m_blnEncoderFinished is set.
                                    this.WaitForEncodingToFinish(true);
                                    this.EncodeOggBuffer(e.Buffer, e.BytesRecorded);
                                    m_encoderState.FlushOgg();
                                    clsMxLogging.UpdateActivityLog(940198, "Current Ogg Stream Size:=" + m_memOGGStream.Length.ToString(), 4, 4);
                                }
                            }
                            //Write wav files
                            if (m_waveWriter != null)
                            {
                                // The PCM copies are written after encoding, from the same bytes
                                // the encoder received.
                                m_waveWriter.Write(e.Buffer, 0, e.BytesRecorded);
                                m_waveWriter.Flush();
                            }
                            if (m_memWriter != null)
                            {
                                m_memWriter.Write(e.Buffer, 0, e.BytesRecorded);
                                m_memWriter.Flush();
                            }
                            this.ProcessPositionInformation(false);
                        }
                        else
                        {
                            clsMxLogging.UpdateActivityLog(940343, "Listening", 4, 4);
                            if (m_memWriter != null)
                            {
                                m_memWriter.Write(e.Buffer, 0, e.BytesRecorded);
                                m_memWriter.Flush();
                            }
                        }
                        // As in Realtime, the level is also taken after the type branches, so
                        // Expert computes it twice per buffer.
                        GetRecordingLevel(e);
                    }
                    catch (Exception ex)
                    {
                        // The catch turns Expert failures into an error event, and flow continues
                        // to the shared level update.
                        clsMxLogging.UpdateActivityLog(940662, "A problem was encountered while recording an Expert recording " 
                                                      + this.m_strOutFilename.ToString(), 1, ex, 4);
                        RaldeRenException wavInExceptionMsg = new RaldeRenException("Exception during the PCM buffer processing", ex);
                        this.RaiseErrorCondition(wavInExceptionMsg);
                    }
                }
                else if (m_CurrRecType == Globals.DictationType.Tuning)
                {
                    //Add boost if needed
                    if (m_blnBoost)
                    {
                        // The Tuning branch has no inner try, so its failures fall through to the
                        // outer catch.
                        if (m_bufferedWaveProvider == null)
                        {
                            m_bufferedWaveProvider = new BufferedWaveProvider(new WaveFormat(16000, 16, 1));
                        }

                        if (m_volumeWaveProvider16 == null)
                        {
                            m_volumeWaveProvider16 = new VolumeWaveProvider16(m_bufferedWaveProvider);
                            m_volumeWaveProvider16.Volume = m_fltBoostLevel;
                        }

                        if (e.Buffer != null)
                        {
                            m_bufferedWaveProvider.AddSamples(e.Buffer, 0, e.BytesRecorded);
                            m_volumeWaveProvider16.Read(e.Buffer, 0, e.BytesRecorded);
                        }
                    }
                    if (e.Buffer == null)
                    {
                        clsMxLogging.UpdateActivityLog(940645, "Data buffer is null", 2, 4);
                        return;
                    }
                    // Tuning recording, Vol didn't need the complexity of callback
                    byte[] BufferWithBoost = e.Buffer;
                    // Each pair of bytes is one little-endian signed 16-bit sample, and dividing
                    // by 32768 maps it into [-1, 1): bytes 0x00 0x40 give 16384, which is 0.5, and
                    // bytes 0x00 0x80 give -32768, which is -1.0.
                    for (int index = 0; index < e.BytesRecorded; index += 2)
                    {
                        float sample = (short)((BufferWithBoost[index + 1] << 8) |
                                                    BufferWithBoost[index + 0]);
                        float sampleFloat = sample / 32768.0F;
                        // VolumeAggregator receives every sample in the recorded part of the
                        // buffer, after any boost.
                        VolumeAggregator.Add(sampleFloat);
                    }

                    if (m_memWriter != null)
                    {
                        m_memWriter.Write(e.Buffer, 0, e.BytesRecorded);
                        m_memWriter.Flush();
                    }
                }
                //Do VU monitoring if in recording mode
                GetRecordingLevel(e);
            }
            catch (Exception ex)
            {
                // Shared catch for the code outside the per-type try blocks, such as the listen
                // write, the state check and the Tuning branch; its message mentions tuning
                // whatever the type is.
                clsMxLogging.UpdateActivityLog(940314, "A problem was encountered while tuning " + this.m_strOutFilename.ToString(), 1, ex, 4);
                RaldeRenException wavInExceptionMsg = new RaldeRenException("Exception processing the PCM buffer", ex);
                this.RaiseErrorCondition(wavInExceptionMsg);
            }
        }

        /// <summary>
        /// Runs when capture stops. A start failure is handled first by restarting the device, and
        /// then each dictation type's block does its own finalization; some blocks only set the
        /// state to Stopped and report errors, while Standard, Realtime and Expert also compute RMS
        /// from m_memWavStream.
        /// </summary>
        private void OnRecordingStopped(object sender, StoppedEventArgs e)
        {
            //Used for length
            double dblAmtSeconds = 0;
            //Processes recording stop actions for each recording type
            //Channel initialization error       
            if (e.Exception != null && e.Exception.Message == "Recording did not start")
            {
                this.ResetInputDevice();
                clsMxLogging.UpdateActivityLog(940023, "The recording thread did not process data ", 1, e.Exception, 4);
                this.m_thrRecord = new Thread(this.CreateWaveInDevice);
                this.m_thrRecord.Start();
                RaldeRenException wavInExceptionMsg = new RaldeRenException("The recording thread did not process data ", e.Exception);
                this.RaiseErrorCondition(wavInExceptionMsg);
            }
            //Standard Recording
            if (m_CurrRecType == Globals.DictationType.Standard)
            {
                try
                {
                    // Cleared first so the next Standard recording can reach the 30-minute stop
                    // again.
                    m_blnTimeLimitReached = false;
                    //Log if we have an exception report it
                    if (e.Exception != null)
                    {
                        clsMxLogging.UpdateActivityLog(940019, "A problem was encountered while recording " + this.m_strOutFilename.ToString(), 1, e.Exception, 4);
                        RaldeRenException wavInExceptionMsg = new RaldeRenException("MultiMedia exception raised during recording.", e.Exception);
                        this.RaiseErrorCondition(wavInExceptionMsg);
                    }
                    if (m_memWavStream != null)
                    {
                        // The overall RMS of the whole job is appended to m_lstAGCRMS before the
                        // AGC timing is updated.
                        CalcTotalRMS(m_memWavStream.ToArray());
                        // dblAmtSeconds holds seconds, since TotalSeconds is used. For
                        // example, a stream twice the format's byte rate gives 2.
                        dblAmtSeconds = TimeSpan.FromSeconds((double)m_memWavStream.Length / (double)new WaveFormat(16000, 16, 1).AverageBytesPerSecond).TotalSeconds;
                        
                        // The AGC counter adds up recorded seconds. The first stop
                        // (m_dblPrvAGCcounter of 0) always counts, and later stops count only if
                        // the stream grew by more than AGCBASECHECK since the last counted length.
                        // The full length is added, not the growth: with a previous 10 s, a new 25
                        // s and a check of 5, 25 is added and becomes the new previous value.
                        if (m_dblPrvAGCcounter == 0)
                        {
                            m_dblAGCcounter = m_dblAGCcounter + dblAmtSeconds;
                            m_dblPrvAGCcounter = dblAmtSeconds;
                        }
                        else
                        {                            
                            if (dblAmtSeconds - m_dblPrvAGCcounter > AGCBASECHECK)
                            {
                                m_dblAGCcounter = m_dblAGCcounter + dblAmtSeconds;
                                m_dblPrvAGCcounter = dblAmtSeconds;
                            }
                        }
                    }
                    // A return of 0 raises nothing; any other value is raised as the new level.
                    double dblNewLevel = CheckAGCProcess();
                    if (dblNewLevel != 0)
                    {
                        RaiseAGCLevelChange(dblNewLevel);
                    }
                    // The state becomes Stopped only if every step above succeeded, because an
                    // exception skips this assignment.
                    DeviceAudioState = Globals.AudioState.Stopped;                    
                }
                catch (Exception ex)
                {
                    clsMxLogging.UpdateActivityLog(940013, "A problem was encountered while recording " + this.m_strOutFilename.ToString(), 1, ex, 4);
                    RaldeRenException wavInExceptionMsg = new RaldeRenException("Exception in the recording stop event", ex);
                    this.RaiseErrorCondition(wavInExceptionMsg);
                }
                // Outside the try, so this step runs even when the stop processing above has
                // failed.
                if (IsCitrixAudio == false)
                {
                   StartPinkNoise();
                }
            }
            //Local Shortcut Streaming *********************
            if (m_CurrRecType == Globals.DictationType.LocalShortcutStreaming)
            {
                try
                {
                    clsMxLogging.UpdateActivityLog(940340, "Enter", 4, 4);
                    // Here the state is set before the exception check, so a device error still
                    // leaves the state as Stopped.
                    DeviceAudioState = Globals.AudioState.Stopped;
                    if (e.Exception != null)
                    {
                        clsMxLogging.UpdateActivityLog(940341, "A problem was encountered during ASR wave processing " + this.m_strOutFilename.ToString(), 1, e.Exception, 4);
                        RaldeRenException wavInExceptionMsg = new RaldeRenException("MultiMedia exception raised during recording for ASR", e.Exception);
                        this.RaiseErrorCondition(wavInExceptionMsg);
                    }                    
                }
                catch (Exception ex)
                {
                    clsMxLogging.UpdateActivityLog(940342, "A problem was encountered during ASR wave processing " + this.m_strOutFilename.ToString(), 1, ex, 4);
                    RaldeRenException wavInExceptionMsg = new RaldeRenException("Exception stopping recording of ASR", ex);
                    this.RaiseErrorCondition(wavInExceptionMsg);
                } 
            }
            //Server Shortcut
            if (m_CurrRecType == Globals.DictationType.Shortcut)
            {
                try
                {
                    // Only the state change and error reporting happen here; the μ-law data
                    // already written stays in m_memWriter.
                    DeviceAudioState = Globals.AudioState.Stopped;
                    if (e.Exception != null)
                    {
                        clsMxLogging.UpdateActivityLog(940356, "A problem was encountered during u-law processing " + this.m_strOutFilename.ToString(), 1, e.Exception, 4);
                        RaldeRenException wavInExceptionMsg = new RaldeRenException("MultiMedia exception raised during recording for uLaw", e.Exception);
                        this.RaiseErrorCondition(wavInExceptionMsg);
                    }
                }
                catch (Exception ex)
                {
                    clsMxLogging.UpdateActivityLog(940357, "A problem was encountered during u-law processing " + this.m_strOutFilename.ToString(), 1, ex, 4);
                    RaldeRenException wavInExceptionMsg = new RaldeRenException("Exception stopping recording of uLaw", ex);
                    this.RaiseErrorCondition(wavInExceptionMsg);
                } 
            }
            //Realtime recording
            if (m_CurrRecType == Globals.DictationType.Realtime)
            {
                try
                {
                    clsMxLogging.UpdateActivityLog(940036, "Enter", 4, 4);
                    if (m_memWriter != null)
                    {
                        // Pending writer data is flushed before the RMS is taken from
                        // m_memWavStream.
                        m_memWriter.Flush();
                    }
                    if (m_memWavStream != null)
                    {
                        CalcTotalRMS(m_memWavStream.ToArray());
                        // Dispose of the passthrough mem streams
                        if (m_memWavStream != null && m_memWavStream.Length > 0)
                        {
                            m_memWavStream.SetLength(0);
                            m_memWavStream = null;
                        }
                    }
                    // Set after the stream cleanup but before the exception report, so a reported
                    // device error still leaves the state as Stopped.
                    DeviceAudioState = Globals.AudioState.Stopped;
                    //Log if we have an exception report it
                    if (e.Exception != null)
                    {
                        clsMxLogging.UpdateActivityLog(940023, "A problem was encountered during realtime recording " + this.m_strOutFilename.ToString(), 1, e.Exception, 4);
                        RaldeRenException wavInExceptionMsg = new RaldeRenException("MultiMedia exception raise while stopping recording for the realtime stream", e.Exception);
                        this.RaiseErrorCondition(wavInExceptionMsg);
                    }
                }
                catch (Exception ex)
                {
                    clsMxLogging.UpdateActivityLog(940024, "A problem was encountered during realtime recording " + this.m_strOutFilename.ToString(), 1, ex, 4);
                    RaldeRenException wavInExceptionMsg = new RaldeRenException("Exception while stopping recording of the realtime stream", ex);
                    this.RaiseErrorCondition(wavInExceptionMsg);
                }
            }
            //Expert Mode
            if (m_CurrRecType == Globals.DictationType.Expert)
            {
                try
                {                    
                    // Same finalization as Standard (flush, RMS, AGC counter and level check) but
                    // without the time-limit reset and the step after the try.
                    if (m_memWriter != null)
                    {
                        m_memWriter.Flush();
                    }
                    //CalculateRMS
                    if (m_memWavStream != null)
                    {
                        CalcTotalRMS(m_memWavStream.ToArray());
                        // Same calculation as Standard: 96000 bytes at 32000 bytes per second
                        // gives 3 seconds.
                        dblAmtSeconds = TimeSpan.FromSeconds((double)m_memWavStream.Length / (double)new WaveFormat(16000, 16, 1).AverageBytesPerSecond).TotalSeconds;

                        if (m_dblPrvAGCcounter == 0)
                        {
                            m_dblAGCcounter = m_dblAGCcounter + dblAmtSeconds;
                            m_dblPrvAGCcounter = dblAmtSeconds;
                        }
                        else
                        {
                            if (dblAmtSeconds - m_dblPrvAGCcounter > AGCBASECHECK)
                            {
                                m_dblAGCcounter = m_dblAGCcounter + dblAmtSeconds;
                                m_dblPrvAGCcounter = dblAmtSeconds;
                            }
                        }                        
                    }
                    double dblNewLevel = CheckAGCProcess();
                    if (dblNewLevel != 0)
                    {
                        RaiseAGCLevelChange(dblNewLevel);
                    }
                    DeviceAudioState = Globals.AudioState.Stopped;
                    //Log if we have an exception report it
                    if (e.Exception != null)
                    {
                        clsMxLogging.UpdateActivityLog(940265, "A problem was encountered while recording ", 1, e.Exception, 4);
                        RaldeRenException wavInExceptionMsg = new RaldeRenException("MultiMedia exception raised during recording.", e.Exception);
                        this.RaiseErrorCondition(wavInExceptionMsg);
                    }
                }
                catch (Exception ex)
                {
                    clsMxLogging.UpdateActivityLog(940266, "A problem was encountered while recording", 1, ex, 4);
                    RaldeRenException wavInExceptionMsg = new RaldeRenException("Exception in the recording stop event", ex);
                    this.RaiseErrorCondition(wavInExceptionMsg);
                }
            }
            //Tuning Mode
            if (m_CurrRecType == Globals.DictationType.Tuning)
            {
                // Tuning needs only the state change here, since each buffer's samples were
                // already passed to VolumeAggregator.
                DeviceAudioState = Globals.AudioState.Stopped;
            }
        }

        /// <summary>
        /// Empty handler, so any data delivered here is dropped.
        /// </summary>
        private void OnCodecDataAvailable(object sender, WaveInEventArgs e)
        {
        }

        /// <summary>
        /// Empty handler, so a stop delivered here changes no state.
        /// </summary>
        private void OnCodecRecordingStopped(object sender, StoppedEventArgs e)
        {
        }

        /// <summary>
        /// Buffer handler for the ASR path: it does not check the device state or the dictation
        /// type and applies no boost; it tracks silence, writes the raw buffer to m_memWriter and
        /// updates the level.
        /// </summary>
        private void OnASRDataAvailable(object sender, WaveInEventArgs e)
        {
            try
            {
                byte[] BufferWithBoost = e.Buffer;
                double dblbufferSilenceMS = 0;
                clsMxLogging.UpdateActivityLog(940270, "Enter", 4, 4);
                dblbufferSilenceMS = CheckSilence(BufferWithBoost);
                // Unlike the Shortcut branch, detected sound does not reset the total here; only a
                // 0 from CheckSilence does, and m_blnSoundDetected is read but never changed in
                // this method.
                if (dblbufferSilenceMS == 0)
                {
                    m_dblTotalMilliseconds = 0;
                }
                else
                {
                    m_dblTotalMilliseconds = m_dblTotalMilliseconds + dblbufferSilenceMS;
                }
                // Event 2 fires only while no sound has been detected and only when the total
                // equals 3000 exactly.
                if (m_dblTotalMilliseconds == 3000 && m_blnSoundDetected == false)
                {
                    // 3 seconds introduced as a lag time by the client
                    this.RaiseSilenceDetected(2);
                }
                if (m_memWriter != null)
                {
                    this.m_memWriter.Write(e.Buffer, 0, e.BytesRecorded);
                    this.m_memWriter.Flush();
                }
                //Calc RMS
                GetRecordingLevel(e);
            }
            catch (Exception ex)
            {
                // Failures are logged with the output filename and reported as an error event
                // instead of being passed back to the capture device.
                clsMxLogging.UpdateActivityLog(940271, "A problem was encountered while recording " + this.m_strOutFilename.ToString(), 1, ex, 4);
                RaldeRenException wavInExceptionMsg = new RaldeRenException("Exception processing the ASR wave buffer", ex);
                this.RaiseErrorCondition(wavInExceptionMsg);
            }
        }

                #endregion
    }
}
