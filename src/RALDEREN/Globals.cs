// The maker's shared definitions of the audio part (not among the files): states, dictation types,
// log levels and codes, the u-law format, and the logger both parts share.
using System;
using NAudio.Codecs;
using NAudio.Wave;

namespace Globals
{
    /// <summary>
    /// The activity log of the audio part: the caller's MXLOGGING.clsLogging, handed to the clsRaldeRen constructor.
    /// Nothing is logged before one is handed in.
    /// </summary>
    public class clsMxLogging
    {
        public const int ERROR_LOG = 1;
        public const int LOW_LOG = 5;

        /// <summary>
        /// Shared by every caller because it is static. While it is null, all three
        /// UpdateActivityLog overloads below do nothing.
        /// </summary>
        public static MXLOGGING.clsLogging Logger;

        /// <summary>
        /// Passes the arguments straight to the logger. Callers that omit the optional ones send
        /// level 0, no exception and history 0.
        /// </summary>
        public static void UpdateActivityLog(long code, string message, int level = 0, Exception ex = null, int history = 0)
        {
            Logger?.UpdateActivityLog(code, message, level, ex, history);
        }

        public static void UpdateActivityLog(long code, string message, int level, int history)
        {
            Logger?.UpdateActivityLog(code, message, level, history);
        }

        /// <summary>
        /// The enum code is widened to long, so these calls reach the same logger method as the
        /// numeric-code overloads.
        /// </summary>
        public static void UpdateActivityLog(MXLOGGING.LoggingEventID code, string message, short level, Exception ex = null)
        {
            Logger?.UpdateActivityLog((long)code, message, level, ex);
        }
    }
}

namespace RALDEREN
{
    public class Globals
    {
        /// <summary>
        /// Statics are reached through the base class, so code in this namespace that calls
        /// Globals.clsMxLogging uses the same Logger field as the global class.
        /// </summary>
        public class clsMxLogging : global::Globals.clsMxLogging { }

        public const bool YES = true;
        public const bool NO = false;

        public const int ERROR = 1;
        public const int NORMAL = 3;
        public const int DETAIL = 4;
        public const int DEBUG = 5;
        public const int cnsLevelWeight0 = 5;
        public const int cnsLevelWeight1 = 1;
        public const int cnsLevelWeight2 = 3;
        public const int ONE_HUNDRED_MILLISECOND = 100;

        /// <summary>Folder where standard (and citrix) dictations are written.</summary>
        public static string strStandardModeDictationPath = System.IO.Path.GetTempPath();

        /// <summary>Format of shortcut recordings: u-law, 8 kHz mono.</summary>
        public static WaveFormat uLawFormat = WaveFormat.CreateMuLawFormat(8000, 1);

        /// <summary>
        /// RealTime and Realtime have the same value, so a test against either name matches the
        /// same dictation type.
        /// </summary>
        public enum DictationType { RealTime = 0, Realtime = 0, Standard = 1, Shortcut = 2, Expert = 3, Express = 4, LocalShortcutStreaming = 5, Listening = 6, Tuning = 7, Streaming = 8, Player = 9 }

        /// <summary>
        /// RequestStart and RequestStop are aliases of RequestedStart and RequestedStop and compare
        /// equal to them.
        /// </summary>
        public enum AudioState { Idle, Stopped, RequestedStart, Recording, RequestedStop, Playing, Paused, Winding, Monitoring, Listening, TURNED_OFF, STATE_APPENDING, STATE_SILENCE, RequestStart = RequestedStart, RequestStop = RequestedStop }

        public enum CommandType { NextField, NextCheck, PrevCheck, PrevField }

        public enum eMxElement { clsRaldeRen = 4 }

        public enum DetailLevel { AudioInfo = 4 }

        public enum MessageLevel { Trace_Highest = 1, Trace_Low3 = 3, Trace_Low = 4, Trace_Lowest = 5 }

        public enum MessageCode
        {
            /// <summary>
            /// Members after the first are numbered one by one from 941000, so AudioInfoMessage is
            /// 941001 and AGCProcessCheck is 941002.
            /// </summary>
            AudioFunctionCalled = 941000, AudioInfoMessage, AGCProcessCheck, AGCProcessCheckException, ASREngineListenModeAudioRead,
            ContinuousDecodeLoop, ContinuousDecodeLoopUnableToGetPos, CoreAudioException, DecodeOGGBufferDone, DecodeOggAudioBuffer,
            ErrorGettingListenModeBuffer, ExceptionDuringOGGBufferDecode, ExceptionDuringOGGDecode, ExceptionDuringOPUSDecode,
            ExceptionDuringWebmDecode, InitVorbisDecodePartial, InitVorbisDecodeUnableToSet, OPUSFunctionCalled, VorbisExceptionDecodeCompletion
        }

        /// <summary>16-bit PCM (8 kHz mono) to u-law and back.</summary>
        public static class uLawCodec
        {
            public static WaveFormat RecordFormat = new WaveFormat(8000, 16, 1);

            public static byte[] Encode(byte[] data, int offset, int length)
            {
                // Each two input bytes make one u-law byte. An odd length leaves the last byte
                // unused. For example, length 1600 gives 800 bytes.
                byte[] encoded = new byte[length / 2];
                for (int n = 0; n < encoded.Length; n++)
                {
                    // BitConverter reads each pair in machine byte order. data must hold at least
                    // offset + 2 × encoded.Length bytes, or the read throws.
                    encoded[n] = MuLawEncoder.LinearToMuLawSample(BitConverter.ToInt16(data, offset + n * 2));
                }
                return encoded;
            }

            public static byte[] Decode(byte[] data, int offset, int length)
            {
                // Each u-law byte becomes a 16-bit sample, so the output is twice as long. For
                // example, 800 bytes become 1600.
                byte[] decoded = new byte[length * 2];
                for (int n = 0; n < length; n++)
                {
                    short sample = MuLawDecoder.MuLawToLinearSample(data[offset + n]);
                    // The low byte is written first, so the output is little-endian whatever the
                    // machine byte order.
                    decoded[n * 2] = (byte)(sample & 0xFF);
                    // The shift keeps the sign. For example, -2 is written as 0xFE then 0xFF.
                    decoded[n * 2 + 1] = (byte)(sample >> 8);
                }
                return decoded;
            }
        }
    }

    public class DeviceItem
    {
        public NAudio.CoreAudioApi.MMDevice Device { get; set; }
        public bool Default { get; set; }
        public int Index { get; set; }
        public string FriendlyName { get; set; }
    }

    public class RaldeRenException : Exception
    {
        public RaldeRenException(string message, Exception inner) : base(message, inner) { }
    }

    public class RaldeRenStateException : Exception
    {
        public RaldeRenStateException(string message) : base(message) { }
    }

    public static class Global_Constants
    {
        public const int ERROR = Globals.ERROR;
        public const int NORMAL = Globals.NORMAL;
    }

    public enum Microphone_Tuning_Constants { GAIN_GOOD, GAIN_FAILURE, GAIN_TOO_LOUD, GAIN_TOO_QUIET }

    /// <summary>
    /// Audio handed to a local recognizer while listening: a bounded buffer that keeps the latest bytes written.
    /// </summary>
    public class SpeechStream : System.IO.MemoryStream
    {
        private readonly int m_intCapacity;

        public SpeechStream(int capacity) : base(capacity)
        {
            // The capacity here only decides when the stream is emptied. Because the base stream
            // can still grow, one write larger than the capacity is stored in full.
            m_intCapacity = capacity;
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            // The test uses Length, not Position. For example, with capacity 1000 and 800 bytes
            // held, writing 300 bytes clears the stream first and leaves 300.
            if (Length + count > m_intCapacity)
            {
                // Emptying the stream also moves Position back to zero, so the next write starts
                // at the beginning.
                SetLength(0);
            }
            base.Write(buffer, offset, count);
        }
    }
}
