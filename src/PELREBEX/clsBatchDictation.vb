Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports MXLOGGING
Imports Newtonsoft.Json


''' <summary>
''' Holds one dictation job: its ID, the local encrypted audio file, the server credentials, and the
''' server locations learned during upload and start. Every network call repeats the same loop: one
''' attempt per pass; on a WebException it sleeps for the retry interval and tries again until the
''' counter equals the configured retry count, so a count of N allows N+1 attempts. The error event
''' carries True when network retries ran out and False for any other exception.
''' </summary>
Public Class clsBatchDictation

    'General Object Variables
    Private m_clsMXLogging As clsLogging
    Private m_strJobID As String
    Private m_strDictationFileName As String
    ''' <summary>
    ''' A Byte, so 0 to 255. A count of N gives N+1 attempts in the retry loops.
    ''' </summary>
    Private m_bytInternetConnectionRetryAttempts As Byte
    ''' <summary>
    ''' Given in seconds. Requests multiply it by 1000 to get the millisecond Timeout.
    ''' </summary>
    Private m_shtWebRequestTimeoutSeconds As Short
    ''' <summary>
    ''' The pause between network retries. It blocks the calling thread.
    ''' </summary>
    Private m_intInternetConnectionRetryIntervalMilliseconds As Integer
    Private m_strServerURL As String
    Private m_strUserID As String
    Private m_strPassword As String
    Private m_strServerAudioLocation As String
    Private m_strServerDictationLocation As String
    Private m_clsUtility As clsUtility
    Private m_strDictationDemographics As String
    Private m_strTopic As String
    ''' <summary>
    ''' An empty string selects Basic authorisation for every request that offers both kinds.
    ''' </summary>
    Private m_strBearerToken As String = ""
    Private m_strProfileName As String = ""
    Private m_blnProcessingJob As Boolean = False
    Private m_blnErrorOccuredProcessingJob As Boolean = False
    Private m_datSubmissionDateTime As DateTime
    Private m_strDemographics As String = ""
    Public ReturnTextOnEvent As Boolean
    ''' <summary>
    ''' A value above 0 keeps the local files as .bak copies after a job, and 0 or less deletes
    ''' them. Beyond that test the number is not used here.
    ''' </summary>
    Private m_shtSaveSentStandardDictationDays As Short = 0

    'Declare batch dictation object events
    Public Event BatchDictationOnErrorInternal(v_blnWebException As Boolean, v_exException As Exception, v_strJobID As String)
    ''' <summary>
    ''' v_blnSuccess is True once text was polled. When no text was requested, the event still
    ''' reports True, with empty text. v_strJobID echoes the constructor's job ID, so one handler
    ''' can tell several instances apart.
    ''' </summary>
    Public Event BatchDictationCompletedInternal(v_blnSuccess As Boolean, v_strTranscribedText As String, v_strJobID As String)
    ''' <summary>
    ''' Raised when a WebException is a TLS secure-channel failure or a 401 reply, told by its
    ''' status and the reply's status code (IsAccountIssue). Those cases return at once, with no
    ''' retry and no error event; any other WebException goes down the retry path.
    ''' </summary>
    Public Event BatchDictationUnauthorizedExceptionInternal()

    'Response header names
    Private Structure ResponseHeaders
        ''' <summary>
        ''' These are header names as the service sends them. WebHeaderCollection lookups ignore
        ''' case, so the "location" read below matches a "Location" header.
        ''' </summary>
        Public Const CURRENT_TIME_MILLISECONDS As String = "X-nVoq-Server-Current-Time-Millis"
        Public Const EXPIRATION_DATE_MILLISECONDS As String = "X-nVoq-Credential-Expiration-Date"
        Public Const EXPIRATION_NOTIFICATION_DAYS As String = "X-nVoq-Credential-Expiration-Notification-Days"
        Public Const PASSWORD_STRENGTH As String = "X-nVoq-Password-Strength"
        Public Const DICTATION_LOCATION As String = "location"
    End Structure

    'Allow outside objects to view additional object info
    Public ReadOnly Property ProcessingJob() As Boolean
        Get
            ' True from the start of BatchDictationStart until it returns. Every exit path of that
            ' method clears it.
            Return m_blnProcessingJob
        End Get
    End Property

    ''' <summary>
    ''' Cleared at the start of each job and set on every failing exit of BatchDictationStart.
    ''' </summary>
    Public ReadOnly Property ErrorOccuredProcessingJob() As Boolean
        Get
            Return m_blnErrorOccuredProcessingJob
        End Get
    End Property

    ''' <summary>
    ''' Captured when the object is built, not when the upload runs, and in local time.
    ''' </summary>
    Public ReadOnly Property SubmissionDateTime() As DateTime
        Get
            Return m_datSubmissionDateTime
        End Get
    End Property

    Public ReadOnly Property JobID() As String
        Get
            Return m_strJobID
        End Get
    End Property

    Public ReadOnly Property Demographics() As String
        Get
            Return m_strDemographics
        End Get
    End Property

    Public ReadOnly Property DictationFileName() As String
        Get
            Return m_strDictationFileName
        End Get
    End Property

    ''' <summary>
    ''' Only stores settings and does no network I/O. A non-empty bearer token switches the calls
    ''' that support it from Basic to Bearer authorisation.
    ''' </summary>
    Public Sub New(ByRef r_clsMXLogging As clsLogging, v_strJobID As String, v_strDictationFileName As String,
                   v_bytInternetConnectionRetryAttempts As Byte, v_shtWebRequestTimeoutSeconds As Short,
                   v_intInternetConnectionRetryIntervalMilliseconds As Integer, v_strServerURL As String, v_strTopic As String,
                   v_strUserID As String, v_strPassword As String, v_strDictationDemographics As String,
                   v_strBearerToken As String, v_strProfileName As String, v_strDemographics As String,
                   v_shtSaveSentStandardDictationDays As Short)

        'Create and initialize local MXLogging object
        m_clsMXLogging = r_clsMXLogging

        'Initialize variables
        m_strTopic = v_strTopic
        m_strJobID = v_strJobID
        m_strDictationFileName = v_strDictationFileName
        m_bytInternetConnectionRetryAttempts = v_bytInternetConnectionRetryAttempts
        m_shtWebRequestTimeoutSeconds = v_shtWebRequestTimeoutSeconds
        m_intInternetConnectionRetryIntervalMilliseconds = v_intInternetConnectionRetryIntervalMilliseconds
        m_strServerURL = v_strServerURL
        m_strUserID = v_strUserID
        m_strPassword = v_strPassword
        m_clsUtility = New clsUtility(m_clsMXLogging)
        m_strDictationDemographics = v_strDictationDemographics
        m_strBearerToken = v_strBearerToken
        m_strProfileName = v_strProfileName
        m_shtSaveSentStandardDictationDays = v_shtSaveSentStandardDictationDays
        m_datSubmissionDateTime = Now
        m_strDemographics = v_strDemographics
    End Sub

    ''' <summary>
    ''' Runs the whole job synchronously on the calling thread: upload, start, a 5 s pause, a
    ''' byte-count check, optional polling every 2 s, observer deregistration, the completion event,
    ''' then local backup or deletion. The transcribed text is returned only when a phonetic written
    ''' form is given; every other path, including failures, returns "". Helpers that fail raise
    ''' their own error events, so this method raises one only for exceptions it catches itself.
    ''' </summary>
    Public Function BatchDictationStart(v_blnReturnTextOnEvent As Boolean, Optional v_strPhoneticWrittenForm As String = "") As String

        m_clsMXLogging.UpdateActivityLog(920336, "Enter", 3)
        Dim strJobTranscribedText As String = ""
        Dim blnTranscriptReturned As Boolean = False

        Try

            'Set processing job flag
            m_blnProcessingJob = True

            'Set processing job error flag
            m_blnErrorOccuredProcessingJob = False

            'Process Upload Job Audio File
            Dim lngUploadByteSize As Long = BatchProcessAudioFileUpload()
            ' Upload returns the decrypted byte count, or 0 on any failure, so zero or less means
            ' the job stops here.
            If lngUploadByteSize <= 0 Then

                'Set processing job flag
                m_blnProcessingJob = False

                'Set processing job error flag
                m_blnErrorOccuredProcessingJob = True

                'Return no text on fail
                Return ""
            End If

            'Start Dictation
            If BatchProcessStartDictation(v_strPhoneticWrittenForm) = False Then

                'Set processing job flag
                m_blnProcessingJob = False

                'Set processing job error flag
                m_blnErrorOccuredProcessingJob = True

                'Return no text on fail
                Return ""
            End If

            'Wait momentarily to ensure the dictation completes and is not in the registered audio upload state
            Threading.Thread.Sleep(5000)

            'Get Audio Bytes Currently On Server
            Dim lngServerBytes As Long = GetDictationAudio(m_strServerAudioLocation).Length

            'Check Amount Uploaded Equals Cached Local Bytes
            If lngServerBytes <> lngUploadByteSize Then

                'Write Event Log Comparing
                m_clsMXLogging.UpdateActivityLog(922231, "Local Job Audio File Bytes Did Not Match Bytes Uploaded To Server. Attempting To Process Job Again.", 1)

                'Deregister observer, process upload job audio file and start dictation again on incorrect upload size
                BatchProcessDeregisterObserver()
                ' This is the second and last attempt at this level. After it, the byte counts are
                ' not compared again here, and the server audio and dictation locations now point
                ' to the new upload and dictation.
                If BatchProcessAudioFileUpload() <= 0 Then

                    'Set processing job flag
                    m_blnProcessingJob = False

                    'Set processing job error flag
                    m_blnErrorOccuredProcessingJob = True

                    'Return no text on fail
                    Return ""
                End If
                If BatchProcessStartDictation(v_strPhoneticWrittenForm) = False Then

                    'Set processing job flag
                    m_blnProcessingJob = False

                    'Set processing job error flag
                    m_blnErrorOccuredProcessingJob = True

                    'Return no text on fail
                    Return ""
                End If
            End If

            'Check if text needs to be returned on event
            If v_blnReturnTextOnEvent = True Or v_strPhoneticWrittenForm <> "" Then

                'Start checking for dictation done
                While BatchProcessIsDictationDone() = False AndAlso m_blnErrorOccuredProcessingJob = False

                    'Wait momentarily
                    Threading.Thread.Sleep(2000)
                End While

                'Stop when the done check failed
                If m_blnErrorOccuredProcessingJob = True Then

                    'Set processing job flag
                    m_blnProcessingJob = False

                    'Return no text on fail
                    Return ""
                End If

                'Get transcribed text
                strJobTranscribedText = BatchProcessGetDictationText()
                ' Set only on the polling path. When no text was requested, the else branch below
                ' reports True with empty text.
                blnTranscriptReturned = True
            End If

            'Deregister observer
            BatchProcessDeregisterObserver()

            ' Completion is reported before the local files are backed up or deleted, so handlers
            ' still find them in place. Handlers run synchronously on this thread. An exception
            ' thrown by a handler reaches the outer catch, which then raises the error event as
            ' well and sets the error flag.
            If v_blnReturnTextOnEvent = True Then

                'Set processing job flag
                m_blnProcessingJob = False

                'Set processing job error flag
                m_blnErrorOccuredProcessingJob = False

                'Raise completed event
                RaiseEvent BatchDictationCompletedInternal(blnTranscriptReturned, strJobTranscribedText, m_strJobID)

            Else

                'Set processing job flag
                m_blnProcessingJob = False

                'Set processing job error flag
                m_blnErrorOccuredProcessingJob = False

                'Raise completed event
                RaiseEvent BatchDictationCompletedInternal(True, "", m_strJobID)
            End If

            'Check if dictation audio is being saved
            If m_shtSaveSentStandardDictationDays > 0 Then

                'Rename batch dictation audio file as a backup
                Try
                    ' Each file step has its own Try, so a failure in one still lets the other
                    ' run. These failures are only logged and raise no error event, because
                    ' completion has already been reported.
                    If File.Exists(m_strDictationFileName) = True Then
                        ' RenameFile takes only a new name, not a path, which is why
                        ' Path.GetFileName is used. The backup stays in the same folder, so
                        ' "job.ogg.encrypted" becomes "job.ogg.encrypted.bak" beside it. If a file
                        ' of that backup name already exists, RenameFile throws, and the catch
                        ' below logs it and leaves the original in place.
                        My.Computer.FileSystem.RenameFile(m_strDictationFileName, Path.GetFileName(m_strDictationFileName & ".bak"))
                    End If
                Catch ex As Exception
                    m_clsMXLogging.UpdateActivityLog(922233, "Error occurred while renaming batch dictation audio file for backup. " & ex.Message.ToString, 1, ex)
                End Try

                'Rename batch dictation data file as a backup
                Try
                    ' The data file is found by replacing ".ogg.encrypted" with ".dat.encrypted"
                    ' in the audio path, so "job.ogg.encrypted" pairs with "job.dat.encrypted". A
                    ' name without that suffix is left unchanged, and this path is then the audio
                    ' path itself.
                    If File.Exists(m_strDictationFileName.Replace(".ogg.encrypted", ".dat.encrypted")) = True Then
                        My.Computer.FileSystem.RenameFile(m_strDictationFileName.Replace(".ogg.encrypted", ".dat.encrypted"), Path.GetFileName(m_strDictationFileName.Replace(".ogg.encrypted", ".dat.encrypted") & ".bak"))
                    End If
                Catch ex As Exception
                    m_clsMXLogging.UpdateActivityLog(922232, "Error occurred while renaming batch dictation data file for backup. " & ex.Message.ToString, 1, ex)
                End Try
            Else

                'Delete dictation data file
                Try
                    ' The data file goes first. With a name lacking ".ogg.encrypted", this step
                    ' removes the audio file, and the audio step below then finds nothing to
                    ' delete.
                    If File.Exists(m_strDictationFileName.Replace(".ogg.encrypted", ".dat.encrypted")) = True Then
                        File.Delete(m_strDictationFileName.Replace(".ogg.encrypted", ".dat.encrypted"))
                    End If
                Catch ex As Exception
                    m_clsMXLogging.UpdateActivityLog(921182, "Error occurred while deleting batch dictation data file. " & ex.Message.ToString, 1, ex)
                End Try

                'Delete dictation audio file
                Try
                    If File.Exists(m_strDictationFileName) = True Then
                        File.Delete(m_strDictationFileName)
                    End If
                Catch ex As Exception
                    m_clsMXLogging.UpdateActivityLog(921183, "Error occurred while deleting batch dictation audio file. " & ex.Message.ToString, 1, ex)
                End Try
            End If

            'Log exit method
            m_clsMXLogging.UpdateActivityLog(920337, "Exit", 3)

            ' The text is returned only in the pronunciation case. With v_blnReturnTextOnEvent
            ' set, the text is delivered through the completion event instead.
            If v_strPhoneticWrittenForm <> "" Then

                'Return text
                Return strJobTranscribedText
            Else

                'Return nothing
                Return ""
            End If
        Catch ex As Exception

            'Log error
            m_clsMXLogging.UpdateActivityLog(920338, "Error occurred while starting batch dictation. " & ex.Message.ToString, 1, ex)

            'Raise event that an error occurred
            RaiseEvent BatchDictationOnErrorInternal(False, ex, m_strJobID)

            'Log exit method
            m_clsMXLogging.UpdateActivityLog(920339, "Exit", 3)

            'Set processing job flag
            m_blnProcessingJob = False

            'Set processing job error flag
            m_blnErrorOccuredProcessingJob = True

            'Return nothing
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Decrypts the local file, POSTs it, then reads the server copy back to compare lengths.
    ''' Returns the decrypted length on success, or 0 on failure, authorisation failure or exhausted
    ''' retries. Precondition: m_strDictationFileName names a file the encryptor can read.
    ''' </summary>
    Private Function BatchProcessAudioFileUpload() As Long

        'Log entering method
        m_clsMXLogging.UpdateActivityLog(920288, "Enter", 3)

        Dim httpRequest As HttpWebRequest
        Dim httpResponse As HttpWebResponse = Nothing
        Dim bytConnectionAttemptCounter As Byte = 0

        'Setup processing loop variables
        Dim bytRetryAttempts As Byte = 3
        ' Byte-count mismatches repeat until the counter passes the larger of 3 and the configured
        ' count, so a setting of 2 still allows four passes (counter 0 to 3). Network errors stop
        ' when the counter equals the configured count itself, so the two kinds of retry can end
        ' at different counts.
        If m_bytInternetConnectionRetryAttempts > 3 Then bytRetryAttempts = m_bytInternetConnectionRetryAttempts

        'Processing loop
        While bytConnectionAttemptCounter <= bytRetryAttempts

            'Set Error Flags
            Try

                'Setup web request
                httpRequest = CType(WebRequest.Create(m_strServerURL & "/SCFileserver/audio"), HttpWebRequest)
                httpRequest.Method = WebRequestMethods.Http.Post
                If m_strBearerToken <> "" Then
                    ' The Bearer value is the user ID and token joined by ':', sent as is with no
                    ' Base64 step.
                    httpRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    ' The Basic value is Base64 of ASCII "user:password", so user "a" with
                    ' password "b" gives "YTpi". Any non-ASCII character becomes '?' before
                    ' encoding.
                    httpRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                httpRequest.ContentType = "audio/ogg"
                httpRequest.Accept = "text/html, image/gif, image/jpeg, *; q=.2, */*; q=.2"
                httpRequest.Timeout = m_shtWebRequestTimeoutSeconds * 10 * 1000
                Dim encryptor As clsFileEncryptorDecryptor = New clsFileEncryptorDecryptor(m_clsMXLogging)
                ' A new encryptor is created on every pass, so a retry decrypts the whole file
                ' again and holds all of it in memory.
                encryptor.Initialize()

                'Decrypt dictation file
                Dim decryptedAudioFileBytes() As Byte = encryptor.DecryptToByteArray(m_strDictationFileName, False)
                encryptor = Nothing

                'Write bytes
                Dim myWriter As Stream = httpRequest.GetRequestStream()
                ' Logged so the local length can be matched against the server length reported on
                ' a mismatch.
                m_clsMXLogging.UpdateActivityLog(922218, "Standard Dictation decrypted audio file byte length:=" & decryptedAudioFileBytes.Length, 2)
                ' The full decrypted audio is sent. The server copy is later compared against this
                ' same length.
                Try
                    myWriter.Write(decryptedAudioFileBytes, 0, decryptedAudioFileBytes.Length)
                Finally
                    myWriter.Close()
                End Try

                'Log executing POST
                m_clsMXLogging.UpdateActivityLog(920409, "Executing POST for batch dictation audio file upload to nVoq", 3)

                'Get response from web server
                httpResponse = CType(httpRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(920410, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(httpResponse.StatusCode), 3)

                ' Only 201 Created counts as success. HttpWebRequest throws WebException for 4xx
                ' and 5xx statuses, so this else branch only sees other non-error codes, such as
                ' 200.
                If httpResponse.StatusCode = HttpStatusCode.Created Then

                    'Store Audio Location On Server
                    m_strServerAudioLocation = httpResponse.Headers.Get("location")
                    m_clsMXLogging.UpdateActivityLog(920411, "Batch dictation server audio location:=" & m_strServerAudioLocation, 3)

                    'Short Pause To Make Sure File Server Data Files Are Up To Date
                    Threading.Thread.Sleep(5000)

                    'Get Audio Bytes Currently On Server
                    Dim lngServerBytes As Long = GetDictationAudio(m_strServerAudioLocation).Length

                    'Check Amount Uploaded Equals Cached Local Bytes
                    If lngServerBytes <> decryptedAudioFileBytes.Length Then

                        'Write Event Log Comparing
                        m_clsMXLogging.UpdateActivityLog(922219, "Standard Dictation Job Bytes On Server Not Equal To Job Bytes Local. Server:=" & lngServerBytes & " Local:=" & decryptedAudioFileBytes.Length, 2)

                        'Close Web Connections
                        httpResponse.Close()

                        'Process Attempt Iterator
                        bytConnectionAttemptCounter += CType(1, Byte)

                        'Short Pause
                        Threading.Thread.Sleep(10000)

                        'Try Again
                        Continue While
                    End If
                Else

                    'Clear Server Audio Location On Failure
                    m_strServerAudioLocation = ""

                    'Close Web Connections
                    httpResponse.Close()
                    ' The server audio location was cleared above, so a later start call cannot
                    ' use a stale one.
                    httpResponse = Nothing

                    'Write Event Log Comparing
                    m_clsMXLogging.UpdateActivityLog(922220, "Standard Job Audio Not Uploaded Correctly, HTTP Status <> 201", 2)

                    'Log exit method
                    m_clsMXLogging.UpdateActivityLog(920289, "Exit", 3)

                    'Return no bytes
                    Return 0
                End If

                'Log exit method
                m_clsMXLogging.UpdateActivityLog(920290, "Exit", 3)

                'Close Web Connections
                httpResponse.Close()
                httpResponse = Nothing

                'Return bytes
                Return decryptedAudioFileBytes.Length
            Catch webExcept As WebException

                If webExcept.Response IsNot Nothing Then webExcept.Response.Close()

                'Check if trust error
                If IsAccountIssue(webExcept) Then

                    'Raise event that an unauthorized exception occurred
                    RaiseEvent BatchDictationUnauthorizedExceptionInternal()

                    'Return no bytes
                    Return 0
                Else

                    'Check if extra retry needed
                    If bytConnectionAttemptCounter = m_bytInternetConnectionRetryAttempts Then

                        'Log retry failure
                        m_clsMXLogging.UpdateActivityLog(920291, "Network connection issues. All retries failed. " & webExcept.Message.ToString(), 1, webExcept)

                        'All internet connection attempts exhausted, return upload throw event with error.
                        RaiseEvent BatchDictationOnErrorInternal(True, webExcept, m_strJobID)

                        'Log exit method
                        m_clsMXLogging.UpdateActivityLog(920292, "Exit", 3)

                        'Return no bytes
                        Return 0
                    Else

                        'Increment connection attempt
                        bytConnectionAttemptCounter += CType(1, Byte)

                        'Wait before retrying
                        Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                        'Log retry attempt
                        m_clsMXLogging.UpdateActivityLog(920293, "Network connection issue. Starting retry attempt " & bytConnectionAttemptCounter & " of " & m_bytInternetConnectionRetryAttempts, 3)
                    End If
                End If
            Catch ex As Exception

                'Log error
                m_clsMXLogging.UpdateActivityLog(920294, "Error occurred while uploading batch dictation audio file. " & ex.Message.ToString, 1, ex)

                'Raise event that an error occurred
                RaiseEvent BatchDictationOnErrorInternal(False, ex, m_strJobID)

                'Log exit method
                m_clsMXLogging.UpdateActivityLog(920295, "Exit", 3)

                'Return no bytes
                Return 0
            Finally

                'Clean up objects
                If httpResponse IsNot Nothing Then httpResponse.Close()
                httpResponse = Nothing
                ' Finally runs on every pass, including passes that return. The next pass builds a
                ' fresh request because an HttpWebRequest cannot be sent a second time.
                httpRequest = Nothing
            End Try

        End While

        'Return no bytes
        Return 0

    End Function

    ''' <summary>
    ''' Downloads audio from a full URL using the job's credentials. It raises no events, and
    ''' failures are only logged. Network errors are retried up to the configured count.
    ''' </summary>
    Public Function GetDictationAudio(v_strAudioURL As String) As Byte()

        'Log entering function
        m_clsMXLogging.UpdateActivityLog(922221, "Enter", 3)

        Dim httpRequest As HttpWebRequest
        Dim httpResponse As HttpWebResponse = Nothing
        Dim bytConnectionAttemptCounter As Byte = 0
        ' This starts as a one-element array, and every failure path returns it unchanged, so a
        ' failed download has Length 1, not 0. Callers compare this length with the uploaded byte
        ' count, so unless the upload was a single byte, a failed download counts as a mismatch.
        Dim bytDataBuffer(0) As Byte

        'Processing loop
        While bytConnectionAttemptCounter <= m_bytInternetConnectionRetryAttempts

            'Set Error Flags
            Try

                'Setup web request
                httpRequest = CType(WebRequest.Create(v_strAudioURL), HttpWebRequest)
                httpRequest.Method = WebRequestMethods.Http.Get
                If m_strBearerToken <> "" Then
                    httpRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    httpRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                ' The timeout is seconds × 1000, so a setting of 30 gives 30000 ms.
                httpRequest.Timeout = m_shtWebRequestTimeoutSeconds * 1000
                httpRequest.Accept = "application/xml"

                'Log executing GET
                m_clsMXLogging.UpdateActivityLog(922222, "Executing GET for getting dictation audio from nVoq", 3)

                'Get response from web server
                httpResponse = CType(httpRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(922223, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(httpResponse.StatusCode), 3)

                If httpResponse.StatusCode = HttpStatusCode.OK Then

                    'Build stream from response
                    Dim buffer As Byte() = New Byte(1024) {}
                    ' New Byte(1024) declares 1025 bytes, because a VB array size is its upper
                    ' index. Read may return fewer bytes than asked, and the loop ends only when
                    ' Read returns 0, which marks the end of the stream.
                    Dim ms As New MemoryStream()

                    'Process response
                    Dim iResponseLength As Integer
                    Dim sResp As Stream = httpResponse.GetResponseStream()
                    iResponseLength = sResp.Read(buffer, 0, buffer.Length)
                    While (iResponseLength > 0)
                        ms.Write(buffer, 0, iResponseLength)
                        iResponseLength = sResp.Read(buffer, 0, buffer.Length)
                    End While

                    'Build trimmed dictation audio bytes
                    ms.Flush()
                    ms.Close()
                    ' MemoryStream.ToArray still works after Close, so reading the bytes after
                    ' closing the stream is allowed.
                    bytDataBuffer = ms.ToArray()
                Else

                    'Close Web Connections
                    httpResponse.Close()

                    'Log exit method
                    m_clsMXLogging.UpdateActivityLog(922224, "Exit", 3)

                    'Return data
                    Return bytDataBuffer
                End If

                'Log exit method
                m_clsMXLogging.UpdateActivityLog(922225, "Exit", 3)

                'Close Web Connections
                httpResponse.Close()

                'Return data
                Return bytDataBuffer
            Catch webExcept As WebException

                If webExcept.Response IsNot Nothing Then webExcept.Response.Close()

                'Check if extra retry needed
                If bytConnectionAttemptCounter = m_bytInternetConnectionRetryAttempts Then

                    'Log retry failure
                    m_clsMXLogging.UpdateActivityLog(922226, "Network connection issues. All retries failed. " & webExcept.Message.ToString(), 1, webExcept)

                    'Log exit method
                    m_clsMXLogging.UpdateActivityLog(922227, "Exit", 3)

                    'Return data
                    Return bytDataBuffer
                Else

                    'Increment connection attempt
                    bytConnectionAttemptCounter += CType(1, Byte)

                    'Wait before retrying
                    Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                    'Log retry attempt
                    m_clsMXLogging.UpdateActivityLog(922228, "Network connection issue. Starting retry attempt " & bytConnectionAttemptCounter & " of " & m_bytInternetConnectionRetryAttempts, 3)
                End If
            Catch ex As Exception

                'Log error
                m_clsMXLogging.UpdateActivityLog(922229, "Error occurred while getting dictation audio from nVoq. " & ex.Message.ToString, 1, ex)

                'Log exit method
                m_clsMXLogging.UpdateActivityLog(922230, "Exit", 3)

                'Return data
                Return bytDataBuffer
            Finally

                'Clean up objects
                If httpResponse IsNot Nothing Then httpResponse.Close()
                httpResponse = Nothing
                httpRequest = Nothing
            End Try
        End While

        'Return data
        Return bytDataBuffer
    End Function

    ''' <summary>
    ''' Creates the server dictation for the uploaded audio and stores its location for the done,
    ''' text and deregister calls. Precondition: a successful upload has set
    ''' m_strServerAudioLocation. The observer registered here is named "owner" and expires after
    ''' 3600 seconds (one hour) unless it is deregistered first.
    ''' </summary>
    Private Function BatchProcessStartDictation(v_strPhoneticWrittenForm As String) As Boolean

        'Log entering function
        m_clsMXLogging.UpdateActivityLog(920296, "Enter", 3)

        Dim httpRequest As HttpWebRequest
        Dim httpResponse As HttpWebResponse = Nothing
        Dim d_requestParameters As New Dictionary(Of String, String)
        Dim bytConnectionAttemptCounter As Byte = 0

        'Processing loop
        While bytConnectionAttemptCounter <= m_bytInternetConnectionRetryAttempts

            'Set Error Flags
            Try

                'Setup web request
                httpRequest = CType(WebRequest.Create(m_strServerURL & "/SCDictation/rest/sandcherry/factory/dictations"), HttpWebRequest)
                httpRequest.Method = WebRequestMethods.Http.Post
                If m_strBearerToken <> "" Then
                    httpRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    httpRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                httpRequest.Timeout = m_shtWebRequestTimeoutSeconds * 1000
                httpRequest.ContentType = "application/x-www-form-urlencoded"

                'Add user ID
                d_requestParameters = New Dictionary(Of String, String)
                ' A profile name takes precedence over the user ID. Either one is lowercased, so
                ' "JSmith" is sent as "jsmith".
                If m_strProfileName <> "" Then
                    d_requestParameters.Add("profile", m_strProfileName.ToLower)
                Else
                    d_requestParameters.Add("profile", m_strUserID.ToLower)
                End If

                'Split job ID
                Dim Results() As String
                ' The job ID must contain at least one comma. Its second comma-separated field is
                ' sent below as the microphone value, so "123,4" sends "4". Without a comma,
                ' Results(1) throws, and the general handler raises an error event and returns
                ' False.
                Results = m_strJobID.Split(","c)

                'Add audio URL
                d_requestParameters.Add("audio-url", m_strServerAudioLocation)

                'Add audio format
                d_requestParameters.Add("audio-format", "ogg")

                'Add topic
                d_requestParameters.Add("topic", TranslateSpeechTopic(m_strTopic))

                'Add observer ID
                d_requestParameters.Add("client-observer-id", "owner")

                'Add observer expire seconds
                d_requestParameters.Add("client-observer-expire-seconds", "3600")

                'Add external id for identification of job
                d_requestParameters.Add("external-id", m_strJobID)

                'Add dictation demographics
                d_requestParameters.Add("metadata", m_strDictationDemographics)

                'Add built in substitutions
                d_requestParameters.Add("builtinSubstitutions", CStr(False))

                'Add file line number
                d_requestParameters.Add("microphone", Results(1))

                'Add phonetic written form, if needed
                If v_strPhoneticWrittenForm <> "" Then

                    'Add pronunciation
                    d_requestParameters.Add("pronunciation", v_strPhoneticWrittenForm)
                End If

                'Encode message for sending
                Dim bodyParameters As Byte() = System.Text.Encoding.ASCII.GetBytes(m_clsUtility.ToXwwwFromUrlEncoded(d_requestParameters))

                'Write bytes
                Dim myWriter As IO.Stream = httpRequest.GetRequestStream()
                ' If the form-encoded string still holds non-ASCII characters, ASCII encoding
                ' turns each of them into '?'.
                Try
                    myWriter.Write(bodyParameters, 0, bodyParameters.Length)
                Finally
                    myWriter.Close()
                End Try

                'Log executing POST
                m_clsMXLogging.UpdateActivityLog(920412, "Executing POST for batch dictation start to nVoq", 3)

                'Get response from web server
                httpResponse = CType(httpRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(920413, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(httpResponse.StatusCode), 3)

                ' This is the location of the new dictation. The done, text, stats and observer
                ' calls build their URLs by appending a path to it, for example location &
                ' "/done".
                If httpResponse.StatusCode = HttpStatusCode.Created Then

                    'Store Dictation Location On Server
                    m_strServerDictationLocation = httpResponse.Headers.Get("location")
                    m_clsMXLogging.UpdateActivityLog(920414, "Batch dictation server dictation location:=" & m_strServerDictationLocation, 3)
                Else

                    'Clear Server Dictation Location On Failure
                    m_strServerDictationLocation = ""

                    'Close Web Connections
                    httpResponse.Close()
                    httpResponse = Nothing

                    'Log exit method
                    m_clsMXLogging.UpdateActivityLog(920297, "Exit", 3)

                    'Return no success
                    Return False
                End If

                'Log exit method
                m_clsMXLogging.UpdateActivityLog(920298, "Exit", 3)

                'Close web responses
                httpResponse.Close()
                httpResponse = Nothing

                ' Reached only after a 201 response, with the location stored and the response
                ' closed.
                Return True
            Catch webExcept As WebException

                If webExcept.Response IsNot Nothing Then webExcept.Response.Close()

                'Check if trust error
                If IsAccountIssue(webExcept) Then

                    'Raise event that an unauthorized exception occurred
                    RaiseEvent BatchDictationUnauthorizedExceptionInternal()

                    'Return no success
                    Return False
                Else

                    'Check if extra retry needed
                    If bytConnectionAttemptCounter = m_bytInternetConnectionRetryAttempts Then

                        'Log retry failure
                        m_clsMXLogging.UpdateActivityLog(920299, "Network connection issues. All retries failed. " & webExcept.Message.ToString(), 1, webExcept)

                        'All internet connection attempts exhausted, return start dictation throw event with error.
                        RaiseEvent BatchDictationOnErrorInternal(True, webExcept, m_strJobID)

                        'Log exit method
                        m_clsMXLogging.UpdateActivityLog(920300, "Exit", 3)

                        'Return no success
                        Return False
                    Else

                        'Increment connection attempt
                        bytConnectionAttemptCounter += CType(1, Byte)

                        'Wait before retrying
                        Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                        'Log retry attempt
                        m_clsMXLogging.UpdateActivityLog(920301, "Network connection issue. Starting retry attempt " & bytConnectionAttemptCounter & " of " & m_bytInternetConnectionRetryAttempts, 3)
                    End If
                End If
            Catch ex As Exception

                'Log error
                m_clsMXLogging.UpdateActivityLog(920302, "Error occurred while creating batch dictation request. " & ex.Message.ToString, 1, ex)

                'Raise event that an error occurred
                RaiseEvent BatchDictationOnErrorInternal(False, ex, m_strJobID)

                'Log exit method
                m_clsMXLogging.UpdateActivityLog(920303, "Exit", 3)

                'Return no success
                Return False
            Finally

                'Clean up objects
                If httpResponse IsNot Nothing Then httpResponse.Close()
                httpResponse = Nothing
                httpRequest = Nothing
                ' The body dictionary is cleared on every pass and rebuilt at the top of the next
                ' one, so a retry never adds the same key twice. A duplicate key would throw from
                ' Dictionary.Add.
                d_requestParameters = Nothing
            End Try
        End While

        'No internet connection attempts, return status of successful
        Return True
    End Function

    ''' <summary>
    ''' Asks whether transcription has finished. The body must parse with Boolean.Parse ("true" or
    ''' "false", any case, surrounding whitespace allowed). Anything else throws FormatException,
    ''' which the general handler reports as an error before returning False. Entry and exit are
    ''' logged at level 4 because this is called every 2 s while polling.
    ''' </summary>
    Private Function BatchProcessIsDictationDone() As Boolean

        'Log entering function
        m_clsMXLogging.UpdateActivityLog(920304, "Enter", 4)

        Dim httpRequest As HttpWebRequest
        Dim httpResponse As HttpWebResponse = Nothing
        Dim bytConnectionAttemptCounter As Byte = 0
        Dim blnDone As Boolean = False

        'Processing loop
        While bytConnectionAttemptCounter <= m_bytInternetConnectionRetryAttempts

            'Set Error Flags
            Try

                'Setup web request
                httpRequest = CType(WebRequest.Create(m_strServerDictationLocation & "/done"), HttpWebRequest)
                httpRequest.Method = WebRequestMethods.Http.Get
                If m_strBearerToken <> "" Then
                    httpRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    httpRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                httpRequest.Timeout = m_shtWebRequestTimeoutSeconds * 1000
                httpRequest.Accept = "text/xml"

                'Log executing GET
                m_clsMXLogging.UpdateActivityLog(920415, "Executing GET for batch dictation done check to nVoq", 3)

                'Get response from web server
                httpResponse = CType(httpRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(920416, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(httpResponse.StatusCode), 3)

                ' Any non-OK success status counts as not done.
                If httpResponse.StatusCode = HttpStatusCode.OK Then

                    'Process response
                    Dim sr As StreamReader = New StreamReader(httpResponse.GetResponseStream(), System.Text.Encoding.UTF8)
                    ' The parsed value is kept; the caller decides whether to poll again.
                    blnDone = Boolean.Parse(sr.ReadToEnd())
                    sr.Close()
                    sr = Nothing
                    m_clsMXLogging.UpdateActivityLog(920417, "Batch dictation is done status:=" & blnDone, 4)
                Else

                    'Clear Dictation Done On Failure
                    blnDone = False

                    'Close Web Connections
                    httpResponse.Close()
                    httpResponse = Nothing

                    'Log exit method
                    m_clsMXLogging.UpdateActivityLog(920305, "Exit", 4)

                    Return blnDone
                End If

                'Log exit method
                m_clsMXLogging.UpdateActivityLog(920306, "Exit", 4)

                'Close Web Connections
                httpResponse.Close()
                httpResponse = Nothing

                ' Returns the parsed value. False means either not yet finished or an error; the
                ' error cases also raise an event and set the error flag.
                Return blnDone
            Catch webExcept As WebException

                If webExcept.Response IsNot Nothing Then webExcept.Response.Close()

                'Check if trust error
                If IsAccountIssue(webExcept) Then

                    'Raise event that an unauthorized exception occurred
                    RaiseEvent BatchDictationUnauthorizedExceptionInternal()

                    'Set processing job error flag
                    m_blnErrorOccuredProcessingJob = True

                    'Return dictation not done
                    Return False
                Else

                    'Check if extra retry needed
                    If bytConnectionAttemptCounter = m_bytInternetConnectionRetryAttempts Then

                        'Log retry failure
                        m_clsMXLogging.UpdateActivityLog(920307, "Network connection issues. All retries failed. " & webExcept.Message.ToString(), 1, webExcept)

                        'All internet connection attempts exhausted, return start dictation done check throw event with error.
                        RaiseEvent BatchDictationOnErrorInternal(True, webExcept, m_strJobID)

                        'Log exit method
                        m_clsMXLogging.UpdateActivityLog(920308, "Exit", 4)

                        'Set processing job error flag
                        m_blnErrorOccuredProcessingJob = True

                        'Return dictation not done
                        Return False
                    Else

                        'Increment connection attempt
                        bytConnectionAttemptCounter += CType(1, Byte)

                        'Wait before retrying
                        Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                        'Log retry attempt
                        m_clsMXLogging.UpdateActivityLog(920309, "Network connection issue. Starting retry attempt " & bytConnectionAttemptCounter & " of " & m_bytInternetConnectionRetryAttempts, 3)
                    End If
                End If
            Catch ex As Exception

                'Log error
                m_clsMXLogging.UpdateActivityLog(920310, "Error occurred while checking if batch dictation is finished. " & ex.Message.ToString, 1, ex)

                'Raise event that an error occurred
                RaiseEvent BatchDictationOnErrorInternal(False, ex, m_strJobID)

                'Log exit method
                m_clsMXLogging.UpdateActivityLog(920311, "Exit", 4)

                'Set processing job error flag
                m_blnErrorOccuredProcessingJob = True

                'Return dictation not done
                Return False
            Finally

                'Clean up objects
                If httpResponse IsNot Nothing Then httpResponse.Close()
                httpResponse = Nothing
                httpRequest = Nothing
            End Try
        End While

        'Return dictation done
        Return True
    End Function

    ''' <summary>
    ''' Fetches "/stats" for the current dictation and returns the body as raw text. It always sends
    ''' Basic credentials, even when a bearer token is set, and returns "" on any failure.
    ''' </summary>
    Private Function BatchProcessGetDictationStatus() As String

        'Log entering function
        m_clsMXLogging.UpdateActivityLog(920312, "Enter", 3)

        Dim httpRequest As HttpWebRequest
        Dim httpResponse As HttpWebResponse = Nothing
        Dim bytConnectionAttemptCounter As Byte = 0
        Dim strStatus As String = ""

        'Processing loop
        While bytConnectionAttemptCounter <= m_bytInternetConnectionRetryAttempts

            'Set Error Flags
            Try

                'Setup web request
                httpRequest = CType(WebRequest.Create(m_strServerDictationLocation & "/stats"), HttpWebRequest)
                httpRequest.Method = WebRequestMethods.Http.Get
                httpRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                httpRequest.Timeout = m_shtWebRequestTimeoutSeconds * 1000
                httpRequest.Accept = "text/xml"

                'Log executing GET
                m_clsMXLogging.UpdateActivityLog(920418, "Executing GET for batch dictation status to nVoq", 3)

                'Get response from web server
                httpResponse = CType(httpRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(920419, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(httpResponse.StatusCode), 3)

                If httpResponse.StatusCode = HttpStatusCode.OK Then

                    'Process response
                    Dim sr As StreamReader = New StreamReader(httpResponse.GetResponseStream(), System.Text.Encoding.UTF8)
                    strStatus = sr.ReadToEnd()
                    sr.Close()
                    sr = Nothing
                    m_clsMXLogging.UpdateActivityLog(920420, "Batch dictation status:=" & strStatus, 3)
                Else

                    'Clear Status On Failure
                    strStatus = ""

                    'Close Web Connections
                    httpResponse.Close()
                    httpResponse = Nothing

                    'Log exit method
                    m_clsMXLogging.UpdateActivityLog(920313, "Exit", 3)

                    Return ""
                End If

                'Log exit method
                m_clsMXLogging.UpdateActivityLog(920314, "Exit", 3)

                'Close Web Connections
                httpResponse.Close()
                httpResponse = Nothing

                Return strStatus
            Catch webExcept As WebException

                If webExcept.Response IsNot Nothing Then webExcept.Response.Close()

                'Check if trust error
                If IsAccountIssue(webExcept) Then

                    'Raise event that an unauthorized exception occurred
                    RaiseEvent BatchDictationUnauthorizedExceptionInternal()

                    'Return no status
                    Return ""
                Else

                    'Check if extra retry needed
                    If bytConnectionAttemptCounter = m_bytInternetConnectionRetryAttempts Then

                        'Log retry failure
                        m_clsMXLogging.UpdateActivityLog(920315, "Network connection issues. All retries failed. " & webExcept.Message.ToString(), 1, webExcept)

                        'All internet connection attempts exhausted, return start dictation status throw event with error.
                        RaiseEvent BatchDictationOnErrorInternal(True, webExcept, m_strJobID)

                        'Log exit method
                        m_clsMXLogging.UpdateActivityLog(920316, "Exit", 3)

                        'Return no status
                        Return ""
                    Else

                        'Increment connection attempt
                        bytConnectionAttemptCounter += CType(1, Byte)

                        'Wait before retrying
                        Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                        'Log retry attempt
                        m_clsMXLogging.UpdateActivityLog(920317, "Network connection issue. Starting retry attempt " & bytConnectionAttemptCounter & " of " & m_bytInternetConnectionRetryAttempts, 3)
                    End If
                End If
            Catch ex As Exception

                'Log error
                m_clsMXLogging.UpdateActivityLog(920318, "Error occurred while checking batch dictation status. " & ex.Message.ToString, 1, ex)

                'Raise event that an error occurred
                RaiseEvent BatchDictationOnErrorInternal(False, ex, m_strJobID)

                'Log exit method
                m_clsMXLogging.UpdateActivityLog(920319, "Exit", 3)

                'Return no status
                Return ""
            Finally

                'Clean up objects
                If httpResponse IsNot Nothing Then httpResponse.Close()
                httpResponse = Nothing
                httpRequest = Nothing
            End Try
        End While

        'Return no status
        Return ""
    End Function

    ''' <summary>
    ''' Returns the "/text" body as raw UTF-8 text. It returns "" on any failure, so an empty
    ''' transcript and a failed fetch look the same to the caller.
    ''' </summary>
    Private Function BatchProcessGetDictationText() As String

        'Log entering function
        m_clsMXLogging.UpdateActivityLog(920320, "Enter", 3)

        Dim httpRequest As HttpWebRequest
        Dim httpResponse As HttpWebResponse = Nothing
        Dim bytConnectionAttemptCounter As Byte = 0
        Dim strDictationText As String = ""

        'Processing loop
        While bytConnectionAttemptCounter <= m_bytInternetConnectionRetryAttempts

            'Set Error Flags
            Try

                'Setup web request
                httpRequest = CType(WebRequest.Create(m_strServerDictationLocation & "/text"), HttpWebRequest)
                httpRequest.Method = WebRequestMethods.Http.Get
                If m_strBearerToken <> "" Then
                    httpRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    httpRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                httpRequest.Timeout = m_shtWebRequestTimeoutSeconds * 1000
                httpRequest.Accept = "text/xml"

                'Log executing GET
                m_clsMXLogging.UpdateActivityLog(920421, "Executing GET for batch dictation text to nVoq", 3)

                'Get response from web server
                httpResponse = CType(httpRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(920422, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(httpResponse.StatusCode), 3)

                If httpResponse.StatusCode = HttpStatusCode.OK Then

                    'Process response
                    Dim sr As StreamReader = New StreamReader(httpResponse.GetResponseStream(), System.Text.Encoding.UTF8)
                    strDictationText = sr.ReadToEnd()
                    sr.Close()
                    sr = Nothing
                Else

                    'Clear Dictation Text On Failure
                    strDictationText = ""

                    'Close Web Connections
                    httpResponse.Close()
                    httpResponse = Nothing

                    'Log exit method
                    m_clsMXLogging.UpdateActivityLog(920321, "Exit", 3)

                    Return ""
                End If

                'Log exit method
                m_clsMXLogging.UpdateActivityLog(920322, "Exit", 3)

                'Close Web Connections
                httpResponse.Close()
                httpResponse = Nothing

                ' Returns the body exactly as received, with no trimming or XML parsing.
                Return strDictationText
            Catch webExcept As WebException

                If webExcept.Response IsNot Nothing Then webExcept.Response.Close()

                'Check if trust error
                If IsAccountIssue(webExcept) Then

                    'Raise event that an unauthorized exception occurred
                    RaiseEvent BatchDictationUnauthorizedExceptionInternal()

                    'Return no dictation text
                    Return ""
                Else

                    'Check if extra retry needed
                    If bytConnectionAttemptCounter = m_bytInternetConnectionRetryAttempts Then

                        'Log retry failure
                        m_clsMXLogging.UpdateActivityLog(920323, "Network connection issues. All retries failed. " & webExcept.Message.ToString(), 1, webExcept)

                        'All internet connection attempts exhausted, return get dictation throw event with error.
                        RaiseEvent BatchDictationOnErrorInternal(True, webExcept, m_strJobID)

                        'Log exit method
                        m_clsMXLogging.UpdateActivityLog(920324, "Exit", 3)

                        'Return no dictation text
                        Return ""
                    Else

                        'Increment connection attempt
                        bytConnectionAttemptCounter += CType(1, Byte)

                        'Wait before retrying
                        Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                        'Log retry attempt
                        m_clsMXLogging.UpdateActivityLog(920325, "Network connection issue. Starting retry attempt " & bytConnectionAttemptCounter & " of " & m_bytInternetConnectionRetryAttempts, 3)
                    End If
                End If
            Catch ex As Exception

                'Log error
                m_clsMXLogging.UpdateActivityLog(920326, "Error occurred while getting batch dictation transcribed text. " & ex.Message.ToString, 1, ex)

                'Raise event that an error occurred
                RaiseEvent BatchDictationOnErrorInternal(False, ex, m_strJobID)

                'Log exit method
                m_clsMXLogging.UpdateActivityLog(920327, "Exit", 3)

                'Return no dictation text
                Return ""
            Finally

                'Clean up objects
                If httpResponse IsNot Nothing Then httpResponse.Close()
                httpResponse = Nothing
                httpRequest = Nothing
            End Try
        End While

        'Return no dictation text
        Return ""
    End Function

    ''' <summary>
    ''' Works in two steps: it reads the observer path from "/stats/ClientObserverUrl", then POSTs
    ''' to the server URL plus that path plus "/deregister". The path is appended directly to the
    ''' base URL, so the body has to be a path relative to the server root. A network error in
    ''' either step retries both.
    ''' </summary>
    Private Function BatchProcessDeregisterObserver() As Boolean

        'Log entering function
        m_clsMXLogging.UpdateActivityLog(920328, "Enter", 3)

        Dim httpRequest As HttpWebRequest
        Dim httpResponse As HttpWebResponse = Nothing
        Dim bytConnectionAttemptCounter As Byte = 0
        Dim strObserverURL As String = ""
        Dim blnSuccessful As Boolean = False

        'Processing loop
        While bytConnectionAttemptCounter <= m_bytInternetConnectionRetryAttempts

            'Set Error Flags
            Try

                'Setup web request
                httpRequest = CType(WebRequest.Create(m_strServerDictationLocation & "/stats/ClientObserverUrl"), HttpWebRequest)
                httpRequest.Method = WebRequestMethods.Http.Get
                If m_strBearerToken <> "" Then
                    httpRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    httpRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                httpRequest.Timeout = m_shtWebRequestTimeoutSeconds * 1000

                'Log executing GET
                m_clsMXLogging.UpdateActivityLog(920423, "Executing GET for batch dictation observer URL to nVoq", 3)

                'Get response from web server
                httpResponse = CType(httpRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(920424, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(httpResponse.StatusCode), 3)

                If httpResponse.StatusCode = HttpStatusCode.OK Then

                    'Process response
                    Dim sr As StreamReader = New StreamReader(httpResponse.GetResponseStream(), System.Text.Encoding.UTF8)
                    ' The body is used as is, including any trailing whitespace, when the next URL
                    ' is built.
                    strObserverURL = sr.ReadToEnd()
                    sr.Close()
                    sr = Nothing

                    'Setup web request and POST to deregister the observer
                    httpRequest = CType(WebRequest.Create(m_strServerURL & strObserverURL & "/deregister"), HttpWebRequest)
                    ' The deregister POST is sent with no body.
                    httpRequest.Method = WebRequestMethods.Http.Post
                    If m_strBearerToken <> "" Then
                        httpRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                    Else
                        httpRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                    End If
                    httpRequest.Timeout = m_shtWebRequestTimeoutSeconds * 1000

                    'Log executing POST
                    m_clsMXLogging.UpdateActivityLog(920425, "Executing POST for deregistering batch dictation observer to nVoq", 3)

                    'Get response from web server
                    httpResponse = CType(httpRequest.GetResponse(), HttpWebResponse)
                    m_clsMXLogging.UpdateActivityLog(920426, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(httpResponse.StatusCode), 3)

                    'Process response
                    sr = New StreamReader(httpResponse.GetResponseStream(), System.Text.Encoding.UTF8)
                    Dim strResponse As String = sr.ReadToEnd()
                    sr.Close()
                    sr = Nothing
                    ' Success is set as soon as the response arrives. GetResponse has already
                    ' thrown for any error status, and the body's content is not examined.
                    blnSuccessful = True
                Else

                    'Mark deregistration unsuccessful
                    blnSuccessful = False

                    'Close Web Connections
                    httpResponse.Close()
                    httpResponse = Nothing

                    'Log exit method
                    m_clsMXLogging.UpdateActivityLog(920329, "Exit", 3)

                    Return False
                End If

                'Log exit method
                m_clsMXLogging.UpdateActivityLog(920330, "Exit", 3)

                'Close Web Connections
                httpResponse.Close()
                httpResponse = Nothing

                ' True here means the deregister response arrived.
                Return blnSuccessful
            Catch webExcept As WebException

                If webExcept.Response IsNot Nothing Then webExcept.Response.Close()

                'Check if trust error
                If IsAccountIssue(webExcept) Then

                    'Raise event that an unauthorized exception occurred
                    RaiseEvent BatchDictationUnauthorizedExceptionInternal()

                    'Return false
                    Return False
                Else

                    'Check if extra retry needed
                    If bytConnectionAttemptCounter = m_bytInternetConnectionRetryAttempts Then

                        'Log retry failure
                        m_clsMXLogging.UpdateActivityLog(920331, "Network connection issues. All retries failed. " & webExcept.Message.ToString(), 1, webExcept)

                        'All internet connection attempts exhausted, return get deregistration throw event with error.
                        RaiseEvent BatchDictationOnErrorInternal(True, webExcept, m_strJobID)

                        'Log exit method
                        m_clsMXLogging.UpdateActivityLog(920332, "Exit", 3)

                        'Return false
                        Return False
                    Else

                        'Increment connection attempt
                        bytConnectionAttemptCounter += CType(1, Byte)

                        'Wait before retrying
                        Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                        'Log retry attempt
                        m_clsMXLogging.UpdateActivityLog(920333, "Network connection issue. Starting retry attempt " & bytConnectionAttemptCounter & " of " & m_bytInternetConnectionRetryAttempts, 3)
                    End If
                End If
            Catch ex As Exception

                'Log error
                m_clsMXLogging.UpdateActivityLog(920334, "Error occurred while deregistering batch dictation. " & ex.Message.ToString, 1, ex)

                'Raise event that an error occurred
                RaiseEvent BatchDictationOnErrorInternal(False, ex, m_strJobID)

                'Log exit method
                m_clsMXLogging.UpdateActivityLog(920335, "Exit", 3)

                'Return false
                Return False
            Finally

                'Clean up objects
                If httpResponse IsNot Nothing Then httpResponse.Close()
                httpResponse = Nothing
                httpRequest = Nothing
            End Try
        End While

        'Return false
        Return False
    End Function

    'Not Currently Used
    Private Function BatchDictationAudioStats() As String

        'Log entering function
        m_clsMXLogging.UpdateActivityLog(920582, "Enter", 3)

        ' Fetches "/audio/stats" for the current dictation as raw text. It uses the same retry and
        ' event pattern as the other calls and always sends Basic credentials.
        Dim httpRequest As HttpWebRequest
        Dim httpResponse As HttpWebResponse = Nothing
        Dim sr As StreamReader = Nothing
        Dim strAudioStats As String = ""
        Dim bytConnectionAttemptCounter As Byte = 0

        'Processing loop
        While bytConnectionAttemptCounter <= m_bytInternetConnectionRetryAttempts

            'Set Error Flags
            Try

                'Setup web request
                httpRequest = CType(WebRequest.Create(m_strServerDictationLocation & "/audio/stats"), HttpWebRequest)
                httpRequest.Method = WebRequestMethods.Http.Get
                httpRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                httpRequest.Timeout = m_shtWebRequestTimeoutSeconds * 1000
                httpRequest.Accept = "text/xml"

                'Log executing GET
                m_clsMXLogging.UpdateActivityLog(920583, "Executing GET for batch dictation audio stats to nVoq", 3)

                'Get response from web server
                httpResponse = CType(httpRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(920584, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(httpResponse.StatusCode), 3)

                If httpResponse.StatusCode = HttpStatusCode.OK Then

                    'Process response
                    sr = New StreamReader(httpResponse.GetResponseStream(), System.Text.Encoding.UTF8)

                    'Read response
                    strAudioStats = sr.ReadToEnd()
                    sr.BaseStream.Flush()
                    sr.Close()
                    sr = Nothing
                Else

                    'Close Web Connections
                    httpResponse.Close()
                    httpResponse = Nothing

                    'Log exit method
                    m_clsMXLogging.UpdateActivityLog(920585, "Exit", 3)

                    'Return no stats
                    Return ""
                End If

                'Log exit method
                m_clsMXLogging.UpdateActivityLog(920586, "Exit", 3)

                'Close Web Connections
                httpResponse.Close()
                httpResponse = Nothing

                Return strAudioStats
            Catch webExcept As WebException

                If webExcept.Response IsNot Nothing Then webExcept.Response.Close()

                'Check if trust error
                If IsAccountIssue(webExcept) Then

                    'Raise event that an unauthorized exception occurred
                    RaiseEvent BatchDictationUnauthorizedExceptionInternal()

                    'Return no text
                    Return ""
                Else

                    'Check if extra retry needed
                    If bytConnectionAttemptCounter = m_bytInternetConnectionRetryAttempts Then

                        'Log retry failure
                        m_clsMXLogging.UpdateActivityLog(920587, "Network connection issues. All retries failed. " & webExcept.Message.ToString(), 1, webExcept)

                        'All internet connection attempts exhausted, return start dictation throw event with error.
                        RaiseEvent BatchDictationOnErrorInternal(True, webExcept, m_strJobID)

                        'Log exit method
                        m_clsMXLogging.UpdateActivityLog(920588, "Exit", 3)

                        'Return no texts
                        Return ""
                    Else

                        'Increment connection attempt
                        bytConnectionAttemptCounter += CType(1, Byte)

                        'Wait before retrying
                        Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                        'Log retry attempt
                        m_clsMXLogging.UpdateActivityLog(920589, "Network connection issue. Starting retry attempt " & bytConnectionAttemptCounter & " of " & m_bytInternetConnectionRetryAttempts, 3)
                    End If
                End If
            Catch ex As Exception

                'Log error
                m_clsMXLogging.UpdateActivityLog(920590, "Error occurred while getting batch dictation audio stats. " & ex.Message.ToString, 1, ex)

                'Raise event that an error occurred
                RaiseEvent BatchDictationOnErrorInternal(False, ex, m_strJobID)

                'Log exit method
                m_clsMXLogging.UpdateActivityLog(920591, "Exit", 3)

                'Return no stats
                Return ""
            Finally

                'Clean up objects
                If sr IsNot Nothing Then sr.Close()
                If httpResponse IsNot Nothing Then httpResponse.Close()
                httpResponse = Nothing
                httpRequest = Nothing
            End Try
        End While

        'Return no stats
        Return ""
    End Function

    ''' <summary>
    ''' Fetches "/text/stats" for the current dictation as raw text. It always sends Basic
    ''' credentials and returns "" on any failure.
    ''' </summary>
    Private Function BatchDictationTextStats() As String

        'Log entering function
        m_clsMXLogging.UpdateActivityLog(920592, "Enter", 3)

        Dim httpRequest As HttpWebRequest
        Dim httpResponse As HttpWebResponse = Nothing
        Dim sr As StreamReader = Nothing
        Dim strTextStats As String = ""
        Dim bytConnectionAttemptCounter As Byte = 0

        'Processing loop
        While bytConnectionAttemptCounter <= m_bytInternetConnectionRetryAttempts

            'Set Error Flags
            Try

                'Setup web request
                httpRequest = CType(WebRequest.Create(m_strServerDictationLocation & "/text/stats"), HttpWebRequest)
                httpRequest.Method = WebRequestMethods.Http.Get
                httpRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                httpRequest.Timeout = m_shtWebRequestTimeoutSeconds * 1000
                httpRequest.Accept = "text/xml"

                'Log executing GET
                m_clsMXLogging.UpdateActivityLog(920593, "Executing GET for batch dictation text stats to nVoq", 3)

                'Get response from web server
                httpResponse = CType(httpRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(920594, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(httpResponse.StatusCode), 3)

                If httpResponse.StatusCode = HttpStatusCode.OK Then

                    'Process response
                    sr = New StreamReader(httpResponse.GetResponseStream(), System.Text.Encoding.UTF8)

                    'Read response
                    strTextStats = sr.ReadToEnd()
                    sr.BaseStream.Flush()
                    sr.Close()
                    sr = Nothing
                Else

                    'Close Web Connections
                    httpResponse.Close()
                    httpResponse = Nothing

                    'Log exit method
                    m_clsMXLogging.UpdateActivityLog(920595, "Exit", 3)

                    'Return no stats
                    Return ""
                End If

                'Log exit method
                m_clsMXLogging.UpdateActivityLog(920596, "Exit", 3)

                'Close Web Connections
                httpResponse.Close()
                httpResponse = Nothing

                Return strTextStats
            Catch webExcept As WebException

                If webExcept.Response IsNot Nothing Then webExcept.Response.Close()

                'Check if trust error
                If IsAccountIssue(webExcept) Then

                    'Raise event that an unauthorized exception occurred
                    RaiseEvent BatchDictationUnauthorizedExceptionInternal()

                    'Return no text
                    Return ""
                Else

                    'Check if extra retry needed
                    If bytConnectionAttemptCounter = m_bytInternetConnectionRetryAttempts Then

                        'Log retry failure
                        m_clsMXLogging.UpdateActivityLog(920597, "Network connection issues. All retries failed. " & webExcept.Message.ToString(), 1, webExcept)

                        'All internet connection attempts exhausted, return start dictation throw event with error.
                        RaiseEvent BatchDictationOnErrorInternal(True, webExcept, m_strJobID)

                        'Log exit method
                        m_clsMXLogging.UpdateActivityLog(920598, "Exit", 3)

                        'Return no texts
                        Return ""
                    Else

                        'Increment connection attempt
                        bytConnectionAttemptCounter += CType(1, Byte)

                        'Wait before retrying
                        Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                        'Log retry attempt
                        m_clsMXLogging.UpdateActivityLog(920599, "Network connection issue. Starting retry attempt " & bytConnectionAttemptCounter & " of " & m_bytInternetConnectionRetryAttempts, 3)
                    End If
                End If
            Catch ex As Exception

                'Log error
                m_clsMXLogging.UpdateActivityLog(920600, "Error occurred while getting batch dictation text stats. " & ex.Message.ToString, 1, ex)

                'Raise event that an error occurred
                RaiseEvent BatchDictationOnErrorInternal(False, ex, m_strJobID)

                'Log exit method
                m_clsMXLogging.UpdateActivityLog(920601, "Exit", 3)

                'Return no stats
                Return ""
            Finally

                'Clean up objects
                If sr IsNot Nothing Then sr.Close()
                If httpResponse IsNot Nothing Then httpResponse.Close()
                httpResponse = Nothing
                httpRequest = Nothing
            End Try
        End While

        'Return no stats
        Return ""
    End Function

    ''' <summary>
    ''' Fetches "/substitutedText" for the current dictation as raw text. It always sends Basic
    ''' credentials and returns "" on any failure.
    ''' </summary>
    Private Function BatchDictationSubstitutedText() As String

        'Log entering function
        m_clsMXLogging.UpdateActivityLog(920602, "Enter", 3)

        Dim httpRequest As HttpWebRequest
        Dim httpResponse As HttpWebResponse = Nothing
        Dim sr As StreamReader = Nothing
        Dim strSubstitutedText As String = ""
        Dim bytConnectionAttemptCounter As Byte = 0

        'Processing loop
        While bytConnectionAttemptCounter <= m_bytInternetConnectionRetryAttempts

            'Set Error Flags
            Try

                'Setup web request
                httpRequest = CType(WebRequest.Create(m_strServerDictationLocation & "/substitutedText"), HttpWebRequest)
                httpRequest.Method = WebRequestMethods.Http.Get
                httpRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                httpRequest.Timeout = m_shtWebRequestTimeoutSeconds * 1000
                httpRequest.Accept = "text/xml"

                'Log executing GET
                m_clsMXLogging.UpdateActivityLog(920603, "Executing GET for batch dictation substituted text to nVoq", 3)

                'Get response from web server
                httpResponse = CType(httpRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(920604, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(httpResponse.StatusCode), 3)

                If httpResponse.StatusCode = HttpStatusCode.OK Then

                    'Process response
                    sr = New StreamReader(httpResponse.GetResponseStream(), System.Text.Encoding.UTF8)

                    'Read response
                    strSubstitutedText = sr.ReadToEnd()
                    sr.BaseStream.Flush()
                    sr.Close()
                    sr = Nothing
                Else

                    'Close Web Connections
                    httpResponse.Close()
                    httpResponse = Nothing

                    'Log exit method
                    m_clsMXLogging.UpdateActivityLog(920605, "Exit", 3)

                    'Return no text
                    Return ""
                End If

                'Log exit method
                m_clsMXLogging.UpdateActivityLog(920606, "Exit", 3)

                'Close Web Connections
                httpResponse.Close()
                httpResponse = Nothing

                Return strSubstitutedText
            Catch webExcept As WebException

                If webExcept.Response IsNot Nothing Then webExcept.Response.Close()

                'Check if trust error
                If IsAccountIssue(webExcept) Then

                    'Raise event that an unauthorized exception occurred
                    RaiseEvent BatchDictationUnauthorizedExceptionInternal()

                    'Return no text
                    Return ""
                Else

                    'Check if extra retry needed
                    If bytConnectionAttemptCounter = m_bytInternetConnectionRetryAttempts Then

                        'Log retry failure
                        m_clsMXLogging.UpdateActivityLog(920607, "Network connection issues. All retries failed. " & webExcept.Message.ToString(), 1, webExcept)

                        'All internet connection attempts exhausted, return start dictation throw event with error.
                        RaiseEvent BatchDictationOnErrorInternal(True, webExcept, m_strJobID)

                        'Log exit method
                        m_clsMXLogging.UpdateActivityLog(920608, "Exit", 3)

                        'Return no texts
                        Return ""
                    Else

                        'Increment connection attempt
                        bytConnectionAttemptCounter += CType(1, Byte)

                        'Wait before retrying
                        Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                        'Log retry attempt
                        m_clsMXLogging.UpdateActivityLog(920609, "Network connection issue. Starting retry attempt " & bytConnectionAttemptCounter & " of " & m_bytInternetConnectionRetryAttempts, 3)
                    End If
                End If
            Catch ex As Exception

                'Log error
                m_clsMXLogging.UpdateActivityLog(920610, "Error occurred while getting batch dictation substituted text. " & ex.Message.ToString, 1, ex)

                'Raise event that an error occurred
                RaiseEvent BatchDictationOnErrorInternal(False, ex, m_strJobID)

                'Log exit method
                m_clsMXLogging.UpdateActivityLog(920611, "Exit", 3)

                'Return no text
                Return ""
            Finally

                'Clean up objects
                If sr IsNot Nothing Then sr.Close()
                If httpResponse IsNot Nothing Then httpResponse.Close()
                httpResponse = Nothing
                httpRequest = Nothing
            End Try
        End While

        'Return no text
        Return ""
    End Function

    ''' <summary>
    ''' The shape of one transaction in the JSON list. Json.NET fills fields by name, ignoring case.
    ''' A property missing from the JSON leaves its field Nothing, which the concatenation below
    ''' turns into an empty line.
    ''' </summary>
    Private Class clsDictationListMessages
        Public id As String
        Public submitTime As String
        Public userName As String
        Public realUserName As String
        Public employeeId As String
        Public group As String
        Public division As String
        Public company As String
        Public itemType As String
        Public audioUrl As String
        Public originalTextUrl As String
        Public correctedTextUrl As String
        Public substitutedTextUrl As String
        Public externalId As String
        Public metadata As String
        Public wordAudioMarkers As String
        Public wordTextMarkers As String
    End Class

    ''' <summary>
    ''' Lists an organisation's transactions between two times, optionally filtered by item type and
    ''' corrected status. Returns one string per transaction. It raises no events, failures are only
    ''' logged, and it always sends Basic credentials.
    ''' </summary>
    Public Function GetBatchTransactions(v_datStartDate As DateTime, v_datEndDate As DateTime, v_strOrganizationID As String, v_strItemType As String, v_blnCorrected As Boolean) As String()

        'Log entering function
        m_clsMXLogging.UpdateActivityLog(921534, "Enter", 3)

        Dim httpRequest As HttpWebRequest
        Dim httpResponse As HttpWebResponse = Nothing
        Dim bytConnectionAttemptCounter As Byte = 0
        Dim strTransactions(0) As String
        ' Dates are sent as "MM-dd-yyyy HH:mm:ss" in 24-hour form, using the values as given, with
        ' no time-zone conversion. The ':' in a custom format is the current culture's time
        ' separator, so the output can differ by culture. Escape replaces the five XML special
        ' characters with entities.
        Dim strStartDate As String = System.Security.SecurityElement.Escape(Format(v_datStartDate, "MM-dd-yyyy HH:mm:ss"))
        Dim strEndDate As String = System.Security.SecurityElement.Escape(Format(v_datEndDate, "MM-dd-yyyy HH:mm:ss"))
        Dim strItemType As String = System.Security.SecurityElement.Escape(v_strItemType)

        'Processing loop
        While bytConnectionAttemptCounter <= m_bytInternetConnectionRetryAttempts

            'Set Error Flags
            Try

                'Setup web request
                If Not String.IsNullOrEmpty(v_strItemType) Then
                    ' "&itemType=" is added only when an item type is given, and
                    ' "&status=corrected" only when v_blnCorrected is True.
                    httpRequest = CType(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/organizations/" & System.Security.SecurityElement.Escape(v_strOrganizationID) & "/transactions?startDate=" & strStartDate & "&endDate=" & strEndDate & "&itemType=" & strItemType & IIf(v_blnCorrected, "&status=corrected", "")), HttpWebRequest)
                Else
                    httpRequest = CType(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/organizations/" & System.Security.SecurityElement.Escape(v_strOrganizationID) & "/transactions?startDate=" & strStartDate & "&endDate=" & strEndDate & IIf(v_blnCorrected, "&status=corrected", "")), HttpWebRequest)
                End If
                httpRequest.Method = WebRequestMethods.Http.Get
                httpRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                httpRequest.Timeout = m_shtWebRequestTimeoutSeconds * 1000
                httpRequest.Accept = "application/json"

                'Log executing GET
                m_clsMXLogging.UpdateActivityLog(921535, "Executing GET for getting batch transactions from nVoq", 3)

                'Get response from web server
                httpResponse = CType(httpRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(921536, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(httpResponse.StatusCode), 3)

                ' A non-OK success status returns the one-slot placeholder unchanged.
                If httpResponse.StatusCode = HttpStatusCode.OK Then

                    'Process response
                    Dim srReader As StreamReader = New StreamReader(httpResponse.GetResponseStream, System.Text.Encoding.UTF8)
                    Dim strResponse As String = srReader.ReadToEnd
                    ' A "null" body deserialises to Nothing. The For Each below then throws, and
                    ' the general handler logs it and returns the placeholder array.
                    Dim lstTransactions As List(Of clsDictationListMessages) = JsonConvert.DeserializeObject(Of List(Of clsDictationListMessages))(strResponse)
                    srReader.Close()
                    srReader = Nothing
                    ' This resets the array to one empty slot. If the list is empty the loop never
                    ' runs, and the caller gets a single Nothing element, the same result as on
                    ' any failure, so length alone does not tell the two apart.
                    ReDim strTransactions(0)

                    'Build message array
                    Dim intCounter As Integer = 0
                    For Each Message As clsDictationListMessages In lstTransactions
                        ' The array grows one slot per item, so when at least one item is present,
                        ' the slot count equals the item count.
                        ReDim Preserve strTransactions(intCounter)
                        Dim strData As String = ""
                        ' Each record has 17 fields, each ending in vbLf, in this fixed order: id,
                        ' externalId, metadata, submitTime, company, division, group, userName,
                        ' employeeId, realUserName, itemType, audioUrl, originalTextUrl,
                        ' substitutedTextUrl, correctedTextUrl, wordAudioMarkers, wordTextMarkers.
                        ' Splitting a record on vbLf gives 18 parts, the last one empty. Readers
                        ' depend on this order, and a field that itself contains a line feed
                        ' shifts every field after it.
                        strData &= Message.id & vbLf
                        strData &= Message.externalId & vbLf
                        strData &= Message.metadata & vbLf
                        strData &= Message.submitTime & vbLf
                        strData &= Message.company & vbLf
                        strData &= Message.division & vbLf
                        strData &= Message.group & vbLf
                        strData &= Message.userName & vbLf
                        strData &= Message.employeeId & vbLf
                        strData &= Message.realUserName & vbLf
                        strData &= Message.itemType & vbLf
                        strData &= Message.audioUrl & vbLf
                        strData &= Message.originalTextUrl & vbLf
                        strData &= Message.substitutedTextUrl & vbLf
                        strData &= Message.correctedTextUrl & vbLf
                        strData &= Message.wordAudioMarkers & vbLf
                        strData &= Message.wordTextMarkers & vbLf
                        strTransactions(intCounter) = strData
                        intCounter += 1
                    Next

                Else

                    'Close Web Connections
                    httpResponse.Close()

                    'Log exit method
                    m_clsMXLogging.UpdateActivityLog(921537, "Exit", 3)

                    'Return data
                    Return strTransactions
                End If

                'Log exit method
                m_clsMXLogging.UpdateActivityLog(921538, "Exit", 3)

                'Close Web Connections
                httpResponse.Close()

                'Return data
                Return strTransactions
            Catch webExcept As WebException

                If webExcept.Response IsNot Nothing Then webExcept.Response.Close()

                'Check if extra retry needed
                If bytConnectionAttemptCounter = m_bytInternetConnectionRetryAttempts Then

                    'Log retry failure
                    m_clsMXLogging.UpdateActivityLog(921539, "Network connection issues. All retries failed. " & webExcept.Message.ToString(), 1, webExcept)

                    'Log exit method
                    m_clsMXLogging.UpdateActivityLog(921540, "Exit", 3)

                    'Return data
                    Return strTransactions
                Else

                    'Increment connection attempt
                    bytConnectionAttemptCounter += CType(1, Byte)

                    'Wait before retrying
                    Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                    'Log retry attempt
                    m_clsMXLogging.UpdateActivityLog(921541, "Network connection issue. Starting retry attempt " & bytConnectionAttemptCounter & " of " & m_bytInternetConnectionRetryAttempts, 3)
                End If
            Catch ex As Exception

                'Log error
                m_clsMXLogging.UpdateActivityLog(921542, "Error occurred while getting batch transactions from nVoq. " & ex.Message.ToString, 1, ex)

                'Log exit method
                m_clsMXLogging.UpdateActivityLog(921543, "Exit", 3)

                'Return data
                Return strTransactions
            Finally

                'Clean up objects
                If httpResponse IsNot Nothing Then httpResponse.Close()
                httpResponse = Nothing
                httpRequest = Nothing
            End Try
        End While

        'Return data
        Return strTransactions
    End Function

    ''' <summary>
    ''' Downloads one item from a server-relative URL and saves it in v_strFolder as v_strJobUUID
    ''' &amp; "." &amp; v_strType, so type "TEXT" gives "&lt;uuid&gt;.TEXT". Returns True only when
    ''' the file was written.
    ''' </summary>
    Public Function GetDictationItem(v_strURL As String, v_strJobUUID As String, v_strType As String, v_strFolder As String) As Boolean

        'Log entering function
        m_clsMXLogging.UpdateActivityLog(921544, "Enter", 3)

        Dim httpRequest As HttpWebRequest
        Dim httpResponse As HttpWebResponse = Nothing
        Dim bytConnectionAttemptCounter As Byte = 0
        Dim strResponse As String = ""
        Dim blnSuccessful As Boolean = False

        'Processing loop
        While bytConnectionAttemptCounter <= m_bytInternetConnectionRetryAttempts

            'Set Error Flags
            Try

                'Setup web request
                httpRequest = CType(WebRequest.Create(m_strServerURL & v_strURL), HttpWebRequest)
                ' The URL is appended directly to the server URL, so v_strURL must be a path
                ' relative to the server root.
                httpRequest.Method = WebRequestMethods.Http.Get
                If m_strBearerToken <> "" Then
                    httpRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    httpRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                httpRequest.Timeout = m_shtWebRequestTimeoutSeconds * 1000
                ' The type is compared case-sensitively. Only exactly "AUDIO" takes the binary
                ' path, so "audio" is fetched and saved as text.
                If v_strType <> "AUDIO" Then
                    httpRequest.Accept = "text/xml"
                End If

                'Log executing GET
                m_clsMXLogging.UpdateActivityLog(921545, "Executing GET for " & v_strType & " to nVoq", 3)

                'Get response from web server
                httpResponse = CType(httpRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(921546, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(httpResponse.StatusCode), 3)

                If httpResponse.StatusCode = HttpStatusCode.OK Then

                    'Process response
                    If v_strType = "AUDIO" Then

                        'Audio data

                        'Build stream from response
                        Dim buffer As Byte() = New Byte(1024) {}
                        Dim preBuffer As Byte() = New Byte(0) {}
                        Dim ms As New MemoryStream()

                        'Process response
                        Dim iResponseLength As Integer
                        Dim sResp As Stream = httpResponse.GetResponseStream()
                        iResponseLength = sResp.Read(buffer, 0, buffer.Length)
                        While (iResponseLength > 0)
                            ms.Write(buffer, 0, iResponseLength)
                            iResponseLength = sResp.Read(buffer, 0, buffer.Length)
                        End While

                        'Build dictation audio bytes
                        ms.Flush()
                        ms.Close()
                        preBuffer = ms.ToArray()

                        'Save file
                        Dim BinWriter As BinaryWriter = New BinaryWriter(New FileStream(Path.Combine(v_strFolder, v_strJobUUID & "." & v_strType), FileMode.Create, FileAccess.ReadWrite))
                        ' BinaryWriter.Write with a Byte array writes the raw bytes with no length
                        ' prefix.
                        BinWriter.Write(preBuffer)
                        BinWriter.Flush()
                        BinWriter.Close()
                        BinWriter = Nothing

                        'Set success
                        blnSuccessful = True
                    Else

                        'Text data

                        'Process response
                        Dim sr As StreamReader = New StreamReader(httpResponse.GetResponseStream(), System.Text.Encoding.UTF8)
                        strResponse = sr.ReadToEnd()
                        sr.Close()
                        ' File.WriteAllText below replaces any existing file and writes UTF-8
                        ' without a byte-order mark.
                        sr = Nothing

                        'Save file
                        File.WriteAllText(Path.Combine(v_strFolder, v_strJobUUID & "." & v_strType), strResponse)

                        'Set success
                        blnSuccessful = True
                    End If
                Else

                    'Clear response on errors
                    strResponse = ""

                    'Close Web Connections
                    httpResponse.Close()
                    httpResponse = Nothing

                    'Log exit method
                    m_clsMXLogging.UpdateActivityLog(921547, "Exit", 3)

                    Return False
                End If

                'Log exit method
                m_clsMXLogging.UpdateActivityLog(921548, "Exit", 3)

                'Close Web Connections
                httpResponse.Close()
                httpResponse = Nothing

                Return blnSuccessful
            Catch webExcept As WebException

                If webExcept.Response IsNot Nothing Then webExcept.Response.Close()

                'Check if extra retry needed
                If bytConnectionAttemptCounter = m_bytInternetConnectionRetryAttempts Then

                    'Log retry failure
                    m_clsMXLogging.UpdateActivityLog(921549, "Network connection issues. All retries failed. " & webExcept.Message.ToString(), 1, webExcept)

                    'All internet connection attempts exhausted, return start dictation throw event with error.
                    RaiseEvent BatchDictationOnErrorInternal(True, webExcept, m_strJobID)

                    'Log exit method
                    m_clsMXLogging.UpdateActivityLog(921550, "Exit", 3)

                    'Return no success
                    Return False
                Else

                    'Increment connection attempt
                    bytConnectionAttemptCounter += CType(1, Byte)

                    'Wait before retrying
                    Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                    'Log retry attempt
                    m_clsMXLogging.UpdateActivityLog(921551, "Network connection issue. Starting retry attempt " & bytConnectionAttemptCounter & " of " & m_bytInternetConnectionRetryAttempts, 3)
                End If
            Catch ex As Exception

                'Log error
                m_clsMXLogging.UpdateActivityLog(921552, "Error occurred while getting batch dictation transcribed text. " & ex.Message.ToString, 1, ex)

                'Raise event that an error occurred
                RaiseEvent BatchDictationOnErrorInternal(False, ex, m_strJobID)

                'Log exit method
                m_clsMXLogging.UpdateActivityLog(921553, "Exit", 3)

                'Return no success
                Return False
            Finally

                'Clean up objects
                If httpResponse IsNot Nothing Then httpResponse.Close()
                httpResponse = Nothing
                httpRequest = Nothing
            End Try
        End While

        ' Reached only if the loop ends without returning. Each pass either returns or increments
        ' the counter, and the final allowed attempt always returns.
        Return False
    End Function

End Class
