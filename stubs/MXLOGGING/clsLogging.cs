// Stand-in for the maker's logging library MXLOGGING, which can't be had: the logger both parts are handed,
// with the overloads, enums and constants they pass. Each entry becomes one line in a log file.
using System;
using System.IO;

namespace MXLOGGING
{
    public class clsLogging
    {
        public const int LOG_LEVEL_3 = 3;
        public const int LOG_LEVEL_4 = 4;
        public const int UpdateLastShortcutModifyTime1 = 921901;
        public const int UpdateLastShortcutModifyTime2 = 921902;
        public const int UpdateLastShortcutModifyTime2_2 = 921903;
        public const int UpdateLastShortcutModifyTime3 = 921904;
        public const int UpdateLastShortcutModifyTime5 = 921905;
        public const int UpdateLastShortcutModifyTime6 = 921906;

        public enum LoggingLevel { ERR = 1, ApplicationError = 1, ApplicationReportingError = 2, DEBUG = 3, Timing = 3, FUNCTION_TO_FUNCTION_CALLS = 4, DETAILED_INFO = 5 }
        public enum LoggingSubLevel { One = 1 }
        public enum DebugLevels { UIAPI = 4 }
        public enum Action { Diagnostic = 4 }
        public enum enmActivityLogLevel { Minimal = 1, DebugInfo = 3, DetailedDebug = 5 }
        public enum enmMessageImportance { Minimum = 1 }
        public enum MESSAGE_IMPORTANCE { Error_1 = 1, Debug_3 = 3, Debug_4 = 4, Info_5 = 5 }
        public enum LOG_TYPE { Technical = 4 }
        public enum enumLevels { Err = 1, Debug = 3, Detail = 4, Verbose = 5 }
        public enum MODULE { NQCOMM = 4 }

        // Read as a value (LogLevel >= 5) and as a set of names (clsLogging.LogLevel.Trace).
        public static LogLevel LogLevel { get; set; } = LogLevel.Detailed;

        private static readonly object s_objLock = new object();
        private readonly string m_strLogFile;

        public clsLogging(string v_strLogDirectory)
        {
            Directory.CreateDirectory(v_strLogDirectory);
            m_strLogFile = Path.Combine(v_strLogDirectory, "ActivityLog.log");
        }

        public void UpdateActivityLog(long alngErrorNumber, string astrEventDescription, int ashtLevel = 0, Exception aexException = null, int ashtHistoryDisplayID = 0)
        {
            string strLine = string.Format("{0:yyyy-MM-dd HH:mm:ss.fff}\t{1}\t{2}\t{3}\t{4}", DateTime.Now, alngErrorNumber, ashtLevel,
                (astrEventDescription ?? "").Replace("\r", " ").Replace("\n", " "),
                aexException == null ? "" : (aexException.GetType().Name + ": " + aexException.Message).Replace("\r", " ").Replace("\n", " "));
            lock (s_objLock)
            {
                using (var objWriter = new StreamWriter(new FileStream(m_strLogFile, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)))
                {
                    objWriter.WriteLine(strLine);
                }
            }
        }

        public void UpdateActivityLog(long alngErrorNumber, string astrEventDescription, int ashtLevel, int ashtHistory)
        {
            UpdateActivityLog(alngErrorNumber, astrEventDescription, ashtLevel, null, ashtHistory);
        }

        public void UpdateActivityLog(long eventID, string entryDescription, eTraceType eventType, Exception addExceptionInfo = null)
        {
            UpdateActivityLog(eventID, entryDescription, (int)eventType, addExceptionInfo, 0);
        }
    }

    public enum LogLevel { Errors = 1, Trace = 3, Detail = 4, Detailed = 5 }
    public enum enumLogLevel { Warning = 2, Information = 3, Trace = 4, DiagnosticInfo = 5 }
    public enum enuLoglinePrefixes { EROR = 1, WARN = 2, INFO = 3, MTHD = 4, DETL = 5 }
    public enum eTraceType { Errors = 1, Warning = 2, Informational = 3, MethodStartEnd = 4, Low = 5 }
    public enum eTracingLayers { Logic = 4 }
    public enum NuanceMXActivityLogSeverityLevels { Exception = 1, Detail = 4, Noise = 5 }
    public enum LoggingLevel { Exception = 1, Exceptions = 1, Warning = 2, Low_Activity = 3, Debug = 4, Verbose = 5 }
    public enum SimpleDCServiceComponent { ClientInteractive = 4 }
    public enum eLogLevel { high = 1, medium = 3, low = 5 }
    public enum eTraceLayer { DataAccess = 4 }
    public enum LoggingLevelEnum { ERROR_MSGS = 1, WARNING_MSGS = 2, DETAILED_INFO_MSGS = 5 }
    public enum LOG_ENTRY_LEVEL { MXError = 1, Warning = 2, Performance = 3, Detailed = 5 }
    public enum eMessageType { ERROR_MSG = 1, WARNING = 2, TRACE = 4 }
    public enum ACTIVITY_LOG_LEVEL { MINOR_ERROR = 1, DEBUG_MESSAGE = 4, DEBUG_FUNCTION_EXIT = 5 }

    public static class Enums
    {
        public enum MessageLogTypes { ERROR_MESSAGE = 1, INFORMATION = 3, DEBUG_MESSAGE = 4, DETAIL = 5 }
        public enum Severity { Medium = 3 }
    }

    public static class MXLogging
    {
        public enum eSeverity { Exception1 = 1, Information = 3 }
    }

    public enum CommunicationActivityLogMessageCodes
    {
        ENTER = 923001, EXIT, CREATE_JOB_ENTER, CREATE_JOB_ERROR, CREATE_JOB_EXIT, CREATE_JOB_EXIT_ERROR, CREATE_JOB_EXIT_NO_LOCATION,
        CREATE_JOB_NO_LOCATION, DICTATION_LOCATION_URL, DICTATION_LOCATION_URL_MARK_CHUNKING_DONE, DICTATION_OBSERVER_DEREGISTER_STATUS,
        DICTATION_OBSERVER_DEREGISTER_URL, DICTATION_OBSERVER_URL, END_JOB_ENTER, END_JOB_ERROR, END_JOB_EXIT, END_JOB_EXIT_ERROR,
        GET_REALTIME_DICTATION_AUDIO_STATS_ERROR, GET_REALTIME_DICTATION_STATUS_ERROR, GET_REALTIME_DICTATION_SUBSTITUTED_TEXT_ERROR,
        GET_REALTIME_DICTATION_TEXT_STATS_ERROR, GET_REQUEST_WEB_RESPONSE_STATUS_CODE, MARK_CHUNKING_DONE_ENTER, MARK_CHUNKING_DONE_ERROR,
        MARK_CHUNKING_DONE_EXIT, MARK_CHUNKING_DONE_EXIT_ERROR, MARK_REALTIME_DICTATION_AUDIO_CHUNKING_DONE_ERROR,
        PERFORM_GET_REQUEST_REALTIME_DICTATION_AUDIO_STATS, PERFORM_GET_REQUEST_REALTIME_DICTATION_STATUS,
        PERFORM_GET_REQUEST_REALTIME_DICTATION_SUBSTITUTED_TEXT, PERFORM_GET_REQUEST_REALTIME_DICTATION_TEXT_STATS,
        PERFORM_POST_REQUEST_CREATE_REALTIME_DICTATION, PERFORM_POST_REQUEST_CREATE_REALTIME_DICTATION_OBSERVER,
        PERFORM_POST_REQUEST_OBSERVER_DEREGISTER, PERFORM_POST_REQUEST_REALTIME_DICTATION_MARK_AUDIO_CHUNK_DONE,
        POST_REQUEST_WEB_RESPONSE_STATUS_CODE, REALTIMEDICTATION_CREATE_REQUEST_ERROR, REALTIMEDICTATION_OBSERVER_DEREGISTER_ERROR,
        REALTIME_DICTATION_MARK_AUDIO_CHUNK_DONE_STATUS, REAL_TIME_DICTATION_FINAL_STATUS, WEB_EXCEPTION_RETRY_FAILED,
        WEB_EXCEPTION_RETRY_PRIOR_TO_FINAL_FAILURE
    }
}
