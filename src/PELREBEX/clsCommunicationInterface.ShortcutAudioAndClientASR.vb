' Streams shortcut audio and client-side recognition audio to the Quartz server over HTTP, and
' holds one account call. GetShortcutStreamingAudioLocation asks the server for an audio location
' URL. StreamingShortcutChunkAudio then posts buffered chunks to that URL's /suffix path, so the
' location must exist first. PostClientSideASRRecognition runs the client-side path on a new
' thread: it posts the grammar, gets an audio location, posts the whole recording and then records
' a usage entry. Every request uses the shared user, token, password, server URL, timeout and
' retry settings, and all but EnableAccount stop early while m_blnAccountIssueDetected is set.
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.Threading
Imports System.Net

Partial Public Class clsCommunicationInterface

    '********************************************************************************************
    '*
    '* Class:            clsCommunicationInterface
    '*
    '* Purpose:          Interface class to communicate with the MX Net and Quartz servers
    '*
    '* The following demonstrates the basic MX Net and Quartz sequence of events in order to
    '* recognise shortcuts. The Class Demo Module within the PELREBEX assembly provides an example
    '* of integration. 
    '*
    '* Generally MX will not need to poll or act on the Quartz events as MX is in charge and 
    '* Quartz is a slave. 
    '*
    '* When your application starts - the first thing is LogIn()
    '*      - the LogIn function sets some properties and integrates with Quartz using the
    '*        WebSockets protocol to receive Push events directly from the Quartz server that
    '*        then raise various events, so the MX developer can know when the push events arrive.
    '*      - Properties set of note include ClientSideASR (whether client ASR or Quartz Server)
    '* To inform Quartz of the available shortcuts MX should call:
    '*      - CommandAndControlSetGlobal or CommandAndControlSetActiveWindow
    '*      - this asynchronously sends a grammar to Quartz that includes all the available shortcuts
    '*      - when complete this starts a server side recognition session and raises a push event
    '*        if everything is successful
    '* When the MX codes detects the appropriate key press and starts dictation:
    '*      - StreamingShortcutInitiate manages the grammar floor, the grammar creation and 
    '*        ActivateServerSideGrammar to "recognise" the shortcut, getting a location URL it
    '*        will post the audio to. This URL can be used by the WebSockets subscription to 
    '*        monitor the progress of the recognition directly between Quartz server and MX.
    '* To begin sending audio:
    '*      - GetShortcutStreamingAudioLocation
    '*              (or this already occurred if StreamingShortcutInitiate was called)
    '*      - then StreamingShortcutChunkAudio / StreamingShortcutSuffixFlush / StreamInDictationCache
    '*              (suffixes not applicable to client side ASR)
    '* At any time:
    '*      - CancelRecognitionSession to bail out of anything ongoing and free up resources
    '*
    '********************************************************************************************

#Region "Real Time Shortcut Functions"
    '*******************************************************************************
    'Post some audio to the shortcut audio location - in 1/8 second chunks
    Private Function StreamingShortcutChunkAudio(ByVal v_strShortcutAudioLocation As String) As Boolean

        ' Posts whatever shortcut audio RaldeRen has buffered to the location's /suffix URL.
        ' Returns True when a chunk was posted, or when nothing was ready and the device is still
        ' on. Returns False when the device is off, the account is flagged or the post fails.
        Dim l_objHTTPWebrequest As HttpWebRequest
        Dim l_objHTTPWebresponse As HttpWebResponse = Nothing
        Dim l_bytShortcutDataToSend() As Byte

        m_clsMXLogging.UpdateActivityLog(920996, "Enter", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)

        ' Nothing converted to Boolean is False, so a flagged account returns False without
        ' polling RaldeRen or sending anything. The flag is set by any method here whose request
        ' hits an account issue, and it blocks later calls in this file until it is cleared.
        If m_blnAccountIssueDetected = True Then Return Nothing

        'try to establish network connection and if cannot reestablish within the retry period then quit
        Dim l_bytInternetConnectionRetryAttempts As Byte = 0

        ' The outer Try catches failures outside the HTTP loop, such as in GetShortcutData or the
        ' DeviceAudioState read. Its Finally releases the response on every exit path.
        Try
            m_clsMXLogging.UpdateActivityLog(920997, "Polling for shortcut audio from RaldeRen interface", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)

            ' The chunk is read once, before the retry loop. A retry therefore resends these same
            ' bytes, and audio buffered during the retry pauses waits for the next call.
            l_bytShortcutDataToSend = m_clsRaldeRen.GetShortcutData(m_intRealTimeDictationMinimumChunkSize)
            ' The running total grows by one eighth of the byte count. CInt rounds the quotient,
            ' with halves going to the even number. For example, 1000 bytes adds 125, 1004 bytes
            ' (125.5) adds 126, and an empty chunk adds 0.
            m_intLastShortcutAudioLength += CInt(l_bytShortcutDataToSend.Length / 8)

            ' Nothing to send is not an error here. The result depends only on the device state:
            ' False once RaldeRen reports TURNED_OFF, True otherwise. A True result tells the
            ' caller that more audio may still arrive.
            If l_bytShortcutDataToSend.Length = 0 Then
                If m_clsRaldeRen.DeviceAudioState = RALDEREN.Globals.AudioState.TURNED_OFF Then
                    Return False
                Else
                    Return True
                End If
            End If

            ' The counter starts at 0 and the test is "<=", so the post is tried up to
            ' m_bytInternetConnectionRetryAttempts + 1 times. For example, a setting of 3 gives 4
            ' attempts with 3 pauses between them.
            While l_bytInternetConnectionRetryAttempts <= m_bytInternetConnectionRetryAttempts
                Try
                    ' The location URL from GetShortcutStreamingAudioLocation is the base, and the
                    ' audio goes to its /suffix path. The request object is rebuilt on each
                    ' attempt because an HttpWebRequest can only be sent once.
                    l_objHTTPWebrequest = CType(WebRequest.Create(v_strShortcutAudioLocation & "/suffix"), HttpWebRequest)

                    l_objHTTPWebrequest.Method = "POST"

                    ' A non-empty bearer token wins and is sent as "Bearer user:token". Without a
                    ' token, the code sends Basic credentials built from the ASCII bytes of
                    ' "user:password" in Base64.
                    If m_strBearerToken <> "" Then
                        l_objHTTPWebrequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                    Else
                        l_objHTTPWebrequest.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID + ":" + m_strPassword)))
                    End If

                    l_objHTTPWebrequest.ContentType = "application/octet-stream"
                    l_objHTTPWebrequest.Accept = "text/html, image/gif, image/jpeg, *; q=.2, */*; q=.2"
                    ' The timeout setting is in seconds and HttpWebRequest.Timeout takes
                    ' milliseconds. For example, a setting of 30 becomes 30 times
                    ' iC_MILLISECONDS_PER_SECOND.
                    l_objHTTPWebrequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                    ' ContentLength has to be set before GetRequestStream. The written byte count
                    ' must then match it exactly, or the request fails.
                    l_objHTTPWebrequest.ContentLength = l_bytShortcutDataToSend.Length
                    Dim loStream As Stream = l_objHTTPWebrequest.GetRequestStream()

                    ' The stream is closed in a Finally so the body is completed even if Write
                    ' throws. GetResponse is only called after the close.
                    Try
                        loStream.Write(l_bytShortcutDataToSend, 0, l_bytShortcutDataToSend.Length)
                    Finally
                        loStream.Close()
                    End Try

                    ' Get the response (no response body to return)            

                    m_clsMXLogging.UpdateActivityLog(920998, "Streaming " & l_bytShortcutDataToSend.Length.ToString & " bytes of Shortcut Audio to Server", 2, MXLOGGING.clsLogging.DebugLevels.UIAPI)

                    ' For error status codes, GetResponse throws a WebException instead of
                    ' returning. Those failures reach the WebException handler below.
                    l_objHTTPWebresponse = CType(l_objHTTPWebrequest.GetResponse(), HttpWebResponse)

                    m_clsMXLogging.UpdateActivityLog(920999, "Streaming request response:=" & m_clsUtility.WebResponseStatusCodeToString(l_objHTTPWebresponse.StatusCode), 2, MXLOGGING.clsLogging.DebugLevels.UIAPI)

                    ' Only OK gets a success log line. Any other status that gets this far still
                    ' falls through to True.
                    If l_objHTTPWebresponse.StatusCode = HttpStatusCode.OK Then
                        m_clsMXLogging.UpdateActivityLog(921000, "Shortcut audio chunking post successful", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                    End If

                    ' The response is closed and cleared here, so the Finally does not close it a
                    ' second time.
                    l_objHTTPWebresponse.Close()
                    l_objHTTPWebresponse = Nothing

                    m_clsMXLogging.UpdateActivityLog(921001, "Exit", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)

                    Return True
                Catch l_objException As System.Net.WebException
                    ' Closing the error response frees its connection before the next attempt or
                    ' return.
                    If l_objException.Response IsNot Nothing Then l_objException.Response.Close()
                    ' Authorisation failures are a TLS channel failure or a 401 reply. They are not
                    ' retried: they set the account flag and raise UnauthorizedException. Any other
                    ' failure, including other HTTP errors, takes the retry path.
                    If IsAccountIssue(l_objException) Then
                        m_blnAccountIssueDetected = True
                        RaiseEvent UnauthorizedException()
                        Return False
                    Else
                        ' The check runs before the increment. The final failure therefore returns
                        ' with the counter equal to the setting, and the Byte counter never goes
                        ' past it.
                        If l_bytInternetConnectionRetryAttempts = m_bytInternetConnectionRetryAttempts Then
                            m_clsMXLogging.UpdateActivityLog(921002, "Network connection issues. All retries failed. " & l_objException.Message.ToString, 1, l_objException, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                            ' The first argument is True only on this path, where every network
                            ' attempt failed. The general exception handlers raise the same event
                            ' with False.
                            RaiseEvent ShortcutMatchingOnError(True, l_objException)
                            m_clsMXLogging.UpdateActivityLog(921003, "Exit", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                            Return False
                        Else
                            'retry the connection after pausing
                            l_bytInternetConnectionRetryAttempts += 1I
                            ' Sleep blocks the calling thread. A full failure can hold it for
                            ' about the retry count times this interval, plus each request's
                            ' timeout.
                            System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                            m_clsMXLogging.UpdateActivityLog(921004, "Network connection issue. Starting retry attempt " & l_bytInternetConnectionRetryAttempts & " of " & m_bytInternetConnectionRetryAttempts, 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                        End If
                    End If
                Catch l_objException As System.Exception
                    ' Any exception that is not a WebException ends the call at once, without a
                    ' retry.
                    m_clsMXLogging.UpdateActivityLog(921005, "Error occurred while chunking shortcut audio to server. " & l_objException.Message.ToString, 1, l_objException, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                    RaiseEvent ShortcutMatchingOnError(False, l_objException)
                    m_clsMXLogging.UpdateActivityLog(921006, "Exit", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                    Return False
                End Try
            End While

            Return True
        Catch l_objException As System.Exception
            ' This handler catches failures outside the loop, such as in the RaldeRen calls. It
            ' raises the event with False, the same as the inner general handler.
            m_clsMXLogging.UpdateActivityLog(921007, "Error occurred while chunking shortcut audio to server. " & l_objException.Message.ToString, 1, l_objException, MXLOGGING.clsLogging.DebugLevels.UIAPI)
            RaiseEvent ShortcutMatchingOnError(False, l_objException)
            m_clsMXLogging.UpdateActivityLog(921008, "Exit", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)
            Return False
        Finally
            ' This Finally covers paths that leave a response open, such as a throw after
            ' GetResponse succeeded but before the explicit Close.
            If l_objHTTPWebresponse IsNot Nothing Then l_objHTTPWebresponse.Close()
            l_objHTTPWebresponse = Nothing
            l_objHTTPWebrequest = Nothing
        End Try
    End Function
    '*********************************************************************
    'Grabbing the location of the shortcut audio
    Private Function GetShortcutStreamingAudioLocation(Optional ByVal v_blnClientSideASR As Boolean = False) As String
        ' Asks the server for a new audio location URL. The POST has no body; the URL comes back
        ' in the reply's Location header. The result is "" on any failure, on the last retry, or
        ' while the account flag is set. The audio format headers depend on v_blnClientSideASR.
        Dim l_objHTTPWebrequest As HttpWebRequest
        Dim l_objHTTPWebresponse As HttpWebResponse = Nothing
        Dim l_strShortcutStreamingAudioLocation As String = ""

        m_clsMXLogging.UpdateActivityLog(921009, "Enter", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)

        If m_blnAccountIssueDetected = True Then Return ""

        'try to establish network connection and if cannot reestablish within the retry period then quit
        Dim l_bytInternetConnectionRetryAttempts As Byte = 0

        ' This retry loop follows the same counting as the chunk loop: up to the retry setting + 1
        ' attempts, with a pause between them.
        While l_bytInternetConnectionRetryAttempts <= m_bytInternetConnectionRetryAttempts
            Try
                l_objHTTPWebrequest = CType(WebRequest.Create(m_strServerURL & "/SCFileserver/audio/packageFromRawBytes"), HttpWebRequest)
                l_objHTTPWebrequest.Method = "POST"

                If m_strBearerToken <> "" Then
                    l_objHTTPWebrequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    l_objHTTPWebrequest.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID + ":" + m_strPassword)))
                End If

                ' Only headers are sent here. The content type and the X-Audio headers describe
                ' how the server should read audio later posted to the returned location.
                l_objHTTPWebrequest.ContentType = "application/x-gzip"
                l_objHTTPWebrequest.Accept = "text/html, image/gif, image/jpeg, *; q=.2, */*; q=.2"
                l_objHTTPWebrequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

                'set API audio properties so server can interpret the content - Quartz 3.5 and Quartz 4.0
                If v_blnClientSideASR = False Then 'MU-LAW
                    ' The server-side path declares 8-bit mu-law, mono, 8000 samples per second,
                    ' little-endian. A frame is one sample of one byte.
                    l_objHTTPWebrequest.Headers.Add("X-Audio-Encoding", "ULAW")
                    l_objHTTPWebrequest.Headers.Add("X-Audio-Sample-Rate", "8000.0")
                    l_objHTTPWebrequest.Headers.Add("X-Audio-Sample-Size", "8")
                    l_objHTTPWebrequest.Headers.Add("X-Audio-Channels", "1")
                    l_objHTTPWebrequest.Headers.Add("X-Audio-Frame-Size", "1")
                    l_objHTTPWebrequest.Headers.Add("X-Audio-Frame-Rate", "8000.0")
                    l_objHTTPWebrequest.Headers.Add("X-Audio-Big-Endian", "false")
                Else 'Quartz 4.0 client side ASR
                    ' The client-side ASR path declares 16-bit PCM, mono, 16000 samples per
                    ' second, little-endian. A frame is one sample of two bytes.
                    l_objHTTPWebrequest.Headers.Add("X-Audio-Encoding", "PCM")
                    l_objHTTPWebrequest.Headers.Add("X-Audio-Sample-Rate", "16000.0")
                    l_objHTTPWebrequest.Headers.Add("X-Audio-Sample-Size", "16")
                    l_objHTTPWebrequest.Headers.Add("X-Audio-Channels", "1")
                    l_objHTTPWebrequest.Headers.Add("X-Audio-Frame-Size", "2")
                    l_objHTTPWebrequest.Headers.Add("X-Audio-Frame-Rate", "16000.0")
                    l_objHTTPWebrequest.Headers.Add("X-Audio-Big-Endian", "false")
                End If

                m_clsMXLogging.UpdateActivityLog(921010, "Shortcut Audio Location Requested from Server", 2, MXLOGGING.clsLogging.DebugLevels.UIAPI)

                l_objHTTPWebresponse = CType(l_objHTTPWebrequest.GetResponse(), HttpWebResponse)

                m_clsMXLogging.UpdateActivityLog(921011, "Shortcut Audio Location Response Received from Server:=" & m_clsUtility.WebResponseStatusCodeToString(l_objHTTPWebresponse.StatusCode), 2, MXLOGGING.clsLogging.DebugLevels.UIAPI)

                ' Both Created and OK count as success. The Or here evaluates both comparisons,
                ' which has no side effects.
                If l_objHTTPWebresponse.StatusCode = HttpStatusCode.Created Or l_objHTTPWebresponse.StatusCode = HttpStatusCode.OK Then
                    ' If the reply has no Location header, Get returns Nothing, and that Nothing
                    ' is what the method returns.
                    l_strShortcutStreamingAudioLocation = l_objHTTPWebresponse.Headers.Get("location")
                    m_clsMXLogging.UpdateActivityLog(921012, "Shortcut audio chunking URL:=" & l_strShortcutStreamingAudioLocation, 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                Else 'log the error - close the connection and return to the caller
                    ' This branch only sees statuses that GetResponse did not turn into an
                    ' exception, such as other 2xx or 3xx codes. The method gives up without
                    ' retrying.
                    l_objHTTPWebresponse.Close()
                    l_objHTTPWebresponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(921013, "Exit", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                    Return ""
                End If

                m_clsMXLogging.UpdateActivityLog(921014, "Exit", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                l_objHTTPWebresponse.Close()
                l_objHTTPWebresponse = Nothing
                Return l_strShortcutStreamingAudioLocation

            Catch l_objException As System.Net.WebException
                If l_objException.Response IsNot Nothing Then l_objException.Response.Close()
                ' On an account issue the flag is set before the event is raised. That stops the
                ' other methods here from sending further requests.
                If IsAccountIssue(l_objException) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return ""
                Else
                    ' The final failure returns "" silently. Unlike the chunk method, no
                    ' ShortcutMatchingOnError event is raised here.
                    If l_bytInternetConnectionRetryAttempts = m_bytInternetConnectionRetryAttempts Then
                        m_clsMXLogging.UpdateActivityLog(921015, "Network connection issues. All retries failed. " & l_objException.Message.ToString, 1, l_objException, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                        m_clsMXLogging.UpdateActivityLog(921016, "Exit", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                        Return ""
                    Else
                        'retry the connection after pausing
                        l_bytInternetConnectionRetryAttempts += 1I
                        System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                        m_clsMXLogging.UpdateActivityLog(921017, "Network connection issue. Starting retry attempt " & l_bytInternetConnectionRetryAttempts & " of " & m_bytInternetConnectionRetryAttempts, 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                    End If
                End If
            Catch l_objException As System.Exception
                ' Non-network exceptions return "" at once, without a retry.
                m_clsMXLogging.UpdateActivityLog(921018, "Error occurred while getting shortcut audio chunking location. " & l_objException.Message.ToString, 1, l_objException, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                m_clsMXLogging.UpdateActivityLog(921019, "Exit", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                Return ""
            Finally
                ' The Finally sits inside the loop, so it runs after every attempt, including the
                ' ones that go on to retry.
                If l_objHTTPWebresponse IsNot Nothing Then l_objHTTPWebresponse.Close()
                l_objHTTPWebresponse = Nothing
                l_objHTTPWebrequest = Nothing
            End Try
        End While
        Return ""
    End Function
#End Region
#Region "Client Side ASR"
    '****************************************************************************************************************************************
    '
    'Post some audio to the quartz server

    Public Function PostClientSideASRRecognition(ByVal v_bytAudio() As Byte, _
                                                 ByVal v_strGrammar As String, _
                                                 ByVal v_strMatch As String, _
                                                 ByVal v_shtKeywordAudioLength As Short) As Boolean
        ' Returns as soon as the worker thread has started. True does not mean the audio was
        ' accepted; the worker's result is thrown away.
        m_clsMXLogging.UpdateActivityLog(922421, "Enter", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)

        Try
            'Run ASR grammar activation in new thread.
            Dim thrPostClientSideASRRecognition As New Thread(Sub()
                                                     ' The lambda captures the four arguments. The worker
                                                     ' therefore uses the same byte array the caller
                                                     ' passed in.
                                                     PostClientSideASRRecognitionThreaded(v_bytAudio, v_strGrammar, v_strMatch, v_shtKeywordAudioLength)
                                                 End Sub)
            ' A Thread created this way is a foreground thread. A pending upload, including its
            ' retry pauses, keeps the process alive until it ends.
            thrPostClientSideASRRecognition.Start()
            m_clsMXLogging.UpdateActivityLog(922422, "Exit", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)
            PostClientSideASRRecognition = True
        Catch ex As Exception
            ' Only a failure to create or start the thread is reported here. Failures inside the
            ' worker show up only in its own logging and events.
            m_clsMXLogging.UpdateActivityLog(922423, "Error occurred while starting authenticate thread. " & ex.Message.ToString, 1, ex, MXLOGGING.clsLogging.DebugLevels.UIAPI)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the whole client-side recognition sequence in order: post the grammar, get a client-ASR
    ''' audio location, post the full recording to its /suffix path, then record shortcut usage. The
    ''' usage record holds both the grammar and audio locations. The audio post is retried; the two
    ''' earlier calls use their own retry logic.
    ''' </summary>
    Public Function PostClientSideASRRecognitionThreaded(ByVal v_bytAudio() As Byte, _
                                                          ByVal v_strGrammar As String, _
                                                          ByVal v_strMatch As String, _
                                                          ByVal v_shtKeywordAudioLength As Short) As Boolean
        Dim v_HTTPWebresponse As HttpWebResponse = Nothing
        Dim v_HTTPWebrequest As HttpWebRequest

        m_clsMXLogging.UpdateActivityLog(921283, "Enter", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)

        ' As in the chunk method, Nothing here becomes False for a flagged account. In that case
        ' the grammar and location calls are never made.
        If m_blnAccountIssueDetected = True Then Return Nothing

        'Start the grammar activation
        Dim l_strGrammarActivationLocation As String = PostClientSideASRGrammar(v_strGrammar)
        'Grab the audio upload location
        Dim l_strAudioUploadLocation As String = GetShortcutStreamingAudioLocation(True)

        ' Neither earlier result is checked. An empty grammar location is still passed on to
        ' PostShortcutUsage.
        Try
            Dim l_bytInternetConnectionRetryAttempts As Byte = 0
            While l_bytInternetConnectionRetryAttempts <= m_bytInternetConnectionRetryAttempts
                Try
                    ' If the location came back empty, the address is just "/suffix".
                    ' WebRequest.Create then throws a non-WebException, and the general handler
                    ' returns False without any upload.
                    v_HTTPWebrequest = CType(WebRequest.Create(l_strAudioUploadLocation & "/suffix"), HttpWebRequest)
                    v_HTTPWebrequest.Method = "POST"

                    If m_strBearerToken <> "" Then
                        v_HTTPWebrequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                    Else
                        v_HTTPWebrequest.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID + ":" + m_strPassword)))
                    End If

                    v_HTTPWebrequest.ContentType = "application/octet-stream"
                    v_HTTPWebrequest.Accept = "text/html, image/gif, image/jpeg, *; q=.2, */*; q=.2"
                    v_HTTPWebrequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                    ' The whole recording is sent in one request. ContentLength is its full size
                    ' in bytes.
                    v_HTTPWebrequest.ContentLength = v_bytAudio.Length
                    Dim loStream As Stream = v_HTTPWebrequest.GetRequestStream
                    Try
                        loStream.Write(v_bytAudio, 0, v_bytAudio.Length)
                    Finally
                        loStream.Close()
                    End Try

                    m_clsMXLogging.UpdateActivityLog(921284, "Posting " & v_bytAudio.Length.ToString & " bytes of client side ASR Shortcut Audio to Server", 2, MXLOGGING.clsLogging.DebugLevels.UIAPI)

                    v_HTTPWebresponse = CType(v_HTTPWebrequest.GetResponse(), HttpWebResponse)

                    m_clsMXLogging.UpdateActivityLog(921285, "Posting request response:=" & m_clsUtility.WebResponseStatusCodeToString(v_HTTPWebresponse.StatusCode), 2, MXLOGGING.clsLogging.DebugLevels.UIAPI)

                    If v_HTTPWebresponse.StatusCode = HttpStatusCode.OK Then
                        m_clsMXLogging.UpdateActivityLog(921286, "Client side ASR shortcut audio post successful", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                    End If

                    v_HTTPWebresponse.Close()
                    v_HTTPWebresponse = Nothing

                    ' Usage is recorded only after the audio post returned without throwing. The
                    ' match text "<no_match>" is logged as a CLIENT recognition with zero IDs and
                    ' "nomatch" as the spoken text.
                    If v_strMatch = "<no_match>" Then
                        PostShortcutUsage(ShortcutRecognitionType.CLIENT, GenerateBase64UUID(), 0, 0, "nomatch", l_strAudioUploadLocation, l_strGrammarActivationLocation, 0)
                    Else
                        ' The spoken form is mapped to a shortcut ID. When the lookup returns "",
                        ' the ID is sent as "0".
                        Dim l_strShortcutID As String = m_clsShortcutsAndFolders.GetShortcutIDFromSpokenForm(v_strMatch)

                        If l_strShortcutID = "" Then l_strShortcutID = "0"
                        ' A positive keyword audio length marks a hands-free recognition and is
                        ' passed along. Otherwise the result is recorded as CLIENT with a length
                        ' of 0.
                        If v_shtKeywordAudioLength > 0 Then
                            PostShortcutUsage(ShortcutRecognitionType.HANDS_FREE, GenerateBase64UUID(), l_strShortcutID, l_strShortcutID, v_strMatch, l_strAudioUploadLocation, l_strGrammarActivationLocation, v_shtKeywordAudioLength)
                        Else
                            PostShortcutUsage(ShortcutRecognitionType.CLIENT, GenerateBase64UUID(), l_strShortcutID, l_strShortcutID, v_strMatch, l_strAudioUploadLocation, l_strGrammarActivationLocation, 0)
                        End If
                    End If

                    m_clsMXLogging.UpdateActivityLog(921287, "Exit", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)

                    ' A WebException escaping PostShortcutUsage would land in the handler below.
                    ' That handler can post the same audio again.
                    Return True

                Catch l_objException As System.Net.WebException
                    If l_objException.Response IsNot Nothing Then l_objException.Response.Close()
                    ' The audio post uses the same account-flag and retry handling as the other
                    ' requests. The only difference is that no error event is raised when all
                    ' retries fail.
                    If IsAccountIssue(l_objException) Then
                        m_blnAccountIssueDetected = True
                        RaiseEvent UnauthorizedException()
                        Return False
                    Else
                        If l_bytInternetConnectionRetryAttempts = m_bytInternetConnectionRetryAttempts Then
                            m_clsMXLogging.UpdateActivityLog(921288, "Network connection issues. All retries failed. " & l_objException.Message.ToString, 1, l_objException, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                            m_clsMXLogging.UpdateActivityLog(921289, "Exit", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                            Return False
                        Else
                            l_bytInternetConnectionRetryAttempts += 1I
                            System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                            m_clsMXLogging.UpdateActivityLog(921290, "Network connection issue. Starting retry attempt " & l_bytInternetConnectionRetryAttempts & " of " & m_bytInternetConnectionRetryAttempts, 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                        End If
                    End If
                Catch l_objException As System.Exception
                    m_clsMXLogging.UpdateActivityLog(921291, "Error occurred while posting client side ASR shortcut audio to server. " & l_objException.Message.ToString, 1, l_objException, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                    m_clsMXLogging.UpdateActivityLog(921292, "Exit", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                    Return False
                End Try
            End While
            Return True
        Catch l_objException As System.Exception
            m_clsMXLogging.UpdateActivityLog(921293, "Error occurred while posting client side ASR shortcut audio to server. " & l_objException.Message.ToString, 1, l_objException, MXLOGGING.clsLogging.DebugLevels.UIAPI)
            m_clsMXLogging.UpdateActivityLog(921294, "Exit", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)
            Return False
        Finally
            ' The Finally lives in the outer Try, so it runs once when the method exits, not after
            ' each attempt.
            If v_HTTPWebresponse IsNot Nothing Then v_HTTPWebresponse.Close()
            v_HTTPWebresponse = Nothing
            v_HTTPWebrequest = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Posts the grammar text to /SCFileserver/text and returns the Location header of the stored
    ''' grammar. It returns "" on any failure, on a non-Created status, on the last retry, or while
    ''' the account flag is set.
    ''' </summary>
    Private Function PostClientSideASRGrammar(ByVal v_strGrammar As String) As String
        Dim l_objHTTPWebrequest As HttpWebRequest
        Dim l_objHTTPWebresponse As HttpWebResponse = Nothing
        Dim l_strGrammarLocation As String = ""

        m_clsMXLogging.UpdateActivityLog(921295, "Enter", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)

        If m_blnAccountIssueDetected = True Then Return ""

        Dim l_bytInternetConnectionRetryAttempts As Byte = 0

        While l_bytInternetConnectionRetryAttempts <= m_bytInternetConnectionRetryAttempts
            Try
                l_objHTTPWebrequest = CType(WebRequest.Create(m_strServerURL & "/SCFileserver/text"), HttpWebRequest)
                l_objHTTPWebrequest.Method = "POST"

                If m_strBearerToken <> "" Then
                    l_objHTTPWebrequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    l_objHTTPWebrequest.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID + ":" + m_strPassword)))
                End If

                ' The grammar is sent as UTF-8, so characters outside ASCII come through
                ' unchanged. ContentLength is not set, so HttpWebRequest works out the body length
                ' itself.
                l_objHTTPWebrequest.ContentType = "text/plain"
                l_objHTTPWebrequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                Dim l_bytGrammar() As Byte = System.Text.Encoding.UTF8.GetBytes(v_strGrammar)
                Dim l_objStream As Stream = l_objHTTPWebrequest.GetRequestStream
                Try
                    l_objStream.Write(l_bytGrammar, 0, l_bytGrammar.Length)
                Finally
                    l_objStream.Close()
                End Try

                m_clsMXLogging.UpdateActivityLog(921296, "Client Side ASR Shortcut Command Grammar Sent to Server", 2, MXLOGGING.clsLogging.DebugLevels.UIAPI)

                l_objHTTPWebresponse = CType(l_objHTTPWebrequest.GetResponse(), HttpWebResponse)

                m_clsMXLogging.UpdateActivityLog(921297, "Client Side ASR Shortcut Command Grammar Response from Server:=" & m_clsUtility.WebResponseStatusCodeToString(l_objHTTPWebresponse.StatusCode), 2, MXLOGGING.clsLogging.DebugLevels.UIAPI)

                ' Only Created is accepted here, unlike the audio location call, which also takes
                ' OK. An OK reply returns "" without a retry.
                If l_objHTTPWebresponse.StatusCode = HttpStatusCode.Created Then
                    l_strGrammarLocation = l_objHTTPWebresponse.Headers.Get("location")
                    l_objStream = Nothing
                    l_bytGrammar = Nothing
                    l_objHTTPWebresponse.Close()
                    l_objHTTPWebresponse = Nothing
                Else
                    l_objHTTPWebresponse.Close()
                    l_objHTTPWebresponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(921298, "Exit", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                    Return ""
                End If

                ' The grammar URL is logged at level 4, one level more detailed than the Enter and
                ' Exit entries.
                m_clsMXLogging.UpdateActivityLog(921299, "Client Side ASR Select And Say Grammar URL: " & l_strGrammarLocation, 4, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                m_clsMXLogging.UpdateActivityLog(921300, "Exit", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)

                Return l_strGrammarLocation

            Catch l_objException As System.Net.WebException
                If l_objException.Response IsNot Nothing Then l_objException.Response.Close()
                ' Account issues set the shared flag and raise UnauthorizedException. Other
                ' network failures retry with the usual count and pause.
                If IsAccountIssue(l_objException) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return ""
                Else
                    If l_bytInternetConnectionRetryAttempts = m_bytInternetConnectionRetryAttempts Then
                        m_clsMXLogging.UpdateActivityLog(921301, "Network connection issues. All retries failed. " & l_objException.Message.ToString, 1, l_objException, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                        m_clsMXLogging.UpdateActivityLog(921302, "Exit", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                        Return ""
                    Else
                        'retry the connection after pausing
                        l_bytInternetConnectionRetryAttempts += 1I
                        System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                        m_clsMXLogging.UpdateActivityLog(921303, "Network connection issue. Starting retry attempt " & l_bytInternetConnectionRetryAttempts & " of " & m_bytInternetConnectionRetryAttempts, 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                    End If
                End If
            Catch l_objException As System.Exception
                ' Non-network exceptions return "" at once. As with the location call, no error
                ' event is raised.
                m_clsMXLogging.UpdateActivityLog(921304, "Error occurred while saving client side ASR select and say grammar. " & l_objException.Message.ToString, 1, l_objException, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                m_clsMXLogging.UpdateActivityLog(921305, "Exit", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)
                Return ""
            Finally
                ' This Finally runs after every attempt, because it sits inside the loop.
                If l_objHTTPWebresponse IsNot Nothing Then l_objHTTPWebresponse.Close()
                l_objHTTPWebresponse = Nothing
                l_objHTTPWebrequest = Nothing
            End Try
        End While

        Return ""

    End Function

#End Region

#Region "Account Management"
    '** Future Functionality ***************************************

    Public Function EnableAccount(ByVal v_strUserName As String) As Boolean

        ' Asks the account service to enable the named account by posting the form "enabled=true".
        ' It returns True only for an OK reply. There is no retry, no account-flag check and no
        ' event; failures are only logged.
        m_clsMXLogging.UpdateActivityLog(922426, "Enter", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)

        Dim l_colParameters As New Dictionary(Of String, String)
        Dim l_objHTTPWebresponse As HttpWebResponse = Nothing
        Dim l_objHTTPWebrequest As HttpWebRequest

        ' Assigning to the function name sets the default result. Every handler below leaves it
        ' False.
        EnableAccount = False

        Try
            ' The user name is escaped as one path segment, so a name like "a b/c" becomes
            ' "a%20b%2Fc" and cannot change the path.
            l_objHTTPWebrequest = CType(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & Uri.EscapeDataString(v_strUserName) & "/enabled"), HttpWebRequest)
            l_objHTTPWebrequest.Method = "POST"

            'basic authentication for overip
            l_objHTTPWebrequest.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes("adminusername:adminpassword")))

            l_objHTTPWebrequest.ContentType = "application/x-www-form-urlencoded"
            l_objHTTPWebrequest.Accept = "text/plain"
            l_objHTTPWebrequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

            ' The dictionary is turned into the request body through
            ' m_clsUtility.ToXwwwFromUrlEncoded, and its ASCII bytes are written to the stream.
            l_colParameters = New Dictionary(Of String, String)
            l_colParameters.Add("enabled", "true")

            'send the request
            Dim bytParameters() As Byte = System.Text.Encoding.ASCII.GetBytes(m_clsUtility.ToXwwwFromUrlEncoded(l_colParameters))
            Dim loStream As Stream = l_objHTTPWebrequest.GetRequestStream
            Try
                loStream.Write(bytParameters, 0, bytParameters.Length)
            Finally
                loStream.Close()
            End Try

            m_clsMXLogging.UpdateActivityLog(922427, "Enable account call", 2, MXLOGGING.clsLogging.DebugLevels.UIAPI)

            l_objHTTPWebresponse = CType(l_objHTTPWebrequest.GetResponse(), HttpWebResponse)

            m_clsMXLogging.UpdateActivityLog(922428, "Enable account call complete. Response from Server:=" & m_clsUtility.WebResponseStatusCodeToString(l_objHTTPWebresponse.StatusCode), 2, MXLOGGING.clsLogging.DebugLevels.UIAPI)

            ' Any other status that GetResponse returns without throwing leaves the result False.
            If l_objHTTPWebresponse.StatusCode = HttpStatusCode.OK Then
                EnableAccount = True
            End If
            loStream = Nothing
            bytParameters = Nothing
            l_objHTTPWebresponse.Close()

        Catch l_objException As System.Net.WebException
            ' Unlike the methods above, an account issue here does not set
            ' m_blnAccountIssueDetected, and the request is not retried.
            If l_objException.Response IsNot Nothing Then l_objException.Response.Close()
            m_clsMXLogging.UpdateActivityLog(922429, "Error occurred checking the account. " & l_objException.Message.ToString, 1, l_objException, MXLOGGING.clsLogging.DebugLevels.UIAPI)
        Catch l_objException As Exception
            m_clsMXLogging.UpdateActivityLog(922430, "Error occurred checking the account. " & l_objException.Message.ToString, 1, l_objException, MXLOGGING.clsLogging.DebugLevels.UIAPI)
        Finally
            If l_objHTTPWebresponse IsNot Nothing Then l_objHTTPWebresponse.Close()
            l_objHTTPWebresponse = Nothing
            l_objHTTPWebrequest = Nothing
        End Try

        ' This line is after the Try block, so every path logs Exit, including the ones that ended
        ' in an exception.
        m_clsMXLogging.UpdateActivityLog(921305, "Exit", 3, MXLOGGING.clsLogging.DebugLevels.UIAPI)

    End Function
#End Region


End Class
