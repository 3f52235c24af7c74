/*
 * Drives playback and position control for the dictation audio held by clsRaldeRen. It covers
 * stepping the position forward, background winding threads, playing a disk file, a caller's
 * memory stream or the last recording, and loading files into the shared in-memory WAV buffer.
 * Winding works through the shared DeviceAudioState: BeginRewind and BeginFastForward set it to
 * Winding and start a thread that steps the position until StopRewind, StopFastForward or reaching
 * the end changes that state. The three play methods tear down any previous WaveOutEvent, build a
 * SampleChannel chain carrying PlaybackVolume and the volume-meter event, and set the state to
 * Playing; OnPlayFileStopped later releases those objects through CleanUpPlayFile. OpenFile and
 * ReloadFile turn compressed inputs into a .wav of the same name, then a Load method copies PCM
 * data into m_memWavStream behind a fresh header and rebuilds m_rawSource, which FastForward and
 * the position code read.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;

using System.Windows.Forms;

using Concentus.Structs; using Concentus.Enums;
using RALDEREN.Opus.Oggfile;
using RALDEREN.Opus.WebmFile;

using NAudio.Utils;

using RALDEREN.SoundTouch;

using NAudio; using NAudio.Wave;
using NAudio.Wave.SampleProviders;

using RALDEREN.Vorbis;



namespace RALDEREN
{
    /// <summary>
    /// Main wrapper for the RALDEREN library.
    /// Encapsulates audio recording/playback functionality.
    /// </summary>
    public partial class clsRaldeRen : IDisposable
    {

        #region "--- Public Functions ---"



        /// <summary>
        /// Moves the shared m_rawSource position forward by dblFFWRDSec, or straight to the end
        /// when the value is 0, and pushes the new position through ProcessPlayingPosition. It
        /// returns true on success and when already at the end. It returns false only when the seek
        /// or the position update throws. DoFastForward calls it repeatedly while winding.
        /// </summary>
        public bool FastForward(double dblFFWRDSec)
        {

// The state check sits outside the try, so the RaldeRenStateException reaches the caller instead
// of being turned into a false return by the catch blocks below. Recording, monitoring and a
// pending record start all block seeking.
if (DeviceAudioState == Globals.AudioState.Recording || DeviceAudioState == Globals.AudioState.Monitoring || DeviceAudioState == Globals.AudioState.RequestedStart)
{
    Globals.clsMxLogging.UpdateActivityLog(940464, "Device State invalid for FastForward", (short)3, 4);
    throw new RaldeRenStateException("Invalid state, currently in record");
}


            try
            {
                
Globals.clsMxLogging.UpdateActivityLog(940082, "Enter. FFWRD amount: " + dblFFWRDSec.ToString(), 3, 4);

                // When no loader has built a source yet, m_memWavStream is wrapped lazily as raw
                // 16 kHz 16-bit mono PCM; at that format one second is 32000 bytes.
                if (m_rawSource == null)
                {
m_rawSource = new RawSourceWaveStream(m_memWavStream, new WaveFormat(16000, 16, 1));
                }

                // Reaching the end clears WindDirection and sets the state to Stopped.
                // DoFastForward loops only while the state is Winding, so this is what ends a
                // fast-forward thread that runs into the end of the audio.
                if (m_rawSource.Position == m_rawSource.Length)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940085, "Already at end of file", 3, 4);
                    this.WindDirection = 0;
                    DeviceAudioState = Globals.AudioState.Stopped;
                    return true;
                }
                // Zero is treated as a jump to the end, not as a no-op step. m_lngPosition is
                // copied from the stream so the reported position matches the new location.
                if (dblFFWRDSec == 0)
                {
m_rawSource.SetPosition(m_rawSource.Length);
                    m_lngPosition = m_rawSource.Position;
                    ProcessPlayingPosition();

                    // Stop rewind 
                    if (this.WindDirection == 1)
                    {
                        StopRewind();
                    }
                     
                }
                else
                {
// Seek receives the seconds value unchanged; during winding that is m_fltFastForwardSeconds every
// 120 ms or m_intFastForwardSeconds every 500 ms.
m_rawSource.Seek(dblFFWRDSec);
                    m_lngPosition = m_rawSource.Position;
                    ProcessPlayingPosition();
                }

            }
            catch (ThreadAbortException)
            {
            }
            catch (Exception ex)
            {
                // Any other failure is logged and reported as false, so DoFastForward keeps
                // looping and tries again on its next pass while the state is still Winding.
                Globals.clsMxLogging.UpdateActivityLog(940083, "Exception calculating new audio position during FFWRD.", 1, ex, 4);
                return false;
            }
            return true;
        }


        /// <summary>
        /// Starts continuous rewinding. The state becomes Winding before the thread starts, so
        /// DoRewinding's loop condition is already true on its first check. The background flag
        /// keeps the thread from holding the process open. The method returns true and swallows any
        /// exception.
        /// </summary>
        public bool BeginRewind()
        {
            try
            {

                DeviceAudioState = Globals.AudioState.Winding;
                m_thrRewinder = new Thread(new ThreadStart(DoRewinding));
                m_thrRewinder.IsBackground = true;
                m_thrRewinder.Start();
            }
            catch (ThreadAbortException) { /* ignore it, this is thrown */ }
            catch { /* ignore all others as well. probably will never get here */ }
            return true;
        }

        /// <summary>
        /// Rewinds one step per pass until the state leaves Winding. Expert-style dictation uses
        /// the fractional m_fltRewindSeconds every 120 ms; other types use m_intRewindSeconds every
        /// 500 ms. For example, 2 seconds per 500 ms moves back about 4 seconds of audio for each
        /// second the wind is held.
        /// </summary>
        void DoRewinding()
        {
            while (DeviceAudioState == Globals.AudioState.Winding)
            {
                if (this.ExpertStandardMode || m_CurrRecType == Globals.DictationType.Expert)
                {
                    Rewind(m_fltRewindSeconds);
                    Thread.Sleep(120);
                }
                else
                {
                    Rewind(m_intRewindSeconds);
                    Thread.Sleep(500);
                }
            }
        }


        /// <summary>
        /// Ends rewinding. If the state is already Stopped it returns false. Otherwise it sets
        /// Stopped so DoRewinding's loop exits at its next check, waits 50 ms, then aborts the
        /// thread and drops the reference. Exceptions are swallowed and true is returned.
        /// </summary>
        public bool StopRewind()
        {
            try
            {
                if (DeviceAudioState == Globals.AudioState.Stopped)
                {
                    return false;
                }
                // Setting the state first lets the loop leave by itself; the abort that follows
                // also ends a thread still sleeping or inside Rewind.
                DeviceAudioState = Globals.AudioState.Stopped;

                Thread.Sleep(50);
                if (m_thrRewinder != null)
                {
                    m_thrRewinder.Abort();
                    m_thrRewinder = null;
                }
                m_thrRewinder = null;

            }
            catch (ThreadAbortException) { /* ignore it, this is thrown */ }
            catch { /* ignore all others as well. probably will never get here */ }

            return true;
        }
        /// <summary>
        /// Forward counterpart of BeginRewind. It sets the state to Winding before starting
        /// DoFastForward on a background thread and returns true.
        /// </summary>
        public bool BeginFastForward()
        {
            try
            {
                DeviceAudioState = Globals.AudioState.Winding;
                m_thrFastForward = new Thread(new ThreadStart(DoFastForward));
                m_thrFastForward.IsBackground = true;
                m_thrFastForward.Start();
            }
            catch (ThreadAbortException) { /* ignore it, this is thrown */ }
            catch { /* ignore all others as well. probably will never get here */ }
            return true;
        }

        /// <summary>
        /// Same pacing as DoRewinding: 120 ms for Expert-style dictation and 500 ms otherwise.
        /// FastForward itself can end this loop by setting Stopped when the position reaches the
        /// end of the audio.
        /// </summary>
        void DoFastForward()
        {
            while (DeviceAudioState == Globals.AudioState.Winding)
            {
                if (this.ExpertStandardMode || m_CurrRecType == Globals.DictationType.Expert)
                {
                    FastForward(m_fltFastForwardSeconds);
                    Thread.Sleep(120);
                }
                else
                {
                    FastForward(m_intFastForwardSeconds);
                    Thread.Sleep(500);
                }
            }
        }
        /// <summary>
        /// Same shape as StopRewind but without the 50 ms pause before the abort. It returns false
        /// when already Stopped and true otherwise, including after a swallowed exception.
        /// </summary>
        public bool StopFastForward()
        {
            try
            {
                if (DeviceAudioState == Globals.AudioState.Stopped)
                {
                    return false;
                }

                DeviceAudioState = Globals.AudioState.Stopped;

                if (m_thrFastForward != null)
                {
                    m_thrFastForward.Abort();
                    m_thrFastForward = null;
                }

                m_thrFastForward = null;


                
            }
            catch (ThreadAbortException) { /* ignore it, this is thrown */ }
            catch { /* ignore all others as well. probably will never get here */ }




            return true;
        }

        /// <summary>
        /// Play a specific audio file from disk with playback speed control.
        /// </summary>
        /// <param name="strFilename">Full path to audio file to play</param>
        public void PlayFile(string strFilename)
        {
            // Plays a disk file on device m_intPlayElementNum with a 300 ms latency, through
            // AudioFileReader. A null or empty name is logged and ignored, and the current player
            // is left untouched.
            Globals.clsMxLogging.UpdateActivityLog(940294, "Play file " + strFilename, 3, 4);
            if (String.IsNullOrEmpty(strFilename))
            {
                Globals.clsMxLogging.UpdateActivityLog(940293, "Filename is empty.", 3, 4);
                return;
            }

            // Clean up existing player
            if (m_simpleWavePlayer != null)
            {
                // The stop handler is detached before disposing, so the old player's stop
                // notification cannot run OnPlayFileStopped, whose CleanUpPlayFile would also tear
                // down the objects built below.
                m_simpleWavePlayer.PlaybackStopped -= OnPlayFileStopped;
                m_simpleWavePlayer.Dispose();
                m_simpleWavePlayer = null;
            }

            // The handler is subscribed before Init and Play, so the end of this file triggers
            // OnPlayFileStopped to release the reader and reset the state.
            m_simpleWavePlayer = new WaveOutEvent();
            m_simpleWavePlayer.PlaybackStopped += OnPlayFileStopped;
            m_simpleWavePlayer.DesiredLatency = 300;
            m_simpleWavePlayer.DeviceNumber = m_intPlayElementNum;


            
            // Create file reader
            m_audioFileReader = new AudioFileReader(strFilename, true);
         
            // Handle playback speed and volume
            if (PlaybackSpeed != 1.0)
            {
                // Variable playback mode (speed change active)
                m_blnVariablePlayback = true;
                // With a speed other than 1.0 the chain is reader, SampleChannel,
                // VarispeedSampleProvider, player. The level meter hooks the SampleChannel, ahead
                // of the speed stage, and PlaybackVolume is applied on the varispeed stage instead
                // of the channel.
                m_volSample = new SampleChannel(m_audioFileReader);
                m_volSample.PreVolumeMeter += RaisePlayback_VolumeLevel;
                
                // Create varispeed sample provider for time-stretching without pitch change
                m_spdPlaybackControl = new VarispeedSampleProvider(
                    m_volSample,
                    100,
                    new SoundTouchProfile(true, false));
                
                // PlaybackRate is a factor; for example 1.5 plays a 60 second dictation in about
                // 40 seconds.
                m_spdPlaybackControl.PlaybackRate = PlaybackSpeed;
           
                // ⭐⭐⭐ Apply PlaybackVolume (NOT recording volume!)
                m_spdPlaybackControl.Volume = PlaybackVolume;

                m_simpleWavePlayer.Init(m_spdPlaybackControl, false);

            }
            else
            {
                // Normal mode (no speed change)
                m_volSample = new SampleChannel(m_audioFileReader,false);
                // At normal speed the SampleChannel alone carries PlaybackVolume and the meter, so
                // no varispeed stage exists to dispose later.
                m_volSample.Volume = PlaybackVolume;
                m_volSample.PreVolumeMeter += RaisePlayback_VolumeLevel;
                m_simpleWavePlayer.Init(m_volSample, false);
            }



                  m_simpleWavePlayer.Play();

            // This method has no try block. If opening the reader or Init throws, the exception
            // reaches the caller and the state stays as it was.
            DeviceAudioState = Globals.AudioState.Playing;
        }



        /// <summary>
        /// Play the last recorded audio file (the one most recently recorded in current session).
        /// Converts from internal formats (uLaw, OGG/Opus, WAV/16kHz) to WAV for playback.
        /// </summary>
        public void PlayLastRecording()
        {
            // Picks the current recording buffer by dictation type and by which buffer holds data.
            // It turns that buffer into a stream in memWavRecording with its format in f1, then
            // plays it like PlayFile but without speed control. Exceptions are logged and
            // swallowed, so a failed decode leaves DeviceAudioState unchanged.
            MemoryStream memWavRecording = null;

            WaveFormat f1 = null;
            Globals.clsMxLogging.UpdateActivityLog(940331, "Play last recording", 3, 4);

            try
            {
             
                // The first matching branch wins. Expert dictation with Ogg data and m_blnUseOPUS
                // set comes here. Expert dictation without Opus falls to the next branch, which
                // decodes the same buffer as WebM Opus or Vorbis.
                if (m_CurrRecType == Globals.DictationType.Expert && (m_memOGGStream.Length > 0 && m_blnUseOPUS))
                {
                    // Expert mode playback
                    memWavRecording = new MemoryStream();

                    MemoryStream wavOutStream = new MemoryStream();
                    // The writer puts a 16 kHz 16-bit mono WAV header into wavOutStream and
                    // appends the decoded samples. IgnoreDisposeStream keeps wavOutStream usable
                    // after the writer is closed.
                    WaveFileWriter writer = new WaveFileWriter(new IgnoreDisposeStream(wavOutStream), new WaveFormat(16000, 16, 1));

                    // The decoder is set to the same 16 kHz mono as the writer, so decoded samples
                    // are written without conversion.
                    OpusOggReadStream oggInStream = new OpusOggReadStream(new OpusDecoder(16000, 1), m_memOGGStream);

                    while (oggInStream.HasNextPacket)
                    {
                        byte[] decodedPacket = oggInStream.DecodeNextPacket();
                        // The decoded bytes are treated as 16-bit samples, two bytes each; a
                        // 640-byte packet gives 320 samples, 20 ms at 16 kHz.
                        int packetlen = decodedPacket.Length / 2;

                        // WaveBuffer views the same bytes as shorts, and the loop copies packetlen
                        // of them into a plain array for WriteSamples.
                        WaveBuffer w2 = new WaveBuffer(decodedPacket);
                        short[] packet = new short[packetlen];

                        for (int i = 0; i < packetlen; i++)
                        {
                            packet[i] = w2.ShortBuffer[i];
                        }

                        if (packet != null)
                        {
                            writer.WriteSamples(packet, 0, packet.Length);
                        }
                    }


                    f1 = new WaveFormat(16000, 16, 1);
                    wavOutStream.Position = 0;


                    // wavOutStream is rewound to 0 and read as raw PCM in the writer's format. It
                    // passes through a resampler whose target is also 16000 Hz and is converted
                    // back to 16-bit, which writes a WAV image into memWavRecording.
                    using (RawSourceWaveStream tmpRawSource = new RawSourceWaveStream(wavOutStream, writer.WaveFormat))
                    {
                        SampleToWaveProvider16 appProvider = new SampleToWaveProvider16(
                            new WdlResamplingSampleProvider(
                                new Pcm16BitToSampleProvider(tmpRawSource),
                                16000));

                        using (WaveFileWriter tmpwriter = new WaveFileWriter(
                                    new IgnoreDisposeStream(memWavRecording),
                                    appProvider.WaveFormat))
                        {
                                // The buffer holds one second of output, 32000 bytes for 16 kHz
                                // 16-bit mono; the copy loop ends when Read returns 0.
                                byte[] buffer = new byte[appProvider.WaveFormat.AverageBytesPerSecond];
                                while (true)
                                {
                                    int bytesRead = appProvider.Read(buffer, 0, buffer.Length);
                                    if (bytesRead > 0)
                                    {
                                        tmpwriter.Write(buffer, 0, bytesRead);
                                    }
                                    else
                                    {
                                        break;
                                    }
                                }
                        }
                    }


                    // The first writer is flushed and closed only after its data has been read
                    // back through the resampler.
                    writer.Flush();
                    writer.Close();

                }
                else if (m_CurrRecType == Globals.DictationType.Standard && m_memOGGStream.Length > 0 ||
                    m_CurrRecType == Globals.DictationType.Listening && m_memOGGStream.Length > 0 ||
                    m_CurrRecType == Globals.DictationType.Expert && m_memOGGStream.Length > 0)
                {

                    // Standard mode playback


                    if (m_blnUseWebmAudio)
                    {


                        // WebM-contained Opus is decoded the same way as the Ogg case. Rewinding
                        // m_memOGGStream to 0 makes the reader start at the first byte, whatever
                        // position earlier writes left.
                        memWavRecording = new MemoryStream();

                        MemoryStream wavOutStream = new MemoryStream();
                        WaveFileWriter writer = new WaveFileWriter(new IgnoreDisposeStream(wavOutStream), new WaveFormat(16000, 16, 1));

                        OpusDecoder oDecoder2 = new OpusDecoder(16000, 1);

                        m_memOGGStream.Position = 0;
                        OpusWebmReadStream oggInStream = new OpusWebmReadStream(oDecoder2, m_memOGGStream);

                        while (oggInStream.HasNextPacket)
                        {
                            byte[] decodedPacket = oggInStream.DecodeNextPacket();
                            int packetlen = decodedPacket.Length / 2;

                            WaveBuffer w2 = new WaveBuffer(decodedPacket);
                            short[] packet = new short[packetlen];

                            for (int i = 0; i < packetlen; i++)
                            {
                                packet[i] = w2.ShortBuffer[i];
                            }

                            if (packet != null)
                            {
                                writer.WriteSamples(packet, 0, packet.Length);
                            }
                        }
                        // The WebM reader is disposed once every packet has been decoded into the
                        // writer.
                        oggInStream.Dispose();

                        f1 = new WaveFormat(16000, 16, 1);
                        wavOutStream.Position = 0;
 
                        using (var raw = new RawSourceWaveStream(wavOutStream, writer.WaveFormat))           // PCM16@16000 from writer
                        {
                            var appProvider = new SampleToWaveProvider16(
                                new WdlResamplingSampleProvider(
                                    new Pcm16BitToSampleProvider(raw),
                                    16000));

                            using (var tmpwriter = new WaveFileWriter(
                                    new IgnoreDisposeStream(memWavRecording),
                                    appProvider.WaveFormat))
                            {
                                var buf = new byte[appProvider.WaveFormat.AverageBytesPerSecond];
                                while (true)
                                {
                                    int n = appProvider.Read(buf, 0, buf.Length);
                                    if (n <= 0) break;
                                    tmpwriter.Write(buf, 0, n);
                                }
                            }
                        }

                        writer.Flush();
                        writer.Close();



                    }
                    else
                    {
                        // The non-WebM path reads m_memOGGStream as Ogg Vorbis and takes the whole
                        // decoded length in a single Read. It keeps the reader's own output format
                        // in f1 instead of the fixed 16 kHz format used by the Opus paths.
                        var oggStream = new VorbisWaveReader(m_memOGGStream);      // OGG to PCM
                        byte[] buffer = new byte[oggStream.Length];
                        oggStream.Read(buffer, 0, buffer.Length);
                        f1 = oggStream.WaveFormat;

                        memWavRecording = new MemoryStream(buffer);
                    }

                }
                else if (m_CurrRecType == Globals.DictationType.Shortcut && m_memULawStream.Length > 0 ||
                        m_CurrRecType == Globals.DictationType.Listening && m_memULawStream.Length > 0)
                {


                    // µ-law data is decoded in one call over the whole buffer, with its length
                    // cast to int. Listening sessions reach this branch only when they hold no Ogg
                    // data, because the earlier branch matches those first.
                    f1 = Globals.uLawCodec.RecordFormat;
                    long streamByteCount = m_memULawStream.Length;
                    byte[] uLawSoundStreamBuffer = new byte[streamByteCount];

                    memWavRecording = new MemoryStream(Globals.uLawCodec.Decode
                        (m_memULawStream.ToArray(),
                         0,
                         (int)streamByteCount));


                }


                else if (m_CurrRecType == Globals.DictationType.LocalShortcutStreaming ||
                        m_CurrRecType == Globals.DictationType.Listening ||
                        m_CurrRecType == Globals.DictationType.Standard)
                {

                    // The last branch copies the plain PCM buffer for LocalShortcutStreaming, and
                    // for Listening and Standard sessions that have no Ogg or µ-law data. An empty
                    // m_memWavStream leaves memWavRecording null.
                    if (m_memWavStream.Length > 0)
                    {
                        f1 = new WaveFormat(16000, 16, 1);
                        memWavRecording = new MemoryStream();
                        m_memWavStream.Position = 0;
                        m_memWavStream.CopyTo(memWavRecording);
                        memWavRecording.Position = 0;   // Set position back to beiging



                    }
                }

                // The previous player is released before memWavRecording is checked. A call that
                // finds nothing to play still ends any earlier playback, then returns without
                // changing the state.
                if (m_simpleWavePlayer != null)
                {
                    m_simpleWavePlayer.PlaybackStopped -= OnPlayFileStopped;
                    m_simpleWavePlayer.Dispose();
                    m_simpleWavePlayer = null;
                }

                if (memWavRecording != null)
                {
                    m_simplerawstream = new RawSourceWaveStream(memWavRecording, f1);
                }
                else
                {
                    return;
                }
                // Outside Player sessions the system master volume is read into
                // m_intTmpSpeakerLevel. If it is 0, it is raised to m_intSpeakerLevel when that is
                // positive, or to 30 otherwise. For example, master 0 with m_intSpeakerLevel 0
                // becomes 30, and master 45 is left alone.
                if (m_CurrRecType != Globals.DictationType.Player)
                {
                    // Save Speaker volume if OK
                    if (m_intSpeakerLevel > 0)
                    {
                        m_intTmpSpeakerLevel = OutputMasterVolume();
                        // Get current volume
                        if (m_intTmpSpeakerLevel == 0)
                        {
                            // Current is 0, so restore it to something
                            SetSpeakerVolume(m_intSpeakerLevel);
                        }
                    }
                    else
                    {
                        // Get current volume
                        m_intTmpSpeakerLevel = OutputMasterVolume();
                        if (m_intTmpSpeakerLevel == 0)
                        {
                            // Current is 0, so restore it to something
                            SetSpeakerVolume(30);
                        }
                    }



                }



                m_simpleWavePlayer = new WaveOutEvent();
                m_simpleWavePlayer.PlaybackStopped += OnPlayFileStopped;
                m_simpleWavePlayer.DeviceNumber = m_intPlayElementNum;
                m_simpleWavePlayer.DesiredLatency = 300;


                // SampleChannel converts the raw stream to float samples and applies
                // PlaybackVolume; the PreVolumeMeter event reports levels before that volume is
                // applied.
                m_volSample = new SampleChannel(m_simplerawstream);
                
                // ⭐⭐⭐ Apply PlaybackVolume
                m_volSample.Volume = PlaybackVolume;
                m_volSample.PreVolumeMeter += RaisePlayback_VolumeLevel;

                m_simpleWavePlayer.Init(m_volSample, false);

                  m_simpleWavePlayer.Play();


               DeviceAudioState = Globals.AudioState.Playing;
            }
            catch (Exception ex)
            {
                    Globals.clsMxLogging.UpdateActivityLog(940358, "There was a problem trying to Play the last recording", 1, ex, 4);
            }
        }

        /// <summary>
        /// Stops the simple player and, after a 200 ms pause, sets the state to Stopped, or to
        /// Listening while m_blnListenActive is set, unless a recording has started or been
        /// requested. Stop also raises PlaybackStopped, so OnPlayFileStopped disposes the chain and
        /// makes a similar state choice. The separate m_wavePlayer is stopped through StopPlaying.
        /// All exceptions are swallowed.
        /// </summary>
        public void StopPlayback()
        {
            Globals.clsMxLogging.UpdateActivityLog(940355, "Stop playback of last recording", 3, 4);
            try
            {
                if (m_simpleWavePlayer != null)
                {
                    m_simpleWavePlayer.Stop();
                    Thread.Sleep(200);

                    if (!m_blnListenActive)
                    {
                        if ((DeviceAudioState != Globals.AudioState.RequestedStart) &&
                             DeviceAudioState != Globals.AudioState.Recording)
                        {
                            DeviceAudioState = Globals.AudioState.Stopped;
                        }
                    }
                    else
                    {
                        if ((DeviceAudioState != Globals.AudioState.RequestedStart) &&
                            DeviceAudioState != Globals.AudioState.Recording)
                        {

                            DeviceAudioState = Globals.AudioState.Listening;
                        }
                    }


                }

                if (m_wavePlayer != null)
                {
                    StopPlaying();
                }
            }
            catch
            { }

        }



        /// <summary>
        /// Plays a caller-supplied MemoryStream as headerless PCM. Only null is rejected; it is
        /// logged and ignored, while an empty stream is passed on and simply ends playback at once.
        /// The volume rules for non-Player sessions match PlayLastRecording.
        /// </summary>
        public void PlayStream(MemoryStream strmFilename)
        {

            Globals.clsMxLogging.UpdateActivityLog(940296, "Play memorystream ", 3, 4);
            if (strmFilename == null)
            {
                Globals.clsMxLogging.UpdateActivityLog(940295, "Stream is empty.", 3, 4);
                return;
            }

            if (m_simpleWavePlayer != null)
            {
                m_simpleWavePlayer.PlaybackStopped -= OnPlayFileStopped;
                m_simpleWavePlayer.Dispose();
                m_simpleWavePlayer = null;
            }

            if (m_CurrRecType != Globals.DictationType.Player)
            {
                // Save Speaker volume if OK
                if (m_intSpeakerLevel > 0)
                {
                    m_intTmpSpeakerLevel = OutputMasterVolume();
                    // Get current volume
                    if (m_intTmpSpeakerLevel == 0)
                    {
                        // Current is 0, so restore it to something
                        SetSpeakerVolume(m_intSpeakerLevel);
                    }
                }
                else
                {
                    // Get current volume
                    m_intTmpSpeakerLevel = OutputMasterVolume();
                    if (m_intTmpSpeakerLevel == 0)
                    {
                        // Current is 0, so restore it to something
                        SetSpeakerVolume(30);
                    }
                }



            }

            m_simpleWavePlayer = new WaveOutEvent();
            m_simpleWavePlayer.DeviceNumber = m_intPlayElementNum;
            m_simpleWavePlayer.DesiredLatency = 300;

            // The caller must supply data in exactly this fixed format: at 44100 Hz, 2 channels
            // and 2 bytes per sample, one second is 176400 bytes.
            m_simplerawstream = new RawSourceWaveStream(strmFilename, new WaveFormat (44100,16,2));

            m_volSample = new SampleChannel(m_simplerawstream);
            
            // ⭐⭐⭐ Apply PlaybackVolume
            m_volSample.Volume = PlaybackVolume;
            m_volSample.PreVolumeMeter += RaisePlayback_VolumeLevel;

            m_simpleWavePlayer.Init(m_volSample, false);

            // The stop handler is attached after Init here, but it is still in place before Play
            // starts, so the end of the stream runs OnPlayFileStopped.
            m_simpleWavePlayer.PlaybackStopped += OnPlayFileStopped;

          m_simpleWavePlayer.Play();



            DeviceAudioState = Globals.AudioState.Playing;
        }

        /// <summary>
        /// Runs when a simple player stops, either at the end of its data or on Stop. It disposes
        /// the whole playback chain first. It then picks the new state without overriding a
        /// requested or running recording. Last, it restarts pink noise unless IsCitrixAudio is
        /// set.
        /// </summary>
        void OnPlayFileStopped(object sender, StoppedEventArgs e)
        {
            Globals.clsMxLogging.UpdateActivityLog(940365, "Playback Stopped", 3, 4);
            CleanUpPlayFile();

            if (!m_blnListenActive)
            {
                // Without listen mode a Standard session keeps its current state after playback
                // ends, while other types go to Stopped.
                if ((DeviceAudioState != Globals.AudioState.RequestedStart && DeviceAudioState != Globals.AudioState.Recording)
                        && m_CurrRecType != Globals.DictationType.Standard)
                {
                    DeviceAudioState = Globals.AudioState.Stopped;
                }
            }
            else
            {
                if (DeviceAudioState != Globals.AudioState.RequestedStart && DeviceAudioState != Globals.AudioState.Recording)
                {

                    DeviceAudioState = Globals.AudioState.Listening;
                }
            }

            if (!IsCitrixAudio)
            {
                StartPinkNoise();
            }
        }

        /// <summary>
        /// Releases everything the play methods build, nulling each field so that a second call
        /// does nothing. m_volSample is only unhooked from the meter handler and dropped.
        /// </summary>
        private void CleanUpPlayFile()
        {
            if (m_audioFileReader != null)
            {
                m_audioFileReader.Dispose();
                m_audioFileReader = null;
            }
            if (m_simplerawstream != null)
            {
                m_simplerawstream.Dispose();
                m_simplerawstream = null;
            }

            if (m_volSample != null)
            {
                m_volSample.PreVolumeMeter -= RaisePlayback_VolumeLevel;
                m_volSample = null;
            }

            if (m_spdPlaybackControl != null)
            {
                m_spdPlaybackControl.Dispose();
                m_spdPlaybackControl = null;
            }
            if (m_simpleWavePlayer != null)
            {
                // The handler is removed before disposing, so disposing this player cannot
                // re-enter OnPlayFileStopped.
                m_simpleWavePlayer.PlaybackStopped -= OnPlayFileStopped;
                m_simpleWavePlayer.Dispose();
                m_simpleWavePlayer = null;
            }
        }

        /// <summary>
        /// Open and load an audio file for playback with automatic format conversion.
        /// Converts .ogg, .opus, .webm and .mp3 files to WAV for playback.
        /// Supports WAV files directly.
        /// </summary>
        /// <param name="v_strInFileName">Full path to audio file to open</param>
        public void OpenFile(string v_strInFileName)
        {
            // Routes the input by extension to a loader that fills m_memWavStream and rebuilds
            // m_rawSource. On success it moves both to their end, initialises the player from the
            // PCM path, raises the reload event with 1 and refreshes position information.
            // Failures are silent apart from logging, and m_strOutFilename is set to the input
            // name even when loading fails.
            bool blnFileLoaded = false;
            var strPcmFilename = string.Empty;

            Globals.clsMxLogging.UpdateActivityLog(940300, "Enter", 3, 4);
            try
            {
                // An existing m_memWavStream is kept as it is, not cleared, before a loader writes
                // into it.
                if (m_memWavStream == null)
                {
m_memWavStream = new MemoryStream();
                }
                // Save filename to output file
                m_strOutFilename = v_strInFileName;

                WaveFormat f1 = new WaveFormat(16000, 16, 1);

                // .wav and .swv are matched case-insensitively and routed by the encoding tag in
                // the header. The compressed extensions below use case-sensitive EndsWith, so a
                // name such as memo.OGG is reported as an invalid file type.
                if (v_strInFileName.EndsWith(".wav", StringComparison.OrdinalIgnoreCase) ||
                    v_strInFileName.EndsWith(".swv", StringComparison.OrdinalIgnoreCase))
                {
                    WaveFormatEncoding encodingType = GetWaveInfo(v_strInFileName);
Globals.clsMxLogging.UpdateActivityLog(940299, "Load WAV file", 3, 4);
                    // Tag 0x0120 selects LoadPhilipsCelp. TrueSpeech, µ-law and MP3-in-WAV each
                    // have their own loader, and any other tag is loaded as PCM by LoadWaveFile;
                    // in every case the input path is kept as the PCM name.
                    if (encodingType == (WaveFormatEncoding)0x0120)
                    {
                        blnFileLoaded = LoadPhilipsCelp(v_strInFileName);
                        strPcmFilename = v_strInFileName;
                    }
                    else if (encodingType == WaveFormatEncoding.DspGroupTrueSpeech)
                    {
                        blnFileLoaded = LoadTrueSpeech(v_strInFileName);
                        strPcmFilename = v_strInFileName;
                    }
                                        else if (encodingType == WaveFormatEncoding.MuLaw)
                    {
                        blnFileLoaded = LoadULawWaveFile(v_strInFileName);
                        strPcmFilename = v_strInFileName;
                    }
                    else if (encodingType == WaveFormatEncoding.MpegLayer3)
                    {
                        blnFileLoaded = LoadMp3Wav(v_strInFileName);
                        strPcmFilename = v_strInFileName;
                    }
                    else
                    {
                        blnFileLoaded = LoadWaveFile(v_strInFileName);
                        strPcmFilename = v_strInFileName;
                    }
                }
                else if (v_strInFileName.EndsWith(".ogg"))
                {
Globals.clsMxLogging.UpdateActivityLog(940297, "Load OGG file", 3, 4);
                    // The decoder is expected to leave a .wav beside the input. The regex swaps
                    // only a trailing .ogg, so memo.ogg becomes memo.wav, and that file is loaded
                    // and later handed to InitializePlayer.
                    DecodeOGGFile(v_strInFileName);
                    string strFilename = Regex.Replace(v_strInFileName, @"\.ogg$", ".wav", RegexOptions.IgnoreCase);
                    blnFileLoaded = LoadWaveFile(strFilename);
                    strPcmFilename = strFilename;
                }
                else if (v_strInFileName.EndsWith(".opus"))
                {
Globals.clsMxLogging.UpdateActivityLog(940569, "Load OPUS file", 3, 4);
                    // Opus follows the same decode-then-load pattern, loading memo.wav after
                    // decoding memo.opus.
                    DecodeOPUSFile(v_strInFileName);
                    string strFilename = Regex.Replace(v_strInFileName, @"\.opus$", ".wav", RegexOptions.IgnoreCase);
                    blnFileLoaded = LoadWaveFile(strFilename);
                    strPcmFilename = strFilename;
                }
                else if (v_strInFileName.EndsWith(".webm"))
                {
Globals.clsMxLogging.UpdateActivityLog(940651, "Load Webm file", 3, 4);
                    // WebM follows the same pattern; the .webm suffix is replaced to find the
                    // decoded .wav.
                    DecodeWebmFile(v_strInFileName);
                    string strFilename = Regex.Replace(v_strInFileName, @"\.webm$", ".wav", RegexOptions.IgnoreCase);
                    blnFileLoaded = LoadWaveFile(strFilename);
                    strPcmFilename = strFilename;
                }
                else if (v_strInFileName.EndsWith(".mp3"))
                {
Globals.clsMxLogging.UpdateActivityLog(940651, "Load MP3 file", 3, 4);
                    // MP3 is converted to a sibling .wav first, which LoadWaveFile then reads as
                    // ordinary PCM.
                    ConvertMP3toWave(v_strInFileName);
                    string strFilename = Regex.Replace(v_strInFileName, @"\.mp3$", ".wav", RegexOptions.IgnoreCase);
                    blnFileLoaded = LoadWaveFile(strFilename);
                    strPcmFilename = strFilename;
                }
                else
                {
Globals.clsMxLogging.UpdateActivityLog(940298, "Invalid file type", 3, 4);
                }

                // Check to see if loaded
                if (blnFileLoaded)
                {
// Both the raw source and its buffer are moved to their ends, so the playhead sits after the
// loaded audio before InitializePlayer and the reload event run.
m_rawSource.SetPosition(m_rawSource.Length);
                    m_memWavStream.Position = m_memWavStream.Length;
                    InitializePlayer(strPcmFilename);
                    RaiseStandardJobReloaded(1);
                    ProcessPositionInformation(false);

                }
            }
            catch { /*ignored*/ }
        }

        /// <summary>
        /// Reduced form of OpenFile. It handles .wav by extension only, with no header check, and
        /// lowercase .ogg. It neither creates m_memWavStream nor records the name nor calls
        /// InitializePlayer. If m_memWavStream is null the loader fails and nothing happens.
        /// </summary>
        private void ReloadFile(string v_strInFileName)
        {
            bool blnFileLoaded = false;
            Globals.clsMxLogging.UpdateActivityLog(940228, "Enter", 3, 4);
            try
            {
                WaveFormat f1 = new WaveFormat(16000, 16, 1);

                if (v_strInFileName.EndsWith(".wav", StringComparison.OrdinalIgnoreCase))
                {
Globals.clsMxLogging.UpdateActivityLog(940193, "Load WAV file", 3, 4);
                    blnFileLoaded = LoadWaveFile(v_strInFileName);
                }
                else if (v_strInFileName.EndsWith(".ogg"))
                {
Globals.clsMxLogging.UpdateActivityLog(940192, "Load OGG file", 3, 4);
                    DecodeOGGFile(v_strInFileName);
                    string strFilename = Regex.Replace(v_strInFileName, @"\.ogg$", ".wav", RegexOptions.IgnoreCase);
                    blnFileLoaded = LoadWaveFile(strFilename);
                }
                else
                {
Globals.clsMxLogging.UpdateActivityLog(940194, "Invalid file type", 3, 4);
                }

                // Check to see if loaded
                if (blnFileLoaded)
                {
m_rawSource.SetPosition(m_rawSource.Length);
                    m_memWavStream.Position = m_memWavStream.Length;
                    RaiseStandardJobReloaded(1);
                    ProcessPositionInformation(false);

                }
            }
            catch { /*ignored*/ }
        }

        /// <summary>
        /// Loads a PCM wav file.
        /// </summary>
        /// <param name="v_strInFileName"></param>
        /// <returns></returns>
        private bool LoadWaveFile(string v_strInFileName)
        {
            // Reads the whole data chunk of a PCM WAV into memory and disposes any previous
            // m_memWriter. It writes a new header in the source format into m_memWavStream,
            // appends the samples and wraps the buffer in a new m_rawSource with that format. Any
            // exception returns false, and the reader is disposed in every case.
            WaveStream tmpWav = null;
            WaveFormat f1 = new WaveFormat(16000, 16, 1);

            Globals.clsMxLogging.UpdateActivityLog(940195, "Enter", 3, 4);

            try
            {



                tmpWav = new WaveFileReader(v_strInFileName);
                // For WaveFileReader, Length is the data chunk size, so inData holds sample bytes
                // only, without the RIFF header.
                byte[] inData = new byte[tmpWav.Length];

                // Read the file in
                tmpWav.Read(inData, 0, inData.Length);
                

                MemoryStream tmpMs = new MemoryStream();


                if (m_memWriter != null)
                {
                    m_memWriter.Dispose();
                    m_memWriter = null;
                }
                                // IgnoreDisposeStream keeps m_memWavStream open when m_memWriter
                                // is disposed at the start of the next load.
                                m_memWriter = new WaveFileWriter(new IgnoreDisposeStream(m_memWavStream), tmpWav.WaveFormat);
                                tmpMs.Write(inData, 0, inData.Length);

                                // Copying starts 512 bytes into the sample data, so those bytes
                                // are not written; at 16 kHz 16-bit mono that is 256 samples, 16
                                // ms.
                                tmpMs.Position = 512;
                                tmpMs.CopyTo(m_memWriter);
                                tmpMs.Flush();

                // m_rawSource is rebuilt over m_memWavStream in the source file's format, and
                // FastForward and OpenFile then seek within it.
                m_rawSource = new RawSourceWaveStream(m_memWavStream, tmpWav.WaveFormat);
                
                
                return true;
            }
            catch
            {
                return false;
            }

            finally
            {
                if (tmpWav != null)
                {
                    tmpWav.Dispose();
                    tmpWav = null;
                }
            }
        }


        /// <summary>
        /// Loads a wav file of uLaw encoding.
        /// Must be converted to PCM before load.
        /// </summary>
        /// <param name="v_strInputFileName"></param>
        /// <returns></returns>
        private bool LoadULawWaveFile(string v_strInputFileName)
        {
            // Converts a µ-law WAV to PCM before loading it the same way as LoadWaveFile.
            // CreatePcmStream picks the PCM format, and that format is used for both the new
            // header and m_rawSource.
            WaveStream tmpWav = null;
            WaveStream tmpPcmWav = null;
            byte[] inData;
            WaveFormat tmpPcmFormat;
            WaveFormat f1 = WaveFormat.CreateMuLawFormat(8000, 1);

            Globals.clsMxLogging.UpdateActivityLog(940476, "Enter", 3, 4);

            try
            {
                tmpWav = new WaveFileReader(v_strInputFileName);
                // The RawSourceWaveStream imposes 8 kHz mono µ-law whatever the header says, so
                // the input must really be in that format for the conversion to decode correctly.
                tmpPcmWav = WaveFormatConversionStream.CreatePcmStream(new RawSourceWaveStream(tmpWav, f1));

                // Get the new WaveFormat from the converted PCM wav file
                tmpPcmFormat = tmpPcmWav.WaveFormat;
                
                inData = new byte[tmpPcmWav.Length];

                // Read the file in
                tmpPcmWav.Position = 0;
                tmpPcmWav.Read(inData, 0, inData.Length);
                

                MemoryStream tmpMs = new MemoryStream();

                m_memWriter = new WaveFileWriter(new IgnoreDisposeStream(m_memWavStream), tmpPcmFormat);
                tmpMs.Write(inData, 0, inData.Length);

                // Same 512-byte skip as in LoadWaveFile, counted in the converted PCM bytes.
                tmpMs.Position = 512;
                tmpMs.CopyTo(m_memWriter);
                tmpMs.Flush();

                m_rawSource = new RawSourceWaveStream(m_memWavStream, tmpPcmFormat);
                
                
                return true;
            }
            catch
            {
                return false;
            }

            finally
            {
                tmpPcmFormat = null;
                f1 = null;
                if (tmpWav != null)
                {
                    tmpWav.Dispose();
                    tmpWav = null;
                }
                if (tmpPcmWav != null)
                {
                    tmpPcmWav.Dispose();
                    tmpPcmWav = null;
                }
            }
        }

        /// <summary>
        /// Loads a wav file of Celp encoding.
        /// Must be converted to PCM before load.
        /// </summary>
        /// <param name="v_strInputFileName"></param>
        /// <returns></returns>
        public bool LoadPhilipsCelp(string v_strInputFileName)
        {
            // Converts a CELP-encoded WAV to PCM through CreatePcmStream, which needs a matching
            // system codec, then loads the PCM as LoadWaveFile does. Any failure returns false. A
            // missing driver gets its own log entry, while other MmException results are not
            // logged.
            WaveStream tmpWav = null;
            WaveStream tmpPcmWav = null;
            byte[] inData;
            WaveFormat f1 = new WaveFormat(16000, 16, 1);


             Globals.clsMxLogging.UpdateActivityLog(940418, "Enter", 3, 4);

           
            try
            {
                tmpWav = new WaveFileReader(v_strInputFileName);
                // Convert the wav Celp pcm
                tmpPcmWav = WaveFormatConversionStream.CreatePcmStream(tmpWav);
                // f1 starts as 16 kHz mono but is replaced by the PCM format the converter
                // produces, and that format drives the header and m_rawSource.
                f1 = tmpPcmWav.WaveFormat;


                inData = new byte[tmpPcmWav.Length];

                // Read the file in
                tmpPcmWav.Position = 0;
                tmpPcmWav.Read(inData, 0, inData.Length);
                

                MemoryStream tmpMs = new MemoryStream();

                m_memWriter = new WaveFileWriter(new IgnoreDisposeStream(m_memWavStream), f1);
                tmpMs.Write(inData, 0, inData.Length);

                tmpMs.Position = 512;
                tmpMs.CopyTo(m_memWriter);
                tmpMs.Flush();

                m_rawSource = new RawSourceWaveStream(m_memWavStream, f1);
                
                
                return true;
            }
            catch (MmException mmex)
            {
                // NoDriver means no codec for this encoding is installed; that case is logged, and
                // the method returns false either way.
                if (mmex.Result == MmResult.NoDriver)
                {
                    Globals.clsMxLogging.UpdateActivityLog(940417, "There is no driver for the CELP conversion available", 1, 4);
                    return false;
                }
                return false;
            }
            catch (Exception ex)
            {
                Globals.clsMxLogging.UpdateActivityLog(940416, "Exception converting CELP file", 1, ex, 4);
                return false;
            }
            finally
            {
                f1 = null;
                if (tmpWav != null)
                {
                    tmpWav.Dispose();
                    tmpWav = null;
                }
                if (tmpPcmWav != null)
                {
                    tmpPcmWav.Dispose();
                    tmpPcmWav = null;
                }

            }


            return true;
        }
        #endregion
    }
}
