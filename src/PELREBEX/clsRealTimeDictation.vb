Imports MXLOGGING
Imports RALDEREN
Imports System.IO
Imports System.Net

''' <summary>
''' Holds one real-time dictation job. CreateJob stores the credentials, bearer token and job
''' settings, and records the dictation and observer URLs that every later request is built on. All
''' network calls are synchronous and block for the whole retry cycle. They report failure by
''' returning "" and raising an event.
''' </summary>
Public Class clsRealTimeDictation

    'Class-level declarations
    Private m_clsMXLogging As clsLogging
    ''' <summary>
    ''' This is the number of extra attempts after the first, so 0 means a single request with no
    ''' retry.
    ''' </summary>
    Private m_bytInternetConnectionRetryAttempts As Byte
    ''' <summary>
    ''' Request timeout in seconds, multiplied by 1000 before each request sets
    ''' HttpWebRequest.Timeout. That property accepts only -1 or values of zero and above, so any
    ''' negative setting makes the assignment throw ArgumentOutOfRangeException. That exception is
    ''' not a WebException, so it is reported once with False rather than retried.
    ''' </summary>
    Private m_shtWebRequestTimeoutSeconds As Int16
    ''' <summary>
    ''' Pause handed to Thread.Sleep after a failed attempt that will be retried. It is never taken
    ''' before the first attempt or after the last one, so a retry setting of 3 sleeps exactly 3
    ''' times when every attempt fails.
    ''' </summary>
    Private m_intInternetConnectionRetryIntervalMilliseconds As Integer
    ''' <summary>
    ''' Base address used only by the dictation and observer create requests. The path is appended
    ''' by plain concatenation. Every later request is built on the URLs those two requests return,
    ''' not on this value.
    ''' </summary>
    Private m_strServerURL As String
    ''' <summary>
    ''' Set by CreateJob and sent twice: as "external-id" when the dictation is created and as
    ''' "client" when the observer is registered.
    ''' </summary>
    Private m_strJobID As String
    Private m_bytInstanceID As Byte
    ''' <summary>
    ''' Stored raw by CreateJob. Only the text that TranslateSpeechTopic returns for it is ever
    ''' posted.
    ''' </summary>
    Private m_strTopic As String
    ''' <summary>
    ''' Used three ways: as the "profile" form value, as the name in the Basic credentials and as
    ''' the part before the colon in the Bearer header. The constructor sets it and CreateJob
    ''' overwrites it.
    ''' </summary>
    Private m_strUserID As String
    ''' <summary>
    ''' Read only when a Basic header is built. For the create, observer, deregister, chunking-done
    ''' and status requests that happens only while the bearer token is "", but the substituted-text
    ''' and both stats requests always send it.
    ''' </summary>
    Private m_strPassword As String

    ''' <summary>
    ''' Created by the constructor with the same logger. It supplies the form encoder for every
    ''' request body and the status-code text written to the log after each response.
    ''' </summary>
    Private m_clsUtility As clsUtility
    ''' <summary>
    ''' Base for every per-dictation request: "/audio/done", "/substitutedText", "/audio/stats",
    ''' "/text/stats" and "/stats" are appended to it. It is also posted as the "url" value when the
    ''' observer is registered.
    ''' </summary>
    Private m_strRealTimeDictationLocationURL As String
    ''' <summary>
    ''' Filled only by the observer request inside CreateJob. The deregister request appends
    ''' "/deregister" to it.
    ''' </summary>
    Private m_strRealTimeDictationObserverLocationURL As String
    ''' <summary>
    ''' Returns the stored field as is. If the dictation was created but the observer was not,
    ''' CreateJob returns False and this still holds the dictation URL. It is Nothing before any
    ''' CreateJob, and also when the 201 reply carried no Location header.
    ''' </summary>
    Public ReadOnly Property RealTimeDictationLocation As String
        Get
            RealTimeDictationLocation = m_strRealTimeDictationLocationURL
        End Get
    End Property
    ''' <summary>
    ''' Backing field for InstanceActive. EndJob writes the field directly instead of going through
    ''' the property.
    ''' </summary>
    Private m_blnInstanceActive As Boolean
    Public Property InstanceActive As Boolean
        Get
            InstanceActive = m_blnInstanceActive
        End Get
        Set(value As Boolean)
            m_blnInstanceActive = value
        End Set
    End Property
    Private m_blnFinishedChunkingAudio As Boolean
    ''' <summary>
    ''' Like the other Boolean properties below, this only stores and returns a flag. Setting it
    ''' sends no request and changes no other field.
    ''' </summary>
    Public Property FinishedChunkingAudio As Boolean
        Get
            FinishedChunkingAudio = m_blnFinishedChunkingAudio
        End Get
        Set(value As Boolean)
            m_blnFinishedChunkingAudio = value
        End Set
    End Property
    Private m_blnFinishedPollingText As Boolean
    Public Property FinishedPollingText As Boolean
        Get
            FinishedPollingText = m_blnFinishedPollingText
        End Get
        Set(value As Boolean)
            m_blnFinishedPollingText = value
        End Set
    End Property
    Private m_blnIsMain As Boolean
    Public Property IsMain As Boolean
        Get
            IsMain = m_blnIsMain
        End Get
        Set(value As Boolean)
            m_blnIsMain = value
        End Set
    End Property
    Private m_blnFinishedChunkingAudioClear As Boolean
    Public Property FinishedChunkingAudioClear As Boolean
        Get
            FinishedChunkingAudioClear = m_blnFinishedChunkingAudioClear
        End Get
        Set(value As Boolean)
            m_blnFinishedChunkingAudioClear = value
        End Set
    End Property
    Private m_blnReadyForChunking As Boolean
    Public Property ReadyForChunking As Boolean
        Get
            ReadyForChunking = m_blnReadyForChunking
        End Get
        Set(value As Boolean)
            m_blnReadyForChunking = value
        End Set
    End Property
    Private m_strDictationDemographics As String
    ''' <summary>
    ''' Posted as the "directText" form value when the dictation is created. The dictionary turns it
    ''' into the text "True" or "False".
    ''' </summary>
    Private m_blnDirectText As Boolean

    ''' <summary>
    ''' It starts as "" so that any request made before CreateJob uses Basic authorization.
    ''' </summary>
    Private m_strBearerToken As String = ""

    ''' <summary>
    ''' Names of response headers. Lookups through WebHeaderCollection ignore case, so "location"
    ''' matches the standard Location header.
    ''' </summary>
    Private Structure ResponseHeaders
        Const CURRENT_TIME_MILLISECONDS As String =
            "X-nVoq-Server-Current-Time-Millis"

        Const EXPIRATION_DATE_MILLISECONDS As String =
            "X-nVoq-Credential-Expiration-Date"

        Const EXPIRATION_NOTIFICATION_DAYS As String =
            "X-nVoq-Credential-Expiration-Notification-Days"

        Const PASSWORD_STRENGTH As String =
            "X-nVoq-Password-Strength"

        ''' <summary>
        ''' Both create requests read this header from a 201 reply. Its value becomes either the
        ''' dictation URL or the observer URL that all later requests are built on.
        ''' </summary>
        Const DICTATION_LOCATION As String =
            "location"
    End Structure

    'Class Constructor
    Public Sub New(ByRef r_clsMXLogging As clsLogging, ByVal v_bytInternetConnectionRetryAttempts As Byte, ByVal v_shtWebRequestTimeoutSeconds As Int16, ByVal v_intInternetConnectionRetryIntervalMilliseconds As Integer, ByVal v_strServerURL As String, ByVal v_strUserID As String, ByVal v_strPassword As String, ByVal v_bytInstanceID As Byte)
        ' The logger arrives ByRef, but the field keeps the object reference it holds now.
        ' Reassigning the caller's variable later does not change the logger this instance writes
        ' to.
        m_clsMXLogging = r_clsMXLogging
        m_bytInternetConnectionRetryAttempts = v_bytInternetConnectionRetryAttempts
        m_shtWebRequestTimeoutSeconds = v_shtWebRequestTimeoutSeconds
        m_intInternetConnectionRetryIntervalMilliseconds = v_intInternetConnectionRetryIntervalMilliseconds
        m_strServerURL = v_strServerURL
        m_strUserID = v_strUserID
        m_strPassword = v_strPassword
        m_bytInstanceID = v_bytInstanceID
        ' Built after the logger field is assigned, so the helper receives the same logger
        ' instance.
        m_clsUtility = New clsUtility(m_clsMXLogging)
    End Sub

    ''' <summary>
    ''' Returns True only when both the dictation URL and the observer URL come back non-empty. The
    ''' user ID and password passed here replace the ones given to the constructor. InstanceActive
    ''' is not changed here.
    ''' </summary>
    Public Function CreateJob(ByVal v_strTopic As String, ByVal v_strJobID As String, ByVal v_strUserID As String, ByVal v_strPassword As String, ByVal v_strDictationDemographics As String, ByVal v_blnDirectText As Boolean, ByVal v_strBearerToken As String) As Boolean
        ' The whole job setup sits in one Try, so a failure at any step leaves the method through
        ' the single False path in the Catch below.
        Try
            m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.CREATE_JOB_ENTER, "Enter", NuanceMXActivityLogSeverityLevels.Detail, 4)
            ' Stored before any request runs. Both create calls below, and every later request
            ' that checks the token, then send Bearer credentials. Passing "" here switches them
            ' all to Basic for this job.
            m_strBearerToken = v_strBearerToken
            ' Must be set before the requests, because the dictation posts it as "external-id" and
            ' the observer posts it as "client".
            m_strJobID = v_strJobID
            ' Both URLs are cleared before the requests so that, if anything below throws, no URL
            ' from an earlier job is left for the later requests.
            m_strRealTimeDictationLocationURL = ""
            m_strRealTimeDictationObserverLocationURL = ""
            ' The topic, credentials and direct-text flag must already be in the fields when
            ' RealTimeDictationCreateRequest runs, because it reads them from the fields rather
            ' than taking parameters.
            m_strTopic = v_strTopic
            m_strUserID = v_strUserID
            m_strPassword = v_strPassword
            m_strDictationDemographics = v_strDictationDemographics
            m_blnDirectText = v_blnDirectText

            ' The dictation must be created first, because the observer request posts
            ' m_strRealTimeDictationLocationURL as its "url" value. The observer is still
            ' requested when this returns "", and the check below fails the job either way.
            m_strRealTimeDictationLocationURL = RealTimeDictationCreateRequest()
            ' Logged at Noise level. A Nothing URL concatenates as empty text, so the log line
            ' then shows nothing after the colon.
            m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.DICTATION_LOCATION_URL, "Dictation Location URL: " & m_strRealTimeDictationLocationURL, NuanceMXActivityLogSeverityLevels.Noise, 4)
            ' Both private calls handle their own failures. By the time this line returns, any
            ' error or unauthorized event raised by either call has already run its handlers on
            ' this thread.
            m_strRealTimeDictationObserverLocationURL = RealTimeDictationCreateObserver()
            m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.DICTATION_OBSERVER_URL, "Dictation Observer URL: " & m_strRealTimeDictationObserverLocationURL, NuanceMXActivityLogSeverityLevels.Noise, 4)
            ' In Visual Basic, = treats Nothing as equal to "", so a missing Location header also
            ' fails the job here.
            If m_strRealTimeDictationLocationURL = "" Or m_strRealTimeDictationObserverLocationURL = "" Then
                'Real-time dictation location or observer was not returned
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.CREATE_JOB_NO_LOCATION, "Error dictation Location/Observer URL was not returned", NuanceMXActivityLogSeverityLevels.Exception, 4)
                ' Returning False leaves the URL fields as the two calls set them. A dictation
                ' that was created stays recorded even though the job is reported as failed.
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.CREATE_JOB_EXIT_NO_LOCATION, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                Return False
            End If
            m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.CREATE_JOB_EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
            ' True means both URLs are set, which the per-dictation requests and the deregister
            ' request need.
            Return True


        Catch ex As Exception
            ' Each private method catches everything thrown inside its loop's Try. This handler
            ' therefore sees only exceptions raised outside those blocks, such as by a logging
            ' call, or thrown from within their Catch or Finally code.
            m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.CREATE_JOB_ERROR, "Error creating real time dictation job" & ex.Message.ToString, NuanceMXActivityLogSeverityLevels.Exception, ex, 4)
            m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.CREATE_JOB_EXIT_ERROR, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True whenever no exception escapes. The deregister result is discarded, and
    ''' InstanceActive is cleared even when deregistering failed.
    ''' </summary>
    Public Function EndJob() As Boolean
        ' If the deregister call throws past its own handlers, control jumps to the Catch below.
        ' The flag assignment is then skipped and InstanceActive keeps its old value.
        Try

            m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.END_JOB_ENTER, "Enter", NuanceMXActivityLogSeverityLevels.Detail, 4)
            ' The response text is only logged by the callee; failures surface through the error
            ' events.
            Dim strUselessResponse As String = RealTimeDictationDeregisterObserver()
            m_blnInstanceActive = False
            m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.END_JOB_EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
            ' Always True on this path, whether the deregister request got 200, a different
            ' success status, an authorization failure or exhausted its retries.
            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.END_JOB_ERROR, "Error ending real time dictation job" & ex.Message.ToString, NuanceMXActivityLogSeverityLevels.Exception, ex, 4)
            m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.END_JOB_EXIT_ERROR, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True whenever no exception escapes. The private call reports failure only by
    ''' returning "" and raising events, so a failed request still yields True here.
    ''' </summary>
    Public Function MarkChunkingDone() As Boolean
        ' Only an exception escaping the private call or a logging call makes this return False.
        Try

            m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.MARK_CHUNKING_DONE_ENTER, "Enter", NuanceMXActivityLogSeverityLevels.Detail, 4)
            ' POSTs value=True to "/audio/done" under the dictation URL. Its returned text is
            ' discarded here.
            RealTimeDictationMarkChunkingDone()
            m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.MARK_CHUNKING_DONE_EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.MARK_CHUNKING_DONE_ERROR, "Error marking real time dictation job chunking done" & ex.Message.ToString, NuanceMXActivityLogSeverityLevels.Exception, ex, 4)
            m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.MARK_CHUNKING_DONE_EXIT_ERROR, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates the dictation by POSTing form settings to the factory path under the server URL,
    ''' then returns the Location header of a 201 reply. Each attempt builds a fresh request, header
    ''' set and body. A WebException is retried up to the configured count. Any other exception, a
    ''' success status other than 201, or a WebException that IsAccountIssue accepts returns "" at
    ''' once.
    ''' </summary>
    Private Function RealTimeDictationCreateRequest() As String
        m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.ENTER, "Enter", NuanceMXActivityLogSeverityLevels.Detail, 4)
        ' Declared outside the Try so that the Finally block can close a response still open when
        ' an exception is thrown after GetResponse.
        Dim httpWebResponse As HttpWebResponse = Nothing
        Dim httpWebRequest As HttpWebRequest

        Dim strResult As String = ""
        Dim strLocation As String = ""
        ' Replaced on every attempt inside the loop, so this first instance is never filled.
        Dim postVars As New Dictionary(Of String, String)
        ' The Byte counter only increments while it is below the retry setting, and the final
        ' attempt returns before the increment. Even a setting of 255 therefore cannot overflow
        ' it.
        Dim bytRetryIteration As Byte = 0
        ' The counter starts at 0 and the loop runs while it is at most the retry setting, so a
        ' setting of 3 allows up to 4 requests with 3 sleeps between them. With a 30-second
        ' timeout and a 2000 ms interval, the caller can be blocked for about 4 x 30 + 3 x 2 = 126
        ' seconds.
        Do Until bytRetryIteration > m_bytInternetConnectionRetryAttempts
            Try
                ' The factory path is appended directly to the server URL. The WebRequest returned
                ' by Create is narrowed to HttpWebRequest by the assignment. An address that is
                ' not http or https makes Create or that cast throw an exception other than
                ' WebException, which takes the non-retried path.
                httpWebRequest = WebRequest.Create(m_strServerURL & "/SCDictation/rest/sayit/factory/dictations")
                httpWebRequest.Method = "POST"
                ' A bearer token set by CreateJob takes priority over the password, and Nothing is
                ' treated like "", so it selects Basic. The header carries the user ID and the
                ' token joined by a colon, without encoding.
                If m_strBearerToken <> "" Then
                    'Bearer token was created during the login session
                    httpWebRequest.Headers.Add("Authorization", "Bearer " & Me.m_strUserID & ":" & Me.m_strBearerToken)
                Else
                    ' Encoding.ASCII writes any character outside ASCII as '?', so such characters
                    ' in the user ID or password are sent as '?'.
                    httpWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(Me.m_strUserID & ":" & Me.m_strPassword)))
                End If
                ' Matches the body written below, which is form-encoded text.
                httpWebRequest.ContentType = "application/x-www-form-urlencoded"
                ' Seconds are converted to milliseconds, so 30 becomes 30000. The Int16 limit of
                ' 32767 seconds gives 32767000, which fits in the Integer property.
                httpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * 1000
                ' A new dictionary is made on each attempt because Add throws on a key that is
                ' already present.
                postVars = New Dictionary(Of String, String)
                'NOTE: We do not set the max duration nor amplitude tests so default values are taken from the speech session attributes
                postVars.Add( _
                                "profile", m_strUserID _
                                )
                ' The dictionary holds strings, so True is converted to the text "True" (and False
                ' to "False") before encoding. This relies on Option Strict being off for this
                ' file.
                postVars.Add( _
                                "streaming", True)
                ' The audio format is fixed for every job, and no field or parameter can change
                ' it.
                postVars.Add( _
                                "audio-format", "ogg")
                ' Whatever text TranslateSpeechTopic returns for the stored topic is posted. The
                ' raw topic is never sent.
                postVars.Add( _
                "topic", TranslateSpeechTopic(m_strTopic))
                ' The same job ID is posted again as "client" when the observer is registered, so
                ' both server resources carry it.
                postVars.Add( _
                                "external-id", m_strJobID _
                                )
                postVars.Add( _
                                "dictation-context-text", "word ")   'can send up to 23 chars of preceding text to change the selection of dictations

                ' The value 5 equals the length of the context text "word " (four letters and a
                ' space).
                postVars.Add( _
                                "selection-offset", "5")
                postVars.Add( _
                             "selection-active-text", "0")
                ' An empty value is still a dictionary entry, so it is passed to the form encoder
                ' like the other keys.
                postVars.Add( _
                             "metadata", "") 'generally is empty

                ' As with "streaming", the Boolean becomes the text "False" when it is added to
                ' the string dictionary.
                postVars.Add("builtinSubstitutions", False)

                postVars.Add("directText", m_blnDirectText)


                ' The body is the ASCII bytes of the form-encoded string.
                Dim request As Byte() = System.Text.Encoding.ASCII.GetBytes(m_clsUtility.ToXwwwFromUrlEncoded(postVars))
                Dim newStream As Stream
                ' GetRequestStream opens the connection, so a network failure can surface here as
                ' a WebException. It is retried the same way as one raised by GetResponse.
                newStream = httpWebRequest.GetRequestStream()
                Try
                    ' Writes the whole encoded body in one call, starting at offset 0.
                    newStream.Write(request, 0, request.Length)
                Finally
                    ' The body must be complete and its stream closed before GetResponse sends the
                    ' request.
                    newStream.Close()
                End Try
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.PERFORM_POST_REQUEST_CREATE_REALTIME_DICTATION, "Executing POST for creating real time dictation to nVoq", NuanceMXActivityLogSeverityLevels.Detail, 4)
                ' The returned WebResponse is narrowed to HttpWebResponse by implicit conversion,
                ' so StatusCode and the header lookup below are available.
                httpWebResponse = httpWebRequest.GetResponse()
                ' The status is logged before it is checked. A success status other than 201
                ' therefore still shows in the log, even though no event is raised for it.
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.POST_REQUEST_WEB_RESPONSE_STATUS_CODE, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(httpWebResponse.StatusCode), NuanceMXActivityLogSeverityLevels.Detail, 4)
                ' Only 201 Created counts as success. Error statuses never reach this line, so the
                ' else branch covers other non-error statuses such as 200, which return "" without
                ' a retry.
                If httpWebResponse.StatusCode = HttpStatusCode.Created Then
                    ' "location" is the standard HTTP Location header naming the newly created
                    ' resource, and WebHeaderCollection ignores case when looking up names. If the
                    ' header is absent the result is Nothing, which CreateJob treats the same as
                    ' "".
                    strLocation = httpWebResponse.Headers.Get(ResponseHeaders.DICTATION_LOCATION)
                Else
                    ' No event is raised on this path, so CreateJob sees "" with only the log to
                    ' explain it. The response is closed and cleared first, so the Finally block
                    ' has nothing left to close.
                    httpWebResponse.Close()
                    httpWebResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                    Return ""
                End If
                ' The exit entry is written before the response is closed. By then strLocation
                ' already holds the header value, so closing does not affect the result.
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                httpWebResponse.Close()
                httpWebResponse = Nothing
                Return strLocation

            Catch exweException As WebException
                ' Closing the error response releases its connection. An unclosed response would
                ' keep that connection busy, and the retry or later requests to the same host
                ' could wait for it.
                If exweException.Response IsNot Nothing Then exweException.Response.Close()
                ' HttpWebRequest raises WebException for HTTP error statuses (400 and above) as
                ' well as for connection failures. Only a TLS channel failure or a 401 reply counts
                ' as an authorization failure: the handler is told, and nothing is logged or retried.
                ' Every other WebException, including a 404 or a 500, takes the retry path.
                If IsAccountIssue(exweException) Then
                    ' No retry and no log entry on this path. The handler runs on this thread, ""
                    ' is returned, and the Finally block still clears the locals.
                    RaiseEvent RealTimeDictationUnauthorizedExceptionInternal()
                    Return ""
                ElseIf bytRetryIteration = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.WEB_EXCEPTION_RETRY_FAILED, "Network connection issues. All retries failed. " & exweException.Message.ToString, NuanceMXActivityLogSeverityLevels.Exception, exweException, 4)
                    ' True tells the handler that the failure was a network error that lasted
                    ' through every retry.
                    RaiseEvent RealTimeDictationOnErrorInternal(True, exweException)
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                    Return ""
                End If
                ' The counter is raised, the pause is taken, and only then does the log name the
                ' coming attempt. With a setting of 3 the entries read 1 of 3, 2 of 3 and 3 of 3.
                bytRetryIteration += 1
                System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.WEB_EXCEPTION_RETRY_PRIOR_TO_FINAL_FAILURE, "Network connection issue. Starting retry attempt " & bytRetryIteration & " of " & m_bytInternetConnectionRetryAttempts, NuanceMXActivityLogSeverityLevels.Detail, 4)
            Catch ex As Exception
                ' Exceptions that are not WebExceptions end up here, for example a failure inside
                ' the form encoder, an invalid timeout value or a bad request address.
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.REALTIMEDICTATION_CREATE_REQUEST_ERROR, "Error occurred while creating real time dictation request. " & ex.Message.ToString, NuanceMXActivityLogSeverityLevels.Exception, ex, 4)
                ' Exceptions other than WebException are never retried, and False marks them for
                ' the handler. The handler runs on this thread before "" is returned.
                RaiseEvent RealTimeDictationOnErrorInternal(False, ex)
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                Return ""
            Finally
                ' Runs on every exit from the Try, including each Return. On the normal paths the
                ' response is already Nothing, so this close matters only when an exception was
                ' thrown after GetResponse.
                If httpWebResponse IsNot Nothing Then httpWebResponse.Close()
                httpWebResponse = Nothing
                httpWebRequest = Nothing
                postVars = Nothing
            End Try
        Loop
        ' Every path inside the loop either returns or retries, and the counter never passes the
        ' setting. This line only satisfies the rule that a function must return a value.
        Return ""
    End Function

    ''' <summary>
    ''' Registers an observer for the dictation by POSTing the job ID, the dictation URL and a
    ''' lifetime to the observers path under the server URL. It returns the Location header of a 201
    ''' reply and follows the same retry and event rules as the dictation request.
    ''' </summary>
    Private Function RealTimeDictationCreateObserver() As String
        m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.ENTER, "Enter", NuanceMXActivityLogSeverityLevels.Detail, 4)
        Dim httpWebResponse As HttpWebResponse = Nothing
        Dim httpWebRequest As HttpWebRequest

        Dim strResult As String = ""
        Dim strLocation As String = ""
        Dim bytRetryIteration As Byte = 0
        Dim postVars As New Dictionary(Of String, String)
        Do Until bytRetryIteration > m_bytInternetConnectionRetryAttempts
            Try
                ' Built on the server URL, not the dictation URL, so this request is still sent
                ' when dictation creation returned "".
                httpWebRequest = WebRequest.Create(m_strServerURL & "/SCDictation/rest/nvoq/observers")

                httpWebRequest.Method = "POST"
                ' Uses the same credential choice as the dictation request, so both create calls
                ' of one job authenticate the same way.
                If m_strBearerToken <> "" Then
                    'Bearer token was created during the login session
                    httpWebRequest.Headers.Add("Authorization", "Bearer " & Me.m_strUserID & ":" & Me.m_strBearerToken)
                Else
                    'Basic authorization 
                    httpWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(Me.m_strUserID & ":" & Me.m_strPassword)))
                End If
                httpWebRequest.ContentType = "application/x-www-form-urlencoded"

                httpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * 1000
                'Post data here should be something like:
                '                client = 1234 & url = http://localhost:8080/SCDictation/rest/nvoq/observers&minutesToLive=60
                postVars = New Dictionary(Of String, String)
                ' The job ID, the same value sent earlier as "external-id".
                postVars.Add("client", m_strJobID)
                ' Read from the field CreateJob has just filled. When dictation creation failed
                ' this is "" or Nothing, and the request is sent anyway.
                postVars.Add("url", m_strRealTimeDictationLocationURL)
                ' As with the other values, the dictionary holds strings, so 3600 is posted as the
                ' text "3600".
                postVars.Add("minutesToLive", 3600)

                Dim request As Byte() = System.Text.Encoding.ASCII.GetBytes(m_clsUtility.ToXwwwFromUrlEncoded(postVars))
                Dim newStream As Stream
                ' As in the dictation request, a connection failure while opening the stream is a
                ' WebException and goes through the retry path.
                newStream = httpWebRequest.GetRequestStream()
                Try
                    newStream.Write(request, 0, request.Length)
                Finally
                    newStream.Close()
                End Try

                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.PERFORM_POST_REQUEST_CREATE_REALTIME_DICTATION_OBSERVER, "Executing POST for creating real time dictation observer to nVoq", NuanceMXActivityLogSeverityLevels.Detail, 4)
                httpWebResponse = httpWebRequest.GetResponse()
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.POST_REQUEST_WEB_RESPONSE_STATUS_CODE, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(httpWebResponse.StatusCode), NuanceMXActivityLogSeverityLevels.Detail, 4)
                ' Only 201 Created yields an observer URL. Any other success status returns ""
                ' without an event, and that makes CreateJob report the job as failed.
                If httpWebResponse.StatusCode = HttpStatusCode.Created Then
                    ' The header value becomes the observer URL, the base for the later deregister
                    ' request.
                    strLocation = httpWebResponse.Headers.Get(ResponseHeaders.DICTATION_LOCATION)
                Else
                    httpWebResponse.Close()
                    httpWebResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                    Return ""
                End If
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                httpWebResponse.Close()
                httpWebResponse = Nothing
                Return strLocation

            Catch exweException As WebException
                If exweException.Response IsNot Nothing Then exweException.Response.Close()
                If IsAccountIssue(exweException) Then
                    RaiseEvent RealTimeDictationUnauthorizedExceptionInternal()
                    Return ""
                ElseIf bytRetryIteration = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.WEB_EXCEPTION_RETRY_FAILED, "Network connection issues. All retries failed. " & exweException.Message.ToString, NuanceMXActivityLogSeverityLevels.Exception, exweException, 4)
                    ' After the last attempt the network failure is logged and reported with True.
                    ' CreateJob then receives "" and fails the job.
                    RaiseEvent RealTimeDictationOnErrorInternal(True, exweException)
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                    Return ""
                End If
                ' The configured pause blocks the thread that called CreateJob before the next
                ' attempt.
                bytRetryIteration += 1
                System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.WEB_EXCEPTION_RETRY_PRIOR_TO_FINAL_FAILURE, "Network connection issue. Starting retry attempt " & bytRetryIteration & " of " & m_bytInternetConnectionRetryAttempts, NuanceMXActivityLogSeverityLevels.Detail, 4)
            Catch ex As Exception
                ' Logged under the same code as failures while creating the dictation; only the
                ' message text tells the two apart.
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.REALTIMEDICTATION_CREATE_REQUEST_ERROR, "Error occurred while creating real time dictation observer. " & ex.Message.ToString, NuanceMXActivityLogSeverityLevels.Exception, ex, 4)
                RaiseEvent RealTimeDictationOnErrorInternal(False, ex)
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                Return ""
            Finally
                ' Also runs on the retry path, so each new attempt starts with no response or
                ' request left from the previous one.
                If httpWebResponse IsNot Nothing Then httpWebResponse.Close()
                httpWebResponse = Nothing
                httpWebRequest = Nothing
                postVars = Nothing
            End Try
        Loop
        Return ""
    End Function

    ''' <summary>
    ''' Asks the server to drop the observer by POSTing, with no body, to "/deregister" under the
    ''' observer URL. It returns the text of a 200 reply and uses the same retry and event rules as
    ''' the other requests.
    ''' </summary>
    Private Function RealTimeDictationDeregisterObserver() As String
        m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.ENTER, "Enter", NuanceMXActivityLogSeverityLevels.Detail, 4)
        Dim httpWebResponse As HttpWebResponse = Nothing
        Dim httpWebRequest As HttpWebRequest

        Dim strResult As String = ""

        Dim bytRetryIteration As Byte = 0
        Do Until bytRetryIteration > m_bytInternetConnectionRetryAttempts
            Try
                ' Logged on every attempt, so a retried deregister shows the URL once per try.
                ' When no observer URL was stored the address is only "/deregister", which cannot
                ' yield an HttpWebRequest, so the failure is reported once with False.
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.DICTATION_OBSERVER_DEREGISTER_URL, "De-register Observer URL: " & m_strRealTimeDictationObserverLocationURL, NuanceMXActivityLogSeverityLevels.Noise, 4)

                ' This request is built on the observer URL returned by CreateJob and is a POST
                ' with no body.
                httpWebRequest = WebRequest.Create(m_strRealTimeDictationObserverLocationURL & "/deregister")
                httpWebRequest.Method = "POST"

                ' Unlike the substituted-text and stats GET requests, this POST uses the bearer
                ' token when one is set.
                If m_strBearerToken <> "" Then
                    'Bearer token was created during the login session
                    httpWebRequest.Headers.Add("Authorization", "Bearer " & Me.m_strUserID & ":" & Me.m_strBearerToken)
                Else
                    'Basic authorization 
                    httpWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(Me.m_strUserID & ":" & Me.m_strPassword)))
                End If
                ' No ContentType is set and no request stream is opened, because nothing is
                ' written to the body.
                httpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * 1000
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.PERFORM_POST_REQUEST_OBSERVER_DEREGISTER, "Executing POST for real time dictation deregister observer to nVoq", NuanceMXActivityLogSeverityLevels.Detail, 4)
                httpWebResponse = httpWebRequest.GetResponse()
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.POST_REQUEST_WEB_RESPONSE_STATUS_CODE, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(httpWebResponse.StatusCode), NuanceMXActivityLogSeverityLevels.Detail, 4)
                ' Only 200 OK counts as success, and the body is logged as the deregister status.
                If httpWebResponse.StatusCode = HttpStatusCode.OK Then
                    ' The body is decoded as UTF-8; the charset the response declares is not
                    ' consulted.
                    Dim objStreamReader As New StreamReader(httpWebResponse.GetResponseStream(), System.Text.Encoding.UTF8)
                    strResult = objStreamReader.ReadToEnd
                    objStreamReader.BaseStream.Flush()
                    objStreamReader.Close()
                    objStreamReader = Nothing
                    ' The body is only logged here, and EndJob discards the returned text.
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.DICTATION_OBSERVER_DEREGISTER_STATUS, "Real time dictation observer deregister status:=" & strResult, NuanceMXActivityLogSeverityLevels.Detail, 4)
                Else
                    httpWebResponse.Close()
                    httpWebResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                    ' A success status other than 200 returns "" without an event, and EndJob
                    ' still reports success.
                    Return ""
                End If
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                httpWebResponse.Close()
                httpWebResponse = Nothing
                ' An empty 200 body also returns "", which a caller cannot tell apart from a
                ' failure.
                Return strResult

            Catch exweException As WebException
                If exweException.Response IsNot Nothing Then exweException.Response.Close()
                ' An authorization failure during EndJob still raises the unauthorized event.
                ' EndJob then clears InstanceActive and returns True.
                If IsAccountIssue(exweException) Then
                    RaiseEvent RealTimeDictationUnauthorizedExceptionInternal()
                    Return ""
                ElseIf bytRetryIteration = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.WEB_EXCEPTION_RETRY_FAILED, "Network connection issues. All retries failed. " & exweException.Message.ToString, NuanceMXActivityLogSeverityLevels.Exception, exweException, 4)
                    RaiseEvent RealTimeDictationOnErrorInternal(True, exweException)
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                    Return ""
                End If
                ' With a retry setting of 2 and a deregister that keeps failing, EndJob blocks
                ' through 3 timeouts and 2 pauses before it returns.
                bytRetryIteration += 1
                System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.WEB_EXCEPTION_RETRY_PRIOR_TO_FINAL_FAILURE, "Network connection issue. Starting retry attempt " & bytRetryIteration & " of " & m_bytInternetConnectionRetryAttempts, NuanceMXActivityLogSeverityLevels.Detail, 4)
            Catch ex As Exception
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.REALTIMEDICTATION_OBSERVER_DEREGISTER_ERROR, "Error occurred while deregisterning real time dictation observer. " & ex.Message.ToString, NuanceMXActivityLogSeverityLevels.Exception, ex, 4)
                RaiseEvent RealTimeDictationOnErrorInternal(False, ex)
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                Return ""
            Finally
                ' No body dictionary is used in this method, so only the response and the request
                ' are cleared here.
                If httpWebResponse IsNot Nothing Then httpWebResponse.Close()
                httpWebResponse = Nothing
                httpWebRequest = Nothing
            End Try
        Loop
        Return ""
    End Function
    ''' <summary>
    ''' Fetches the substituted text of the dictation with a GET to "/substitutedText" under the
    ''' dictation URL. It returns the raw body of a 200 reply, or "" on failure, with the same retry
    ''' and event rules as the other requests.
    ''' </summary>
    Private Function RealTimeDictationGetSubstitutedText() As String
        m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.ENTER, "Enter", NuanceMXActivityLogSeverityLevels.Detail, 4)
        Dim httpWebResponse As HttpWebResponse = Nothing
        Dim httpWebRequest As HttpWebRequest

        Dim strResult As String = ""
        Dim bytRetryIteration As Byte = 0
        Do Until bytRetryIteration > m_bytInternetConnectionRetryAttempts
            Try
                ' Needs the dictation URL stored by CreateJob. Before that, the address is not
                ' http, and the request fails on the non-retried path with False.
                httpWebRequest = WebRequest.Create(m_strRealTimeDictationLocationURL & "/substitutedText")
                httpWebRequest.Method = "GET"
                ' This GET always sends Basic credentials from the user ID and password, even when
                ' a bearer token is set, as do the audio and text stats requests.
                httpWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(Me.m_strUserID & ":" & Me.m_strPassword)))
                httpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * 1000
                ' Asks for XML. The body is read as UTF-8 text and returned unchanged, and ""
                ' means failure.
                httpWebRequest.Accept = "text/xml"
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.PERFORM_GET_REQUEST_REALTIME_DICTATION_SUBSTITUTED_TEXT, "Executing GET for real time dictation substituted text to nVoq", NuanceMXActivityLogSeverityLevels.Detail, 4)
                httpWebResponse = httpWebRequest.GetResponse()
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.GET_REQUEST_WEB_RESPONSE_STATUS_CODE, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(httpWebResponse.StatusCode), NuanceMXActivityLogSeverityLevels.Detail, 4)
                ' Only 200 OK counts here, so 204 No Content or any other success status returns
                ' "" without an event.
                If httpWebResponse.StatusCode = HttpStatusCode.OK Then
                    Dim objStreamReader As New StreamReader(httpWebResponse.GetResponseStream(), System.Text.Encoding.UTF8)
                    ' ReadToEnd pulls the whole body into memory before the response is closed.
                    strResult = objStreamReader.ReadToEnd
                    objStreamReader.BaseStream.Flush()
                    objStreamReader.Close()
                    objStreamReader = Nothing
                Else
                    httpWebResponse.Close()
                    httpWebResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                    Return ""
                End If
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                httpWebResponse.Close()
                httpWebResponse = Nothing
                Return strResult

            Catch exweException As WebException
                If exweException.Response IsNot Nothing Then exweException.Response.Close()
                ' Authorization is checked before the retry count, so an authorization failure
                ' stops at once even on the first attempt.
                If IsAccountIssue(exweException) Then
                    RaiseEvent RealTimeDictationUnauthorizedExceptionInternal()
                    Return ""
                ElseIf bytRetryIteration = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.WEB_EXCEPTION_RETRY_FAILED, "Network connection issues. All retries failed. " & exweException.Message.ToString, NuanceMXActivityLogSeverityLevels.Exception, exweException, 4)
                    RaiseEvent RealTimeDictationOnErrorInternal(True, exweException)
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                    Return ""
                End If
                bytRetryIteration += 1
                System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.WEB_EXCEPTION_RETRY_PRIOR_TO_FINAL_FAILURE, "Network connection issue. Starting retry attempt " & bytRetryIteration & " of " & m_bytInternetConnectionRetryAttempts, NuanceMXActivityLogSeverityLevels.Detail, 4)
            Catch ex As Exception
                ' Uses its own error code, so failures of this request can be told apart from the
                ' stats requests in the log.
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.GET_REALTIME_DICTATION_SUBSTITUTED_TEXT_ERROR, "Error occurred while getting real time dictation substituted text. " & ex.Message.ToString, NuanceMXActivityLogSeverityLevels.Exception, ex, 4)
                RaiseEvent RealTimeDictationOnErrorInternal(False, ex)
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                Return ""
            Finally
                ' Runs after every Return above as well, and closes the response only when an
                ' exception left it open.
                If httpWebResponse IsNot Nothing Then httpWebResponse.Close()
                httpWebResponse = Nothing
                httpWebRequest = Nothing
            End Try
        Loop
        Return ""
    End Function
    ''' <summary>
    ''' Same pattern as the substituted-text request, but against "/audio/stats". It is a GET with
    ''' Basic credentials that returns the raw body of a 200 reply.
    ''' </summary>
    Private Function RealTimeDictationAudioStats() As String
        m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.ENTER, "Enter", NuanceMXActivityLogSeverityLevels.Detail, 4)
        Dim httpWebResponse As HttpWebResponse = Nothing
        Dim httpWebRequest As HttpWebRequest

        Dim strResult As String = ""
        Dim bytRetryIteration As Byte = 0
        Do Until bytRetryIteration > m_bytInternetConnectionRetryAttempts
            Try
                httpWebRequest = WebRequest.Create(m_strRealTimeDictationLocationURL & "/audio/stats")
                httpWebRequest.Method = "GET"
                httpWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(Me.m_strUserID & ":" & Me.m_strPassword)))
                httpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * 1000
                ' As in the other GET requests, XML is requested, but the content type of the
                ' reply is not checked before the body is returned.
                httpWebRequest.Accept = "text/xml"
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.PERFORM_GET_REQUEST_REALTIME_DICTATION_AUDIO_STATS, "Executing GET for real time dictation audio stats to nVoq", NuanceMXActivityLogSeverityLevels.Detail, 4)
                httpWebResponse = httpWebRequest.GetResponse()
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.GET_REQUEST_WEB_RESPONSE_STATUS_CODE, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(httpWebResponse.StatusCode), NuanceMXActivityLogSeverityLevels.Detail, 4)
                ' Any success status other than 200 skips the read and returns "".
                If httpWebResponse.StatusCode = HttpStatusCode.OK Then
                    Dim objStreamReader As New StreamReader(httpWebResponse.GetResponseStream(), System.Text.Encoding.UTF8)
                    strResult = objStreamReader.ReadToEnd
                    objStreamReader.BaseStream.Flush()
                    objStreamReader.Close()
                    objStreamReader = Nothing
                Else
                    httpWebResponse.Close()
                    httpWebResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                    Return ""
                End If

                ' As in every method here, the exit entry is written before the response is
                ' closed.
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                httpWebResponse.Close()
                httpWebResponse = Nothing
                Return strResult

            Catch exweException As WebException
                If exweException.Response IsNot Nothing Then exweException.Response.Close()
                ' An authorization failure raises the unauthorized event without a log entry and
                ' ends the call with "".
                If IsAccountIssue(exweException) Then
                    RaiseEvent RealTimeDictationUnauthorizedExceptionInternal()
                    Return ""
                ElseIf bytRetryIteration = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.WEB_EXCEPTION_RETRY_FAILED, "Network connection issues. All retries failed. " & exweException.Message.ToString, NuanceMXActivityLogSeverityLevels.Exception, exweException, 4)
                    RaiseEvent RealTimeDictationOnErrorInternal(True, exweException)
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                    Return ""
                End If
                bytRetryIteration += 1
                System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.WEB_EXCEPTION_RETRY_PRIOR_TO_FINAL_FAILURE, "Network connection issue. Starting retry attempt " & bytRetryIteration & " of " & m_bytInternetConnectionRetryAttempts, NuanceMXActivityLogSeverityLevels.Detail, 4)
            Catch ex As Exception
                ' Any other exception is logged and reported with False, and no further attempts
                ' are made.
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.GET_REALTIME_DICTATION_AUDIO_STATS_ERROR, "Error occurred while getting real time dictation audio stats. " & ex.Message.ToString, NuanceMXActivityLogSeverityLevels.Exception, ex, 4)
                RaiseEvent RealTimeDictationOnErrorInternal(False, ex)
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                Return ""
            Finally
                If httpWebResponse IsNot Nothing Then httpWebResponse.Close()
                httpWebResponse = Nothing
                httpWebRequest = Nothing
            End Try
        Loop
        Return ""
    End Function
    ''' <summary>
    ''' GETs "/text/stats" under the dictation URL and returns the 200 body. Unlike the status and
    ''' deregister requests, it does not log the body.
    ''' </summary>
    Private Function RealTimeDictationTextStats() As String
        m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.ENTER, "Enter", NuanceMXActivityLogSeverityLevels.Detail, 4)
        Dim httpWebResponse As HttpWebResponse = Nothing
        Dim httpWebRequest As HttpWebRequest

        Dim strResult As String = ""
        Dim bytRetryIteration As Byte = 0
        Do Until bytRetryIteration > m_bytInternetConnectionRetryAttempts
            Try

                httpWebRequest = WebRequest.Create(m_strRealTimeDictationLocationURL & "/text/stats")
                httpWebRequest.Method = "GET"
                ' Basic credentials are built on every attempt from the stored user ID and
                ' password, whatever the bearer token holds.
                httpWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(Me.m_strUserID & ":" & Me.m_strPassword)))
                httpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * 1000
                httpWebRequest.Accept = "text/xml"
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.PERFORM_GET_REQUEST_REALTIME_DICTATION_TEXT_STATS, "Executing GET for real time dictation text stats to nVoq", NuanceMXActivityLogSeverityLevels.Detail, 4)
                httpWebResponse = httpWebRequest.GetResponse()
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.GET_REQUEST_WEB_RESPONSE_STATUS_CODE, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(httpWebResponse.StatusCode), NuanceMXActivityLogSeverityLevels.Detail, 4)
                ' Only 200 OK leads to the body being read.
                If httpWebResponse.StatusCode = HttpStatusCode.OK Then
                    Dim objStreamReader As New StreamReader(httpWebResponse.GetResponseStream(), System.Text.Encoding.UTF8)
                    strResult = objStreamReader.ReadToEnd
                    objStreamReader.BaseStream.Flush()
                    objStreamReader.Close()
                    objStreamReader = Nothing
                Else
                    httpWebResponse.Close()
                    httpWebResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                    Return ""
                End If

                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                httpWebResponse.Close()
                httpWebResponse = Nothing
                Return strResult

            Catch exweException As WebException
                If exweException.Response IsNot Nothing Then exweException.Response.Close()
                ' Same order of checks as in every method: authorization first, then the last
                ' attempt, then a retry.
                If IsAccountIssue(exweException) Then
                    RaiseEvent RealTimeDictationUnauthorizedExceptionInternal()
                    Return ""
                ElseIf bytRetryIteration = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.WEB_EXCEPTION_RETRY_FAILED, "Network connection issues. All retries failed. " & exweException.Message.ToString, NuanceMXActivityLogSeverityLevels.Exception, exweException, 4)
                    RaiseEvent RealTimeDictationOnErrorInternal(True, exweException)
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                    Return ""
                End If
                bytRetryIteration += 1
                System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.WEB_EXCEPTION_RETRY_PRIOR_TO_FINAL_FAILURE, "Network connection issue. Starting retry attempt " & bytRetryIteration & " of " & m_bytInternetConnectionRetryAttempts, NuanceMXActivityLogSeverityLevels.Detail, 4)
            Catch ex As Exception
                ' Uses the text-stats error code, so the failure is told apart in the log from the
                ' audio-stats one.
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.GET_REALTIME_DICTATION_TEXT_STATS_ERROR, "Error occurred while getting real time dictation text stats. " & ex.Message.ToString, NuanceMXActivityLogSeverityLevels.Exception, ex, 4)
                RaiseEvent RealTimeDictationOnErrorInternal(False, ex)
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                Return ""
            Finally
                If httpWebResponse IsNot Nothing Then httpWebResponse.Close()
                httpWebResponse = Nothing
                httpWebRequest = Nothing
            End Try
        Loop
        Return ""
    End Function
    ''' <summary>
    ''' POSTs value=True to "/audio/done" under the dictation URL. It returns the body of a 201
    ''' reply, which is also logged, and follows the same retry and event rules as the other
    ''' requests.
    ''' </summary>
    Private Function RealTimeDictationMarkChunkingDone() As String
        m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.ENTER, "Enter", NuanceMXActivityLogSeverityLevels.Detail, 4)
        Dim httpWebResponse As HttpWebResponse = Nothing
        Dim httpWebRequest As HttpWebRequest

        Dim strResult As String = ""

        Dim postVars As New Dictionary(Of String, String)
        Dim bytRetryIteration As Byte = 0
        Do Until bytRetryIteration > m_bytInternetConnectionRetryAttempts
            Try
                ' The URL is logged before the request on every attempt, so retries repeat the
                ' entry.
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.DICTATION_LOCATION_URL_MARK_CHUNKING_DONE, "Mark Chunking Done Dictation Location URL: " & m_strRealTimeDictationLocationURL, NuanceMXActivityLogSeverityLevels.Noise, 4)
                httpWebRequest = WebRequest.Create(m_strRealTimeDictationLocationURL & "/audio/done")
                httpWebRequest.Method = "POST"
                ' Uses the bearer token when one is set, like the other POST requests.
                If m_strBearerToken <> "" Then
                    'Bearer token was created during the login session
                    httpWebRequest.Headers.Add("Authorization", "Bearer " & Me.m_strUserID & ":" & Me.m_strBearerToken)
                Else
                    'Basic authorization
                    httpWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(Me.m_strUserID & ":" & Me.m_strPassword)))
                End If
                httpWebRequest.ContentType = "application/x-www-form-urlencoded"
                httpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * 1000
                'Post data here should be something like:
                'value=value
                postVars = New Dictionary(Of String, String)
                ' As with the other form values, True is sent as the text "True".
                postVars.Add("value", True)

                Dim request As Byte() = System.Text.Encoding.ASCII.GetBytes(m_clsUtility.ToXwwwFromUrlEncoded(postVars))
                Dim newStream As Stream

                ' A connection failure while opening the stream is a WebException and goes through
                ' the retry path.
                newStream = httpWebRequest.GetRequestStream()
                Try
                    newStream.Write(request, 0, request.Length)
                Finally
                    newStream.Close()
                End Try
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.PERFORM_POST_REQUEST_REALTIME_DICTATION_MARK_AUDIO_CHUNK_DONE, "Executing POST for real time dictation marking audio chunking done to nVoq", NuanceMXActivityLogSeverityLevels.Detail, 4)
                httpWebResponse = httpWebRequest.GetResponse()
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.POST_REQUEST_WEB_RESPONSE_STATUS_CODE, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(httpWebResponse.StatusCode), NuanceMXActivityLogSeverityLevels.Detail, 4)

                ' Success for this call is 201 Created, not 200 OK. The response text is the
                ' server's status and is only logged.
                If httpWebResponse.StatusCode = HttpStatusCode.Created Then
                    Dim objStreamReader As New StreamReader(httpWebResponse.GetResponseStream(), System.Text.Encoding.UTF8)
                    strResult = objStreamReader.ReadToEnd
                    objStreamReader.BaseStream.Flush()
                    objStreamReader.Close()
                    objStreamReader = Nothing
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.REALTIME_DICTATION_MARK_AUDIO_CHUNK_DONE_STATUS, "Real time dictation mark audio chunking done status:=" & strResult, NuanceMXActivityLogSeverityLevels.Detail, 4)
                Else
                    httpWebResponse.Close()
                    httpWebResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                    ' A 200 reply lands here too and returns "" without an event. The public
                    ' MarkChunkingDone still returns True.
                    Return ""
                End If
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                httpWebResponse.Close()
                httpWebResponse = Nothing
                Return strResult

            Catch exweException As WebException
                If exweException.Response IsNot Nothing Then exweException.Response.Close()
                If IsAccountIssue(exweException) Then
                    ' The public MarkChunkingDone still returns True after this event, because
                    ' only an exception escaping this method changes its result.
                    RaiseEvent RealTimeDictationUnauthorizedExceptionInternal()
                    Return ""
                ElseIf bytRetryIteration = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.WEB_EXCEPTION_RETRY_FAILED, "Network connection issues. All retries failed. " & exweException.Message.ToString, NuanceMXActivityLogSeverityLevels.Exception, exweException, 4)
                    RaiseEvent RealTimeDictationOnErrorInternal(True, exweException)
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                    Return ""
                End If
                bytRetryIteration += 1
                System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.WEB_EXCEPTION_RETRY_PRIOR_TO_FINAL_FAILURE, "Network connection issue. Starting retry attempt " & bytRetryIteration & " of " & m_bytInternetConnectionRetryAttempts, NuanceMXActivityLogSeverityLevels.Detail, 4)
            Catch ex As Exception
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.MARK_REALTIME_DICTATION_AUDIO_CHUNKING_DONE_ERROR, "Error occurred while marking real time dictation audio chunking done. " & ex.Message.ToString, NuanceMXActivityLogSeverityLevels.Exception, ex, 4)
                ' Reported with False and not retried. The public MarkChunkingDone still returns
                ' True, because this method has handled the exception.
                RaiseEvent RealTimeDictationOnErrorInternal(False, ex)
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                Return ""
            Finally
                If httpWebResponse IsNot Nothing Then httpWebResponse.Close()
                httpWebResponse = Nothing
                httpWebRequest = Nothing
                postVars = Nothing
            End Try
        Loop
        Return ""
    End Function
    ''' <summary>
    ''' Reads the current job status with a GET to "/stats" under the dictation URL. It logs the 200
    ''' body and returns it, following the same retry and event rules as the other requests.
    ''' </summary>
    Private Function RealTimeDictationCheckStatus() As String
        m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.ENTER, "Enter", NuanceMXActivityLogSeverityLevels.Detail, 4)
        Dim httpWebResponse As HttpWebResponse = Nothing
        Dim httpWebRequest As HttpWebRequest

        Dim strResult As String = ""
        Dim bytRetryIteration As Byte = 0
        Do Until bytRetryIteration > m_bytInternetConnectionRetryAttempts
            Try
                ' The job status comes from the "/stats" path of the dictation URL. Unlike the
                ' text and audio stats requests, this one uses the bearer token when it is set.
                httpWebRequest = WebRequest.Create(m_strRealTimeDictationLocationURL & "/stats")
                httpWebRequest.Method = "GET"
                If m_strBearerToken <> "" Then
                    'Bearer token was created during the login session
                    httpWebRequest.Headers.Add("Authorization", "Bearer " & Me.m_strUserID & ":" & Me.m_strBearerToken)
                Else
                    httpWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(Me.m_strUserID & ":" & Me.m_strPassword)))
                End If
                httpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * 1000
                httpWebRequest.Accept = "text/xml"
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.PERFORM_GET_REQUEST_REALTIME_DICTATION_STATUS, "Executing GET for real time dictation current status to nVoq", NuanceMXActivityLogSeverityLevels.Detail, 4)
                httpWebResponse = httpWebRequest.GetResponse()
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.GET_REQUEST_WEB_RESPONSE_STATUS_CODE, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(httpWebResponse.StatusCode), NuanceMXActivityLogSeverityLevels.Detail, 4)
                ' A success status other than 200 returns "" without an event or a body log entry.
                If httpWebResponse.StatusCode = HttpStatusCode.OK Then
                    Dim objStreamReader As New StreamReader(httpWebResponse.GetResponseStream(), System.Text.Encoding.UTF8)
                    strResult = objStreamReader.ReadToEnd
                    objStreamReader.BaseStream.Flush()
                    objStreamReader.Close()
                    objStreamReader = Nothing
                    ' The whole body is written to the activity log at Detail level, so a long
                    ' status document appears there in full.
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.REAL_TIME_DICTATION_FINAL_STATUS, "Real time dictation status:=" & strResult, NuanceMXActivityLogSeverityLevels.Detail, 4)
                Else
                    httpWebResponse.Close()
                    httpWebResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                    Return ""
                End If

                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                httpWebResponse.Close()
                httpWebResponse = Nothing
                Return strResult

            Catch exweException As WebException
                If exweException.Response IsNot Nothing Then exweException.Response.Close()
                ' An authorization failure stops this request at once, even if retries remain.
                If IsAccountIssue(exweException) Then
                    RaiseEvent RealTimeDictationUnauthorizedExceptionInternal()
                    Return ""
                ElseIf bytRetryIteration = m_bytInternetConnectionRetryAttempts Then
                    ' After the last attempt the network failure is logged and reported with True,
                    ' and the method returns "".
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.WEB_EXCEPTION_RETRY_FAILED, "Network connection issues. All retries failed. " & exweException.Message.ToString, NuanceMXActivityLogSeverityLevels.Exception, exweException, 4)
                    RaiseEvent RealTimeDictationOnErrorInternal(True, exweException)
                    m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                    Return ""
                End If
                bytRetryIteration += 1
                System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.WEB_EXCEPTION_RETRY_PRIOR_TO_FINAL_FAILURE, "Network connection issue. Starting retry attempt " & bytRetryIteration & " of " & m_bytInternetConnectionRetryAttempts, NuanceMXActivityLogSeverityLevels.Detail, 4)
            Catch ex As Exception
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.GET_REALTIME_DICTATION_STATUS_ERROR, "Error occurred while getting real time dictation status. " & ex.Message.ToString, NuanceMXActivityLogSeverityLevels.Exception, ex, 4)
                RaiseEvent RealTimeDictationOnErrorInternal(False, ex)
                m_clsMXLogging.UpdateActivityLog(CommunicationActivityLogMessageCodes.EXIT, "Exit", NuanceMXActivityLogSeverityLevels.Detail, 4)
                Return ""
            Finally
                If httpWebResponse IsNot Nothing Then httpWebResponse.Close()
                httpWebResponse = Nothing
                httpWebRequest = Nothing
            End Try
        Loop
        ' As in the other methods, the loop never ends without returning, so this line only
        ' satisfies the rule that a function must return a value.
        Return ""

    End Function
    ''' <summary>
    ''' Raised with True after every retry of a WebException has failed, and with False for any
    ''' other exception, which is never retried. Handlers run synchronously on the thread that made
    ''' the request.
    ''' </summary>
    Public Event RealTimeDictationOnErrorInternal(ByVal v_blnWebException As Boolean, ByVal v_exException As Exception)
    ''' <summary>
    ''' Raised without a retry or a log entry when a WebException is a TLS-channel failure or a 401
    ''' Unauthorized reply.
    ''' </summary>
    Public Event RealTimeDictationUnauthorizedExceptionInternal()

End Class
