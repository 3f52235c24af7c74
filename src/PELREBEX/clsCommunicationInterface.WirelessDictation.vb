Option Strict Off
Option Explicit On

Imports System.Net
Imports System.Threading
Imports System.Text
Imports System.IO

Partial Public Class clsCommunicationInterface
#Region "Member Variables"

    'MX Modules

#End Region

#Region "Events"

#End Region

#Region "Wireless Microphone Integration"
    '*******************************************************************
    'Purpose: Starts a new wireless microphone dictation.
    'Parameters: v_strAudioURL - URL to audio stream
    '            v_blnDirectText - True = DirectText(DT) mode, Text entered as speech is typed exactly as heard. False = Post Processed mode, Text entered as speech is analyzed and heuristics are used to format the text.
    'Returns: Wireless microphone job id 
    'Notes:
    '*******************************************************************
    Private Function StartWirelessDictation(ByVal v_strAudioURL As String, ByVal v_blnDirectText As Boolean, ByVal v_strClientObserverID As String) As String
        Dim objWebRequest As HttpWebRequest
        Dim objWebResponse As HttpWebResponse = Nothing
        Dim strWirelessMicrophoneLoc As String
        Dim objResponseStream As StreamReader = Nothing
        Dim strResponse As String
        Dim strPostData As Dictionary(Of String, String)
        Dim bytRetryAttempt As Byte

        m_clsMXLogging.UpdateActivityLog(920962, "Enter", 3, 4)

        ' Once a TLS or 401 failure has set this flag, every later start returns here without
        ' sending a request. An empty string is returned, signalling that no dictation was created.
        If Me.m_blnAccountIssueDetected Then
            Return ""
        End If

        strWirelessMicrophoneLoc = ""
        strPostData = New Dictionary(Of String, String)

        bytRetryAttempt = 0
        ' Text positions and dropped-text context are reset once per start, not once per retry.
        Me.m_lngRealTimeDictationLastTextPosition = 0
        Me.m_strLastDroppedTextContext = ""
        ' The loop allows the retry count plus one requests in total. For example, a retry count
        ' of 3 gives up to 4 POSTs. The loop only ends through a Return inside the Try.
        Do While bytRetryAttempt <= Me.m_bytInternetConnectionRetryAttempts
            Try
                'Create wireless microphone dictation start request.
                objWebRequest = DirectCast(WebRequest.Create(Me.m_strServerURL & "/SCDictation/rest/sandcherry/factory/dictations"), HttpWebRequest)
                objWebRequest.Method = "POST"

                ' A bearer token, when present, takes precedence over basic credentials built from
                ' the user ID and password.
                If Not (Me.m_strBearerToken = "") Then
                    objWebRequest.Headers.Add("Authorization", "Bearer " & Me.m_strUserID & ":" & Me.m_strBearerToken)
                Else
                    objWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(Me.m_strUserID & ":" & Me.m_strPassword)))
                End If
                ' The timeout is converted from seconds to milliseconds, so 30 becomes 30000. Even
                ' the largest Short value (32767) times 1000 fits in an Integer.
                objWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

                'Log information necessary to access server dictation.
                m_clsMXLogging.UpdateActivityLog(921307, "Starting wireless dictation with topic:=" & m_strTopic, 2, 4)

                objWebRequest.ContentType = "application/x-www-form-urlencoded"

                ' The dictionary is rebuilt on every attempt because the Finally block sets it to
                ' Nothing.
                strPostData = New Dictionary(Of String, String)

                'Use the nVoq client observer so the NativeStreaming.js activity can be monitored in the debugger console.
                strPostData.Add("streaming", True)
                ' Under Option Strict Off, Boolean arguments such as True and v_blnDirectText are
                ' stored as the strings "True" or "False".
                strPostData.Add("profile", Me.m_strUserID)
                strPostData.Add("delay", "0")
                strPostData.Add("topic", modGeneral.TranslateSpeechTopic(Me.m_strTopic))
                strPostData.Add("audio-url", Me.m_strServerURL & v_strAudioURL)
                strPostData.Add("audio-format", "ogg")
                strPostData.Add("audio-url-complete", False)
                strPostData.Add("client-observer-id", v_strClientObserverID)
                strPostData.Add("client-observer-expire-seconds", "3600")
                strPostData.Add("external-id", Me.m_strWirelessMicrophoneJobID)
                strPostData.Add("metadata", "")
                strPostData.Add("builtinSubstitutions", False)
                strPostData.Add("directText", v_blnDirectText)
                strPostData.Add("priority", "42")
                strPostData.Add("dictation-context-text", "word ")
                ' The offset 5 equals the length of the context text "word " (four letters plus a
                ' space), so the selection sits right after it.
                strPostData.Add("selection-offset", "5") 'In speech terms this will be the END of the selection
                strPostData.Add("selection-active-text", "0")

                m_clsMXLogging.UpdateActivityLog(921282, "Submitting request for wireless microphone dictation. AudioURL:=" & v_strAudioURL & " ClientObserverID:=" & v_strClientObserverID, 2, 4)

                'Beginning of a dictation 
                Dim byteArray() As Byte = System.Text.Encoding.ASCII.GetBytes(Me.m_clsUtility.ToXwwwFromUrlEncoded(strPostData))

                ' The form body must be fully written and the request stream closed before
                ' GetResponse is called.
                Dim dataStream As Stream = objWebRequest.GetRequestStream()
                Try
                    dataStream.Write(byteArray, 0, byteArray.Length)
                Finally
                    dataStream.Close()
                End Try

                m_clsMXLogging.UpdateActivityLog(920963, "Executing POST for wireless microphone dictation start to nVoq", 3, 4)

                ' With HttpWebRequest, a non-success status throws a WebException here instead of
                ' returning a response. That exception is handled by the retry logic below.
                objWebResponse = DirectCast(objWebRequest.GetResponse(), HttpWebResponse)

                m_clsMXLogging.UpdateActivityLog(920964, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objWebResponse.StatusCode), 3, 4)
                ' Only 201 Created yields a location. Any other non-throwing status returns an
                ' empty string without a retry.
                If objWebResponse.StatusCode = HttpStatusCode.Created Then
                    ' This location header is what the function returns, and an empty string
                    ' signals that no dictation was created.
                    strWirelessMicrophoneLoc = objWebResponse.Headers.Get("location")
                    m_clsMXLogging.UpdateActivityLog(920965, "Wireless microphone server dictation location:=" & strWirelessMicrophoneLoc, 2, 4)
                    objResponseStream = New StreamReader(objWebResponse.GetResponseStream, Encoding.UTF8)
                    strResponse = objResponseStream.ReadToEnd()
                    objResponseStream.Close()
                    objResponseStream = Nothing
                Else
                    objWebResponse.Close()
                    objWebResponse = Nothing

                    m_clsMXLogging.UpdateActivityLog(920966, "Exit", 3, 4)

                    Return ""
                End If

                m_clsMXLogging.UpdateActivityLog(920967, "Exit", 3, 4)

                objWebResponse.Close()
                objWebResponse = Nothing

                Return strWirelessMicrophoneLoc
            Catch ex As WebException
                ' TLS channel failures and 401 responses are treated as account problems. They are
                ' not retried, and the flag blocks all later starts.
                If ex.Response IsNot Nothing Then
                    ex.Response.Close()
                End If
                If IsAccountIssue(ex) Then
                    Me.m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return ""
                ElseIf bytRetryAttempt = Me.m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(920968, "Network connection issues. All retries failed. " & ex.Message.ToString(), 1, ex, 4)
                    RaiseEvent WirelessMicrophoneDictationOnError(True, ex, False)
                    m_clsMXLogging.UpdateActivityLog(920969, "Exit", 3, 4)
                    Return ""
                End If
                ' The counter is incremented only after the final-attempt check, so it never
                ' passes the configured retry count.
                bytRetryAttempt = bytRetryAttempt + 1
                Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                m_clsMXLogging.UpdateActivityLog(920970, "Network connection issue. Starting retry attempt " & bytRetryAttempt & " of " & Me.m_bytInternetConnectionRetryAttempts, 3, 4)
            Catch ex As Exception
                m_clsMXLogging.UpdateActivityLog(920971, "Error occurred while creating wireless microphone dictation request. " & ex.Message.ToString(), 1, ex, 4)
                RaiseEvent WirelessMicrophoneDictationOnError(False, ex, False)
                m_clsMXLogging.UpdateActivityLog(920972, "Exit", 3, 4)
                Return ""
            Finally
                ' This runs on every Return as well, clearing the request references for the next
                ' attempt.
                If objResponseStream IsNot Nothing Then objResponseStream.Close()
                objResponseStream = Nothing
                If objWebResponse IsNot Nothing Then objWebResponse.Close()
                objWebResponse = Nothing
                objWebRequest = Nothing
                strPostData = Nothing
            End Try
        Loop

        Return ""
    End Function

    '*******************************************************************
    'Purpose: Retrieves dictation for specified wireless microphone dictation. 
    '         Dictations are stable if a dictation is finished by the audio source. 
    'Parameters: v_strDictationLocation - Location of dictation for which to retrieve text segments.
    'Notes:
    '*******************************************************************
    Private Function WirelessMicrophoneGetText(ByVal v_strDictationLocation As String) As Boolean

        Dim blnUseStableDictations As Boolean
        Dim objWirelessMicrophoneDictationText As TranscribedText
        Dim objTextPollingTimer As Stopwatch
        Dim strPreliminaryText As String
        Dim strDictationId As String
        Dim blnServerSentTextReceived As Boolean

        Try

            m_clsMXLogging.UpdateActivityLog(920973, "Enter", 3, 4)

            Me.m_blnWirelessMicrophoneRealTimeDictationTranscriptionCompleted = False
            Me.m_bytWirelessMicrophoneRealTimeTextPollingNoTextChangeCurrent = 0
            Me.m_strWirelessMicrophoneTextFromServerDuringLastDrop = ""
            ' New String(3) {} creates four elements, indexes 0 through 3.
            Me.m_strWirelessMicrophoneLastWordsDropped = New String(3) {}
            Me.m_lngWirelessMicrophoneRealTimeDictationLastTextPosition = 0
            Me.m_strLastDroppedTextContext = ""
            blnUseStableDictations = False

            'Initialize to useStableDictationds per parameter.
            blnUseStableDictations = True

            blnServerSentTextReceived = False
            objTextPollingTimer = New Stopwatch()
            objTextPollingTimer.Reset()
            objTextPollingTimer.Start()

            ' Within this method the completion flag is set only by the no-text timeout below. The
            ' timeout sets the flag at the end of an iteration, so that iteration still finishes.
            Do While Not (Me.m_blnWirelessMicrophoneRealTimeDictationTranscriptionCompleted = True)
                ' The sleep comes before the pull, so the first poll happens one full interval
                ' after start. Thread.Sleep treats 0 as yielding the time slice and -1 as waiting
                ' forever.
                Thread.Sleep(Me.m_intWirelessMicrophoneRealTimeDictationTextPollingWaitIntervalMilliseconds)

                If blnUseStableDictations Then
                    'If stable dictation is set then get stable dictation. This technique has been shown to be more accurate.
                    objWirelessMicrophoneDictationText = WirelessMicrophoneRealTimeDictationPullStableTranscript(v_strDictationLocation)
                Else
                    objWirelessMicrophoneDictationText = WirelessMicrophoneRealTimeDictationPullIncrementalTranscript(v_strDictationLocation)
                End If

                'Call the utility function to deal with text dropped/exlusive of anything between the {{}} - in this case the last "\n" dividing paragraphs. 
                Me.m_lstTranscribedTextSegments.Clear()
                ' The segment list is cleared before each poll, so segments are never raised twice
                ' across polls.
                Me.SegmentTranscribedTextHTTPDictation(objWirelessMicrophoneDictationText.strDroppedText)

                Dim intCurrentNum As Integer = 0

                'Trailing newline characters are kept in the real-time dictation case.
                For Each strDroppedText As String In Me.m_lstTranscribedTextSegments
                    intCurrentNum += 1

                    ' Segments starting with " {{" skip substitutions and are raised unchanged
                    ' with zero backspace.
                    If strDroppedText.StartsWith(" {{") Then
                        ' Only the last segment of a poll carries the completion flag. Earlier
                        ' segments always report False.
                        If intCurrentNum = Me.m_lstTranscribedTextSegments.Count Then
                            'Need to set last sent parameter (indicate end of transcription) to blnTranscriptionCompleted.
                            RaiseEvent RealTimeDictationTranscribedTextReceived(strDroppedText, "", Me.m_blnWirelessMicrophoneRealTimeDictationTranscriptionCompleted, 0, objWirelessMicrophoneDictationText.strDictationID, Me.m_blnWirelessMicrophoneRealTimeDictationTranscriptionCompleted, False)
                        Else
                            RaiseEvent RealTimeDictationTranscribedTextReceived(strDroppedText, "", False, 0, objWirelessMicrophoneDictationText.strDictationID, False, False)
                        End If
                    Else
                        Dim strText As String

                        Dim blnTranscriptionCompleted As Boolean = False
                        If (intCurrentNum = Me.m_lstTranscribedTextSegments.Count) Then
                            ' Substitutions are told the transcript is complete only for the final
                            ' segment.
                            blnTranscriptionCompleted = Me.m_blnWirelessMicrophoneRealTimeDictationTranscriptionCompleted
                        End If

                        Dim objSubstitutionReturnValues As SubstitutionReturnValues = Me.ApplySubstitutions(strDroppedText, blnTranscriptionCompleted, False, False)
                        strText = objSubstitutionReturnValues.strText

                        'Next set of paired lines is for Wireless Dictation only.
                        '----------------------
                        If ((Me.m_strLastDroppedTextContext.ToLower.EndsWith("all")) And (strText.Trim.ToLower.StartsWith("caps on"))) Then
                            ' The comparison ignores case, and only the first match is replaced.
                            ' Because the trimmed text starts with the phrase, that first match is
                            ' the leading one.
                            strText = Replace(strText, "caps on", "all caps on", 1, 1, CompareMethod.Text)
                            If ((Me.m_strLastDroppedTextContext.ToLower.EndsWith(" all"))) Then
                                objSubstitutionReturnValues.shtCharactersToBackSpace += 4
                            Else
                                objSubstitutionReturnValues.shtCharactersToBackSpace += 3
                            End If
                        End If
                        ' This handles the same split with "all caps" already sent. " all caps" is
                        ' 9 characters, and "all caps" without a leading space is 8.
                        If ((Me.m_strLastDroppedTextContext.ToLower.EndsWith("all caps")) And (strText.Trim.ToLower.StartsWith("on")) AndAlso (strText.Trim.Length = 2 OrElse Not Char.IsLetterOrDigit(strText.Trim.Chars(2)))) Then
                            strText = Replace(strText, "on", "all caps on", 1, 1, CompareMethod.Text)
                            If ((Me.m_strLastDroppedTextContext.ToLower.EndsWith(" all caps"))) Then
                                objSubstitutionReturnValues.shtCharactersToBackSpace += 9
                            Else
                                objSubstitutionReturnValues.shtCharactersToBackSpace += 8
                            End If
                        End If
                        '----------------------

                        RaiseEvent RealTimeDictationTranscribedTextReceived(strText, "", blnTranscriptionCompleted, objSubstitutionReturnValues.shtCharactersToBackSpace, objWirelessMicrophoneDictationText.strDictationID, blnTranscriptionCompleted, False)
                    End If
                Next

                ' A completing poll with no segments still raises one empty event, so receivers
                ' see the end of the transcript.
                If Me.m_lstTranscribedTextSegments.Count = 0 And Me.m_blnWirelessMicrophoneRealTimeDictationTranscriptionCompleted Then
                    RaiseEvent RealTimeDictationTranscribedTextReceived("", "", Me.m_blnWirelessMicrophoneRealTimeDictationTranscriptionCompleted, 0, objWirelessMicrophoneDictationText.strDictationID, Me.m_blnWirelessMicrophoneRealTimeDictationTranscriptionCompleted, False)
                End If

                'Raise event with prelim text.
                strPreliminaryText = ""

                ' A null preliminary text is normalized to "" before the event test.
                If (objWirelessMicrophoneDictationText.strPreliminaryText Is Nothing) Then
                    strPreliminaryText = ""
                Else
                    strPreliminaryText = objWirelessMicrophoneDictationText.strPreliminaryText
                End If

                ' This takes the text after the last "/". For "a/dictations/abc" (length 16, last
                ' slash at index 12), it starts at 13 and takes 3 characters, giving "abc". With
                ' no slash, LastIndexOf returns -1 and the whole string is taken.
                strDictationId = v_strDictationLocation.Substring(v_strDictationLocation.LastIndexOf("/") + 1, v_strDictationLocation.Length - v_strDictationLocation.LastIndexOf("/") - 1)

                If (Not (strPreliminaryText = "")) Then
                    RaiseEvent RealTimeDictationTranscribedTextReceived("", strPreliminaryText, Me.m_blnWirelessMicrophoneRealTimeDictationTranscriptionCompleted, 0, objWirelessMicrophoneDictationText.strDictationID, False, False)
                End If

                'Set the text received flag.  An exit is only possible after text has been received from the server.
                If Not (objWirelessMicrophoneDictationText.strPreliminaryText = "" And objWirelessMicrophoneDictationText.strDroppedText = "") Then
                    blnServerSentTextReceived = True

                    ' The stopwatch is stopped at the first text, which freezes
                    ' ElapsedMilliseconds. The timeout below can therefore only fire before any
                    ' text arrives.
                    If (objTextPollingTimer.IsRunning) Then
                        objTextPollingTimer.Stop()
                        m_clsMXLogging.UpdateActivityLog(922293, "Time from job start to initial text:=" & objTextPollingTimer.ElapsedMilliseconds.ToString() & " ms.", 2, 4)
                    End If
                End If

                'IF no Wireless Microphone text has been received after a threshold time assume issue, abort dictation and return error to caller.
                If (blnServerSentTextReceived = False And objTextPollingTimer.ElapsedMilliseconds > 20000) Then
                    m_clsMXLogging.UpdateActivityLog(921199, "No Wireless Microphone text received within the timeout threshold. Ending job.", 1, 4)
                    RaiseEvent RealTimeDictationTranscribedTextReceived("", "", True, 0, "", False, False)
                    Me.m_blnWirelessMicrophoneRealTimeDictationTranscriptionCompleted = True
                End If
            Loop

            objTextPollingTimer.Stop()
            objTextPollingTimer = Nothing

            m_clsMXLogging.UpdateActivityLog(920974, "Exit", 3, 4)

            Return True

        Catch ex As Exception
            ' Any exception ends polling for this dictation. The error event is raised and False
            ' is returned.
            m_clsMXLogging.UpdateActivityLog(920975, "Error occurred while processing wireless microphone get text. " & ex.Message.ToString(), 1, ex, 4)
            RaiseEvent WirelessMicrophoneDictationOnError(False, ex, False)
            m_clsMXLogging.UpdateActivityLog(920976, "Exit", 3, 4)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Specifies length of time the application waits before polling for additional text. 
    ''' </summary>
    ''' <value>Integer byte value containing number of milliseconds real time dictation waits before polling for additional text. </value>
    ''' <remarks>Value specifies duration real time dictation polling threads waits before polling for additional text. Reducing value equates to overhead on the server.</remarks>
    Public Property WirelessMicrophoneRealTimeDictationTextPollingWaitIntervalMilliseconds() As Integer
        Get
            Return m_intWirelessMicrophoneRealTimeDictationTextPollingWaitIntervalMilliseconds
        End Get
        Set(Value As Integer)
            ' No range check is done here. The value goes straight to Thread.Sleep, which throws
            ' for negative values other than -1.
            m_intWirelessMicrophoneRealTimeDictationTextPollingWaitIntervalMilliseconds = Value
        End Set
    End Property

    ''' <summary>
    ''' Specifies number of words from end of utterance real time dictation polls for text change. 
    ''' </summary>
    ''' <value>Short byte containing number of words to be polled.</value>
    ''' <remarks>Value specifies number of words from the end of the utterance to be polled for text changes. This is used to minimize number of words sent back to the server when additional text is polled for. The parameterization significantly reduces bandwidth between the application and the server. 
    ''' If the utterance is very large. A value of 0 specifies all text. A positive integer specifies number of words below a combination of utterance terminators. This ensures words are not split when polling for additional text.</remarks>
    Public Property WirelessMicrophoneRealTimeTextPollingWindowSize() As Byte
        Get
            Return m_bytWirelessMicrophoneTranscriptPollingWordWindowSize
        End Get
        Set(Value As Byte)
            m_bytWirelessMicrophoneTranscriptPollingWordWindowSize = Value
        End Set
    End Property

    ''' <summary>
    ''' Specifies number of polling intervals real time dictation waits with no change before testing for transcript completion. 
    ''' </summary>
    ''' <value>Short byte value containing number of polling intervals that can occur with no change before testing for stable utterance state.</value>
    ''' <remarks>Value specifies the number of polling intervals that can occur with no change before testing for stable utterance state. Value is used in conjunction with <see cref="RealTimeDictationTextPollingWaitIntervalMilliseconds">RealTimeDictationTextPollingWaitIntervalMilliseconds</see>. In systems with low latency in communicating text between the recognizer and the server. A smaller value improves the responsiveness of real time dictation 
    ''' to determining a stable utterance. In systems with high latency the value should be large. Value should be set so number of polling intervals observed with no change, at a given time equates to approximately the time it takes for the system to recognize text. 
    ''' Consider a system that takes 500 milliseconds to send text after it is recognized. In such a system real time dictation polling interval may look like the following: 500 milliseconds. This equates to a value of 5 or a value of 4+, as text is likely to change only once during each set of 5 polling intervals.
    ''' </remarks>
    Public Property WirelessMicrophoneRealTimeTextPollingNoTextChangeThreshold() As Byte
        Get
            Return m_bytWirelessMicrophoneRealTimeTextPollingNoTextChangeThreshold
        End Get
        Set(ByVal value As Byte)
            ' As a Byte, the value is limited to 0 through 255. The matching counter is reset to 0
            ' at the start of each text retrieval.
            m_bytWirelessMicrophoneRealTimeTextPollingNoTextChangeThreshold = value
        End Set
    End Property
#End Region
End Class
