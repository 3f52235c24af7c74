' Takes one block of captured audio at a time from the device interface and sends it by HTTP POST
' to the streaming dictation endpoint of whichever of the two dictation instances is active and
' main. The shared flag m_blnAudioChunkingThreadExecuting is set on entry and cleared before every
' return, so other code can tell whether a send is under way. When the device returns no bytes and
' audio has stopped, the main instance is marked finished instead of posting. Network failures are
' retried a set number of times with a pause between tries, while account failures stop at once
' and set a flag that blocks later sends.
Option Strict On
Option Explicit On
Imports System.Net
Imports System.IO
Imports System.Text
Imports MXLOGGING
Imports System.Threading
Imports RALDEREN
Imports Newtonsoft.Json
Imports WebSocket4Net
Imports System.Timers

Partial Public Class clsCommunicationInterface

    'member variables

    'Events

    Private Function RealTimeDictationChunkAudio() As Boolean
        'This will chunk audio and post it to the real time dictation streaming API
        m_blnAudioChunkingThreadExecuting = True
        m_clsMXLogging.UpdateActivityLog(920248, "Enter", 3)
        Dim l_objWebResponse As HttpWebResponse = Nothing
        Dim l_objWebRequest As HttpWebRequest = Nothing
        ' Counts failed POST tries for this one chunk; the loop allows
        ' m_bytInternetConnectionRetryAttempts plus one tries in all, so a setting of 2 gives
        ' tries with the counter at 0, 1 and 2.
        Dim l_bytRetryAttempts As Byte = 0

        ' This outer Try catches anything the inner handler does not, such as a failure in GetData
        ' or in reading instance properties, and reports it as a general error.
        Try
            'If the Instance One or Two is ready for chunking AND not yet called FinishedChunking, then we'll poll for audio and post it

            If m_clsRealTimeDictationInstanceOne.ReadyForChunking = False And m_clsRealTimeDictationInstanceTwo.ReadyForChunking = False Then
                'Nothing is ready to chunk. We shouldn't get here due to checks earlier in the workflow...but just in case
                m_clsMXLogging.UpdateActivityLog(920400, "No instance ready for chunking, exiting function.", 3)
                m_clsMXLogging.UpdateActivityLog(920408, "Exit", 3)
                m_blnAudioChunkingThreadExecuting = False
                Return True
            Else
                'Poll for audio - Blocking call
                m_clsMXLogging.UpdateActivityLog(920401, "Polling for audio from RaldeRen interface", 3)

                ' An empty array is handled below as the no-audio case; a Nothing result would
                ' fail on Length and land in the outer Catch.
                Dim l_bytAudioChunk() As Byte = m_clsRaldeRen.GetData(m_intRealTimeDictationMinimumChunkSize)

                ' No POST is made on this path, and the method ends with Return True at the bottom
                ' whether or not audio has stopped.
                If l_bytAudioChunk.Length = 0 Then

                    If m_clsRaldeRen.DeviceAudioState = (RALDEREN.Globals.AudioState.Stopped) Then
                        ' ChunkingDone goes True only here, when audio has stopped, and back to
                        ' False as soon as any bytes arrive.
                        m_clsRaldeRen.ChunkingDone = True
                        m_clsMXLogging.UpdateActivityLog(921143, "No audio bytes returned, Audio is in Stopped State", 5)

                        ' Instance one is checked first, so if both instances qualify only
                        ' instance one is marked finished on this call; the FinishedChunkingAudio
                        ' test keeps an instance from being finished twice.
                        If m_clsRealTimeDictationInstanceOne.InstanceActive = True And m_clsRealTimeDictationInstanceOne.IsMain = True And m_clsRealTimeDictationInstanceOne.FinishedChunkingAudio = False Then
                            m_clsMXLogging.UpdateActivityLog(920402, "Audio chunking finished for instance one", 3)
                            m_clsRealTimeDictationInstanceOne.FinishedChunkingAudio = True
                            m_clsRealTimeDictationInstanceOne.MarkChunkingDone()
                            m_clsRealTimeDictationInstanceOne.FinishedChunkingAudioClear = True
                            ' Clearing ReadyForChunking means that once neither instance is ready,
                            ' later calls leave at the first check without polling.
                            m_clsRealTimeDictationInstanceOne.ReadyForChunking = False
                        ElseIf m_clsRealTimeDictationInstanceTwo.InstanceActive = True And m_clsRealTimeDictationInstanceTwo.IsMain = True And m_clsRealTimeDictationInstanceTwo.FinishedChunkingAudio = False Then
                            m_clsMXLogging.UpdateActivityLog(920403, "Audio chunking finished for instance two", 3)
                            m_clsRealTimeDictationInstanceTwo.FinishedChunkingAudio = True
                            m_clsRealTimeDictationInstanceTwo.MarkChunkingDone()
                            m_clsRealTimeDictationInstanceTwo.FinishedChunkingAudioClear = True
                            m_clsRealTimeDictationInstanceTwo.ReadyForChunking = False
                        End If
                    Else
                        ' Audio is still running but nothing was returned, so this call posts
                        ' nothing and reports success.
                        m_clsMXLogging.UpdateActivityLog(921144, "No audio bytes returned, but not in stopped state", 5)
                    End If
                Else
                    m_clsRaldeRen.ChunkingDone = False
                    'Audio was returned, chunk to server
                    'Retry loop here
                    While l_bytRetryAttempts <= m_bytInternetConnectionRetryAttempts
                        Try

                            ' Checked at the top of every try, so an account failure seen earlier,
                            ' here or in another call, stops posting before any request is built.
                            If m_blnAccountIssueDetected = True Then
                                m_blnAudioChunkingThreadExecuting = False
                                Return False
                            End If

                            'RealTimeDictationLocation URL property should be set already. We'll just make sure that it's not an empty string
                            'ex. URL "https://trans.nvoq.com/dictation/realtime/19849182?filetype=pcm&mode=dictation&language=en-US"
                            'For each chunk, we will need to add "/audio" to the end of the URL before executing a POST
                            'So the final URL will look like: "https://trans.nvoq.com/dictation/realtime/19849182/audio?filetype=pcm&mode=dictation&language=en-US"

                            Dim l_strAudioLocationURL As String = ""

                            ' The target is picked again on each try; if neither instance is
                            ' active and main, the URL stays empty, Create throws, and the general
                            ' Catch below reports it without a retry.
                            If m_clsRealTimeDictationInstanceOne.InstanceActive = True And m_clsRealTimeDictationInstanceOne.IsMain = True Then
                                l_strAudioLocationURL = m_clsRealTimeDictationInstanceOne.RealTimeDictationLocation & "/audio"
                                m_clsMXLogging.UpdateActivityLog(920201, "Instance One Audio Dictation Location URL: " & m_clsRealTimeDictationInstanceOne.RealTimeDictationLocation, 4)
                            ElseIf m_clsRealTimeDictationInstanceTwo.InstanceActive = True And m_clsRealTimeDictationInstanceTwo.IsMain = True Then
                                l_strAudioLocationURL = m_clsRealTimeDictationInstanceTwo.RealTimeDictationLocation & "/audio"
                                m_clsMXLogging.UpdateActivityLog(920202, "Instance Two Audio Dictation Location URL: " & m_clsRealTimeDictationInstanceTwo.RealTimeDictationLocation, 4)
                            End If

                            l_objWebRequest = CType(HttpWebRequest.Create(l_strAudioLocationURL), HttpWebRequest)
                            l_objWebRequest.Method = "POST"

                            'Add authorization header
                            If m_strBearerToken <> "" Then
                                ' The bearer form sends user ID and token joined by a colon; the
                                ' basic form sends Base64 of ASCII "user:password", so user "a"
                                ' and password "b" give "Basic YTpi".
                                l_objWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                            Else
                                'Bearer token not provided, use Basic Auth
                                l_objWebRequest.Headers.Add("Authorization", "Basic " & System.Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                            End If

                            l_objWebRequest.ContentType = "application/octet-stream"
                            ' The configured seconds are turned into the milliseconds
                            ' HttpWebRequest expects.
                            l_objWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

                            ' ContentLength must be set before GetRequestStream and must equal the
                            ' bytes written, or the request fails.
                            l_objWebRequest.ContentLength = l_bytAudioChunk.Length

                            Dim l_strmRequestStream As Stream = l_objWebRequest.GetRequestStream()

                            Try
                                l_strmRequestStream.Write(l_bytAudioChunk, 0, l_bytAudioChunk.Length)
                            Finally
                                ' The stream is closed even if Write throws, since the request
                                ' body has to be finished before GetResponse can be called.
                                l_strmRequestStream.Close()
                            End Try

                            m_clsMXLogging.UpdateActivityLog(920404, "Executing POST for real time dictation audio chunk to nVoq", 3)

                            ' GetResponse throws a WebException for error statuses, which is how
                            ' failed HTTP replies reach the retry Catch.
                            l_objWebResponse = CType(l_objWebRequest.GetResponse, HttpWebResponse)

                            m_clsMXLogging.UpdateActivityLog(920405, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(l_objWebResponse.StatusCode), 3)

                            ' Only 204 is logged as success, but any status that does not throw
                            ' still returns True below.
                            If l_objWebResponse.StatusCode = HttpStatusCode.NoContent Then
                                m_clsMXLogging.UpdateActivityLog(920406, "Audio chunking post successful", 3)
                            End If

                            l_objWebResponse.Close()
                            ' Set to Nothing so the Finally block does not close it a second time.
                            l_objWebResponse = Nothing

                            m_clsMXLogging.UpdateActivityLog(920407, "Exit", 3)
                            m_blnAudioChunkingThreadExecuting = False
                            Return True

                        Catch l_exWebException As System.Net.WebException

                            ' The error reply is closed so its connection is released before a
                            ' retry.
                            If l_exWebException.Response IsNot Nothing Then l_exWebException.Response.Close()

                            ' A TLS channel failure or a 401 reply is treated as an account
                            ' problem and is never retried.
                            If IsAccountIssue(l_exWebException) Then
                                ' Nothing in this method clears this flag, so every later call
                                ' that reaches the retry loop returns False before posting.
                                m_blnAccountIssueDetected = True
                                RaiseEvent UnauthorizedException()
                                m_blnAudioChunkingThreadExecuting = False
                                Return False
                            End If

                            ' The counter reaches the limit only on the last allowed try; with a
                            ' limit of 2, failures at 0 and 1 sleep and retry, and a failure at 2
                            ' ends here.
                            If l_bytRetryAttempts = m_bytInternetConnectionRetryAttempts Then
                                'All retry attempts have failed
                                m_clsMXLogging.UpdateActivityLog(920249, "Network connection issues. All retries failed. " & l_exWebException.Message.ToString, 1, l_exWebException, 4)
                                ' Network exhaustion passes True as the first argument, while the
                                ' other error paths in this method pass False.
                                RaiseEvent RealTimeDictationOnError(True, l_exWebException, False)
                                m_clsMXLogging.UpdateActivityLog(920250, "Exit", 3)
                                m_blnAudioChunkingThreadExecuting = False
                                Return False
                            Else
                                'Will retry
                                l_bytRetryAttempts += CByte(1)
                                ' The pause blocks this thread, so each retry adds the full
                                ' interval to the time the chunk takes to send.
                                Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                                m_clsMXLogging.UpdateActivityLog(920251, "Network connection issue. Starting retry attempt " & l_bytRetryAttempts & " of " & m_bytInternetConnectionRetryAttempts, 3)

                            End If

                        Catch l_ex As Exception
                            ' Any failure that is not a WebException ends the send at once with no
                            ' retry.
                            m_clsMXLogging.UpdateActivityLog(920252, "Error occurred while chunking audio to server. " & l_ex.Message.ToString, 1, l_ex, 4)
                            RaiseEvent RealTimeDictationOnError(False, l_ex, False)
                            m_clsMXLogging.UpdateActivityLog(920253, "Exit", 3)
                            m_blnAudioChunkingThreadExecuting = False
                            Return False
                        End Try
                    End While
                End If
            End If

            m_blnAudioChunkingThreadExecuting = False
            Return True
        Catch exchunkaudio As Exception
            m_clsMXLogging.UpdateActivityLog(920254, "Error occurred while chunking audio to server. " & exchunkaudio.Message.ToString, 1, exchunkaudio, 4)
            RaiseEvent RealTimeDictationOnError(False, exchunkaudio, False)
            m_clsMXLogging.UpdateActivityLog(920255, "Exit", 3)
            m_blnAudioChunkingThreadExecuting = False
            Return False
        Finally
            ' The Finally block runs on every return, closing a response left open when an
            ' exception is thrown after GetResponse but before the close above.
            If l_objWebResponse IsNot Nothing Then l_objWebResponse.Close()
            l_objWebResponse = Nothing
            l_objWebRequest = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The window size is held in a Byte, so only 0 to 255 can be set, and the setter stores the
    ''' value without any check.
    ''' </summary>
    Public Property RealTimeTextPollingWindowSize() As Byte
        Get
            Return m_bytTranscriptPollingWordWindowSize
        End Get
        Set(ByVal value As Byte)
            m_bytTranscriptPollingWordWindowSize = value
        End Set
    End Property

    ''' <summary>
    ''' Like the window size, this threshold is a Byte from 0 to 255, stored as given with no range
    ''' check.
    ''' </summary>
    Public Property RealTimeTextPollingNoTextChangeThreshold() As Byte
        Get
            Return m_bytRealTimeTextPollingNoTextChangeThreshold
        End Get
        Set(ByVal value As Byte)
            m_bytRealTimeTextPollingNoTextChangeThreshold = value
        End Set
    End Property

End Class
