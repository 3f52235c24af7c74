' Manages the connection side of a dictation client that talks to a server over a secure
' WebSocket. StartDictation stores credentials and settings in fields, then starts a background
' thread that resets per-session state, builds the wss URL from server and topic, optionally sets
' an HTTP CONNECT proxy, arms a 5-second open timeout and opens the socket. Timer handlers send
' heartbeats, each with a sequence number and a Unix-epoch millisecond timestamp recorded in a
' dictionary, and force the socket closed when the server does not respond. Other members keep a
' select-and-say command list searched by regex, queue combo box duration updates, and shift
' end-of-segment audio positions past earlier non-vocal commands.
Imports WebSocket4Net
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions

Imports System.Net
Imports System.Net.Sockets
Imports SuperSocket.ClientEngine
Imports SuperSocket.ClientEngine.Proxy

Imports MXLOGGING
Imports RALDEREN

Partial Public Class clsFastDictationWebSocket

    Private _clsWebSocketMessage As New clsWebSocketMessage
    ''' <summary>
    ''' Sent as the id of every heartbeat message.
    ''' </summary>
    Private m_strDictationID As String = ""
    Private m_strLastReceivedText As String = ""
    'this boolean will hold if we ever receive stable text in websocket framework. If we do then it will remain true.
    Private m_blnStableText As Boolean = True
    ''' <summary>
    ''' Emptied at the start of every dictation by StartDictationThreaded.
    ''' </summary>
    Private m_queMessages As New Queue(Of clsWebSocketMessage)
    Private m_strUserID As String = "" 'one piece of user login information
    Private m_strPassword As String = "" 'second piece of user login information
    Private m_strExternalId As String = ""
    Private m_strDictationDemographics As String = "" 'this field will hold bar code information if it's enabled
    Private m_strDroppedText As String = "" 'text that exists in the send queue but hasn't been sent to the server and will need to be resent
    Private m_blnClosed As Boolean = False
    ''' <summary>
    ''' Set to True by StartDictationThreaded just before the socket is created.
    ''' </summary>
    Private m_blnOpenSocketExecuting As Boolean = False 'Ensure that threads are not executed more than once for opening or closing websocket
    Private m_blnErrorFromJsonMessage As Boolean = False
    Private m_strBearerToken As String = ""

    Private m_swStopWatch As New Stopwatch
    Private m_intLastKnownDictationLength As Integer = 0
    Private m_strAudioFileToProcess As String = ""
    Private m_lstRecordingCommandList As New List(Of String)

    'Anchor: SelectAndSayCommands
    Private m_lstSelectAndSayCommands As New List(Of String)

    ''' <summary>
    ''' Armed with a 5000 ms interval just before Open; when it elapses, OnOpenTimeoutTimer runs and
    ''' closes the socket.
    ''' </summary>
    Private WithEvents m_timOpenTimeoutTimer As New Timers.Timer
    ''' <summary>
    ''' When it elapses, OnCloseTimeoutTimer stops both this timer and the heartbeat timer and then
    ''' closes the socket.
    ''' </summary>
    Private WithEvents m_timCloseTimeoutTimer As New Timers.Timer
    Private m_blnResourceLimit As Boolean = False
    ''' <summary>
    ''' Set together with m_intSendEndSegmentAudioPosMs by SendEndSegmentWithNextAudioChunk; that
    ''' position already includes the durations of earlier non-vocal commands.
    ''' </summary>
    Dim m_blnSendEndSegmentWithNextAudioChunk As Boolean = False
    ' These can pause dictation
    Dim m_intSendEndSegmentAudioPosMs As Integer = 0
    ''' <summary>
    ''' Set together with m_intSendEndSegmentAfterAudioPosMs by SendEndSegmentWithAfterAudioChunk,
    ''' using the same position adjustment.
    ''' </summary>
    Dim m_blnSendEndSegmentWithAfterAudioChunk As Boolean = False
    Dim m_intSendEndSegmentAfterAudioPosMs As Integer = 0
    Private m_strWordsToHoldSegmentFor As String() = {"all", "all caps", "all-caps", "cap", "caps", "lowercase", "lower case", "lower-case", "next"}
    ''' <summary>
    ''' Built from the array above when the object is created, so changes to the array alter this
    ''' list's starting contents.
    ''' </summary>
    Private m_lstWordsToHoldSegmentFor As New List(Of String)(m_strWordsToHoldSegmentFor)
    Private m_strHoldSegmentText As String = ""

    'Anchor Voice Command positions
    Public Property VoiceCommandPositions As New List(Of clsFastDictationWebSocket.VoiceCommandPosition)

    ''' <summary>
    ''' Read by both SendEndSegment methods to push an audio position past the durations of
    ''' non-vocal commands that started before it.
    ''' </summary>
    Public Property NonVocalCommandPositions As New List(Of clsFastDictationWebSocket.NonVocalCommandPosition)

    'Public Property SendingAudioInProcess As Boolean

    Private m_queComboBoxUpdateDurationQueue As New Queue(Of VoiceCommandPosition)

    Private WithEvents m_timHeartBeatTimer As New Timers.Timer

    ' Heartbeats seq msg count
    Private m_intHeartBeatSequenceNumber As Integer = 0
    ''' <summary>
    ''' Maps each heartbeat sequence number to the client send time in epoch milliseconds; Add
    ''' throws on a repeated key, and that would be caught and logged as a heartbeat send error.
    ''' </summary>
    Private m_dicHeartBeatTimestamps As New Dictionary(Of Integer, Long)
    ''' <summary>
    ''' Builds a HEARTBEAT message with the next sequence number and the current UTC time in
    ''' Unix-epoch milliseconds, records that time under the sequence number, and sends the
    ''' serialized JSON; any failure is logged and not rethrown, so the timer keeps firing.
    ''' </summary>
    Public Sub HeartBeatTimer() Handles m_timHeartBeatTimer.Elapsed

        Try
            m_clsMXLogging.UpdateActivityLog(922257, "Sending heartbeat message.", 4, 4)

            ' Incremented before the message is built, so the first heartbeat carries sequence 1.
            m_intHeartBeatSequenceNumber += 1
            Dim msgHeartBeat As New clsWebSocketMessage() With {
             .apiVersion = WEB_SOCKET_API_VERSION,
             .method = "HEARTBEAT",
             .id = m_strDictationID}
            msgHeartBeat.heartbeatData.sequenceNumber = m_intHeartBeatSequenceNumber
            ' Subtracting the 1970-01-01 DateTime from UtcNow gives milliseconds since the Unix
            ' epoch, and Math.Round drops the fraction, so 1.5 ms becomes 2.
            msgHeartBeat.heartbeatData.clientSentMilliseconds = CLng(Math.Round((DateTime.UtcNow() - New DateTime(1970, 1, 1)).TotalMilliseconds))
            m_dicHeartBeatTimestamps.Add(m_intHeartBeatSequenceNumber, msgHeartBeat.heartbeatData.clientSentMilliseconds)

            Dim strHeartBeatMessage As String
            strHeartBeatMessage = Newtonsoft.Json.JsonConvert.SerializeObject(msgHeartBeat)

            ' Restarted immediately before Send, so the stopwatch measures time from this
            ' heartbeat's send.
            m_swHeartBeatTime.Restart()
            m_wbsWebSocket.Send(strHeartBeatMessage)
            m_clsMXLogging.UpdateActivityLog(922258, "Heartbeat message sent. " &
                                                     "Sequence:=" & m_intHeartBeatSequenceNumber & " " &
                                                     "Timestamp:=" & msgHeartBeat.heartbeatData.clientSentMilliseconds, 4, 4)

        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(922260, "Error sending heartbeat message.", 1, 4)
        End Try

    End Sub

    Private m_swStartTime As New Stopwatch
    Private m_blnWaitingForInitialText As Boolean = False
    Private m_swHeartBeatTime As New Stopwatch
    ''' <summary>
    ''' Default only; StartDictation overwrites it with the caller's chunk size.
    ''' </summary>
    Private m_shtAudioChunkSize As Short = 1024
    ''' <summary>
    ''' Default only; StartDictation overwrites it with the caller's send rate.
    ''' </summary>
    Private m_shtAudioSendRate As Short = 100
    Private m_blnStopThreadProcessing As Boolean = False
    Private m_blnChunkingAudio As Boolean = False
    'Anchor Voice Commands
    Public Sub UpdateComboBoxDuration(v_strCOMBOBOXID As String, v_datEndTime As DateTime)

        Try
            ' Called before the list is iterated, so the loop does not run while the list is held
            ' by another operation.
            WaitForUnlockOfVoiceCommandPositions()

            ' Continue with list modification
            For Each vc In VoiceCommandPositions
                If vc.Text = v_strCOMBOBOXID Then
                    Dim vc_copy As New VoiceCommandPosition
                    vc_copy = vc
                    ' Rounds up to a whole second: 2300 ms gives Ceiling(2.3) = 3, so 3000;
                    ' exactly 2000 ms stays 2000; an end before the start such as -800 ms gives
                    ' Ceiling(-0.8) = 0.
                    vc_copy.DurationMSEC = CInt(Math.Ceiling((v_datEndTime - vc.StartTime).TotalMilliseconds / 1000) * 1000)
                    m_queComboBoxUpdateDurationQueue.Enqueue(vc_copy)
                    ' Only the first matching entry is queued, even when several entries share the
                    ' same text.
                    Exit For
                End If
            Next

        Catch ex As Exception

            m_clsMXLogging.UpdateActivityLog(921635, "Error updating combo box duration voice commands.", 1, 4)
        End Try
    End Sub
    ''' <summary>
    ''' Keeps the caller's logger; every method in this class logs through it.
    ''' </summary>
    Public Sub New(ByRef r_clsMXLogging As clsLogging)

        m_clsMXLogging = r_clsMXLogging
    End Sub
    Private m_blnVoiceCommandPositionsLocked As Boolean = False
    Private m_blnSetVoiceCommandWebsocket As Boolean = False
    Private m_lstVoiceCommandWebsocketList As New List(Of String)

    Private m_blnResetIDForNewSegment As Boolean = False
    Private m_intLastTextPosition As Integer = 0
    Private m_blnEnableMidDictationCommands As Boolean = True
    Private m_blnCreateVocabForRecordingCommands As Boolean = True

    Private m_lstMidDictationCommands As List(Of clsMidDictationCommands) = New List(Of clsMidDictationCommands)


    ''' <summary>
    ''' Adds the command only when it is not already present; Contains is case-sensitive, so "Bold"
    ''' and "bold" would both be stored.
    ''' </summary>
    Public Sub AddSelectAndSayCommand(v_strCommand As String)
        If m_lstSelectAndSayCommands.Contains(v_strCommand) = False Then
            m_clsMXLogging.UpdateActivityLog(922204, "Select and Say Record Command " & v_strCommand & " added", 5, 4)
            m_lstSelectAndSayCommands.Add(v_strCommand)
        End If
    End Sub

    Public Sub ClearSelectAndSayCommandList()
        Me.m_lstSelectAndSayCommands.Clear()
    End Sub

    ' loop over commands
    Public Function CommandExists(v_strText As String, v_blnReturnLast As Boolean, ByRef r_strCommand As String, ByRef r_intPos As Integer) As Boolean
        ' The input text is lowercased and trailing spaces trimmed, but the stored commands are
        ' not lowercased, so only commands stored in lower case can match.
        Dim strCheck As String = v_strText.ToLower.TrimEnd(" "c)

        Dim blnCommandExists As Boolean = False
        Dim intHighestPos As Integer = 0

        ' Multi-word phrases are joined with underscores in both the text and each command; since
        ' underscore is a word character, a command "caps" then no longer matches inside "all
        ' caps" (now "all_caps") through \b. Each replacement keeps the length, so match positions
        ' still line up with the lowercased text.
        strCheck = strCheck.Replace("insert before", "insert_before").Replace("insert after", "insert_after").Replace("all caps", "all_caps").Replace("select word", "select_word").Replace("select through", "select_through").Replace("command select", "command_select")
        For Each strCommand In Me.m_lstSelectAndSayCommands
            Dim strCheckAgainstCommand As String
            strCheckAgainstCommand = strCommand.Replace("insert before", "insert_before").Replace("insert after", "insert_after").Replace("all caps", "all_caps").Replace("select word", "select_word").Replace("select through", "select_through").Replace("command select", "command_select")
            ' Matches the command either in square brackets or as a whole word, except when it is
            ' followed by one of the listed qualifier words; the bare form is also rejected when a
            ' closing bracket follows.
            Dim matchesAdd As MatchCollection = Regex.Matches(strCheck, "(\[" & strCheckAgainstCommand & "\](?!( sentence| last| next| that| paragraph| previous| on| off| all text)))|(\b" & strCheckAgainstCommand & "\b(?!((\])| sentence| last| next| that| paragraph| previous| on| off| all text)))")
            If matchesAdd.Count > 0 Then
                blnCommandExists = True

                Dim intIndex As Integer = 0
                ' Last mode: for each command take its last match, and keep it unless it ends
                ' before the best position found so far, so on a tie the command later in the list
                ' wins.
                If v_blnReturnLast Then
                    intIndex = matchesAdd.Count - 1
                    If matchesAdd.Item(intIndex).Index + matchesAdd.Item(intIndex).Length + 1 < intHighestPos Then
                    Else
                        r_strCommand = strCommand
                        ' The position is one past the character after the match: for text "bold
                        ' this" and command "bold", Index 0 + Length 4 + 1 = 5.
                        r_intPos = matchesAdd.Item(intIndex).Index + matchesAdd.Item(intIndex).Length + 1

                        intHighestPos = r_intPos
                    End If
                Else

                    ' First mode returns at the first command in list order that matches at all,
                    ' using that command's earliest match, which is not necessarily the earliest
                    ' command in the text.
                    r_strCommand = strCommand
                    r_intPos = matchesAdd.Item(intIndex).Index + matchesAdd.Item(intIndex).Length + 1
                    m_clsMXLogging.UpdateActivityLog(922207, "First Command " & r_strCommand & " found at pos " & r_intPos, 5, 4)
                    Return True
                End If

            End If
        Next

        ' When nothing matches, r_strCommand and r_intPos are left as the caller passed them.
        If blnCommandExists Then

            m_clsMXLogging.UpdateActivityLog(922205, "Last Command " & r_strCommand & " found at pos " & r_intPos, 5, 4)
            Return True

        Else
            Return False

        End If

    End Function

    ''' <summary>
    ''' Runs when the server has not answered at job end: stops this timer and the heartbeat timer
    ''' so neither fires again, then forces the socket closed.
    ''' </summary>
    Public Sub OnCloseTimeoutTimer() Handles m_timCloseTimeoutTimer.Elapsed
        m_timCloseTimeoutTimer.Stop()
        m_timCloseTimeoutTimer.Enabled = False
        m_timHeartBeatTimer.Stop()
        m_timHeartBeatTimer.Enabled = False

        m_clsMXLogging.UpdateActivityLog(921572, "Error: Fast Dictation websocket did not respond at job end, " &
                               "attempting to close websocket.", 1, 4)

        Try
            If m_wbsWebSocket IsNot Nothing Then m_wbsWebSocket.Close()
        Catch ex As Exception
            Dim closingThreadException As Exception = ex
            m_clsMXLogging.UpdateActivityLog(921573, "Fast Dictation websocket did not respond at job end, " &
                               "attempting to close websocket failed.", 1, 4)
            'Try to close it under another thread
            Dim thread As New Threading.Thread(
                    Sub()
                        Try
                            m_wbsWebSocket.Close()
                        Catch
                        End Try
                    End Sub)
            thread.Start()
        End Try
    End Sub

    Private m_blnUsePlaybackMode As Boolean = True

    Public WordMarkers As New List(Of clsWebSocketMessage.clsMarkers)
    Private m_blnCitrixAudio As Boolean = False

    Private m_blnUseWebmAudio As Boolean = False
    Private m_strClientProduct As String = String.Empty
    ''' <summary>
    ''' Runs when the socket has not opened in time; the timer is stopped first so the handler fires
    ''' only once per open attempt.
    ''' </summary>
    Public Sub OnOpenTimeoutTimer() Handles m_timOpenTimeoutTimer.Elapsed

        m_timOpenTimeoutTimer.Stop()

        m_clsMXLogging.UpdateActivityLog(921354, "Fast Dictation websocket did not respond, " &
                               "attempting to close websocket.", 1, 4)


        Try
            ' There is no null check here, so a missing socket throws and is handled by the retry
            ' path below.
            m_wbsWebSocket.Close()
        Catch ex As Exception
            Dim closingThreadException As Exception = ex
            m_clsMXLogging.UpdateActivityLog(921355, "Fast Dictation websocket did not respond, " &
                               "attempting to close websocket failed.", 1, 4)
            'Try to close it under another thread
            Dim thread As New Threading.Thread(
                    Sub()
                        Try
                            m_wbsWebSocket.Close()
                        Catch
                        End Try

                        ' After the retry, the close timeout timer is also disabled so no
                        ' close-time handler follows this failed open.
                        m_timCloseTimeoutTimer.Enabled = False
                    End Sub)
            thread.Start()
        End Try

    End Sub


    ' This is used for the new Select and Say commands 
    Private m_blnEnableMidDictationFieldCommands As Boolean = False
    Private m_lstTranscribedTextSegments As New List(Of String)

    ' << Anchor: CommandAPI
    Private m_strFullStableText As String = ""

    ''' <summary>
    ''' Copies the login, token, demographics and audio settings into fields, then hands the
    ''' connection work to a background thread; True means only that the thread started, not that
    ''' the socket connected, and False is returned only when starting the thread itself fails.
    ''' </summary>
    Public Function StartDictation(
                       ByVal v_strTopicName As String,
                      ByVal v_strUserID As String,
                      ByVal v_strPassword As String,
                      ByVal v_strServer As String,
                      ByRef r_clsRaldeRen As clsRaldeRen,
                      ByVal v_strDictationDemographics As String,
                      ByVal v_blnUseStableText As Boolean,
                     ByVal v_strExternalID As String,
                     ByVal v_strBearerToken As String,
                     ByVal v_strProxyAddress As String,
                     ByVal v_intProxyPort As Integer,
                     ByVal v_strAudioFileToProcess As String,
                     ByVal v_shtAudioChunkSize As Int16,
                     ByVal v_shtAudioSendRate As Int16) As Boolean

        Try
            m_clsMXLogging.UpdateActivityLog(921099, "Enter", 3, 4)
            m_clsRaldeRen = r_clsRaldeRen
            m_blnStableText = v_blnUseStableText
            m_strUserID = v_strUserID
            m_strPassword = v_strPassword
            m_strDictationDemographics = v_strDictationDemographics
            m_strExternalId = v_strExternalID
            m_strBearerToken = v_strBearerToken
            m_shtAudioChunkSize = v_shtAudioChunkSize
            m_shtAudioSendRate = v_shtAudioSendRate
            ' Reset on every new dictation so a close attempt recorded for the previous session
            ' does not carry over.
            m_blnWebSocketCloseAttemptOnError = False

            ' The topic, server, proxy and audio file are passed as arguments because they are not
            ' stored by StartDictation itself.
            Dim thdStart As New Threading.Thread(
              Sub()
                  StartDictationThreaded(
                  v_strTopicName,
              v_strUserID,
              v_strPassword,
              v_strServer,
              v_strDictationDemographics,
              v_blnUseStableText,
              v_strProxyAddress,
              v_intProxyPort,
              v_strAudioFileToProcess)
              End Sub)
            thdStart.Start()

            m_clsMXLogging.UpdateActivityLog(921100, "Exit", 3, 4)
            Return True 'indicates we started connection with server successfully or not
        Catch ex As Exception
            Dim thdShutdown As New Threading.Thread(
                Sub()
                    Dim strShutDown As String = ex.Message.ToString
                End Sub)
            thdShutdown.Start()
            m_clsMXLogging.UpdateActivityLog(921101, "Error creating fast dictation job thread" & ex.Message.ToString, 1, ex, 4)

            m_clsMXLogging.UpdateActivityLog(921102, "Exit", 3, 4)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Runs on the background thread: resets per-session state, creates the socket for the
    ''' translated topic path, applies any proxy, arms the open timeout and begins opening.
    ''' </summary>
    Private Function StartDictationThreaded(
                         ByVal v_strTopicName As String,
                         ByVal v_strUserID As String,
                         ByVal v_strPassword As String,
                         ByVal v_strServer As String,
                         ByVal v_strDictationDemographics As String,
                         ByVal v_blnUseStableText As Boolean,
                           ByVal v_strProxyAddress As String,
                           ByVal v_intProxyPort As Integer,
                           ByVal v_strAudioFileToProcess As String) As Boolean

        Try
            m_clsMXLogging.UpdateActivityLog(921040, "Starting Connection with Server...", 2, 4)
            m_strAudioFileToProcess = v_strAudioFileToProcess

            ' Marks audio sending as in progress and clears the text, dropped text and message
            ' queue left from any previous session.
            Me.SendingAudioInProcess = True
            m_strLastReceivedText = ""
            m_strDroppedText = ""
            m_queMessages.Clear()

            m_blnOpenSocketExecuting = True

            'Initialize bools that look for initial results
            m_blnWaitingForInitialText = True
            m_swStartTime.Restart()

            Dim strTopicName As String = TranslateTopicToFastDictationWebPath(v_strTopicName)
            Dim strServer As String = v_strServer.Replace("https://", "")
            m_clsMXLogging.UpdateActivityLog(921132, "Open Connection Started", 4, 4)

            ' The socket is created with the RFC 6455 protocol and TLS 1.2 as its only allowed SSL
            ' protocol.
            m_wbsWebSocket = New WebSocket4Net.WebSocket("wss://" & strServer & ":443/wsapi/v2/dictation/topics/" & strTopicName, "", Nothing, Nothing, "", "", WebSocketVersion.Rfc6455, Nothing, System.Security.Authentication.SslProtocols.Tls12, 0)
            If v_strProxyAddress <> "" Then
                Try
                    ' A numeric IP address is tried first; if it does not parse, the catch falls
                    ' back to a DnsEndPoint so a host name works as the proxy too.
                    Dim reqProxy As New IPEndPoint(IPAddress.Parse(v_strProxyAddress), v_intProxyPort)
                    m_wbsWebSocket.Proxy = New HttpConnectProxy(reqProxy)
                Catch ex As Exception
                    m_wbsWebSocket.Proxy = New HttpConnectProxy(New DnsEndPoint(v_strProxyAddress, v_intProxyPort))
                End Try
            End If

            'Fail in 5 seconds if we can't connect
            m_timOpenTimeoutTimer.Enabled = True
            m_timOpenTimeoutTimer.Interval = 5000
            m_timOpenTimeoutTimer.Start()

            ' WebSocket4Net's Open returns without waiting for the connection; the outcome arrives
            ' later through the socket's events.
            m_wbsWebSocket.Open()

            m_clsMXLogging.UpdateActivityLog(921041, "Exit", 3, 4)
            ' True here means the open was started, not that it succeeded.
            Return True 'indicates we started connection with server successfully or not

        Catch ex As Exception
            Dim thdShutdown As New Threading.Thread(
                                Sub()
                                    Dim strShutDown As String = ex.Message.ToString()
                                End Sub)
            thdShutdown.Start()
            m_clsMXLogging.UpdateActivityLog(921043, "Error creating fast dictation job" & ex.Message.ToString(), 1, ex, 4)
            m_clsMXLogging.UpdateActivityLog(921042, "Exit", 3, 4)

            Return False

        End Try

    End Function

    'Anchor MidDictationCommands
    ' These can pause dictation

    Public Sub SendEndSegmentWithNextAudioChunk(v_intMilliseconds As Integer)

        ' Search for next nonvocal result for this position
        Dim intTime As Integer = v_intMilliseconds
        ' Adds the durations of non-vocal commands that started strictly before the given time,
        ' comparing against the original value: at 5000 ms, entries at 1000 ms (2000 long) and
        ' 6000 ms (500 long) give 7000, and one starting exactly at 5000 is not counted.
        For Each nvcPosition In Me.NonVocalCommandPositions
            If nvcPosition.StartTimeMS < v_intMilliseconds Then
                intTime = intTime + nvcPosition.DurationMS
            End If
        Next
        ' Only a flag and a position are stored here; nothing is sent until the audio sending code
        ' reads them.
        m_blnSendEndSegmentWithNextAudioChunk = True
        m_intSendEndSegmentAudioPosMs = intTime
    End Sub

    'Anchor End Segment with audio chunk
    Public Sub SendEndSegmentWithAfterAudioChunk(v_intMilliseconds As Integer)

        ' Search for next nonvocal result for this position
        Dim intTime As Integer = v_intMilliseconds
        ' Uses the same adjustment as SendEndSegmentWithNextAudioChunk, so positions in both
        ' fields are measured on the same timeline.
        For Each nvcPosition In Me.NonVocalCommandPositions
            If nvcPosition.StartTimeMS < v_intMilliseconds Then
                intTime = intTime + nvcPosition.DurationMS
            End If
        Next
        ' Kept in separate fields from the next-chunk request, so both kinds of end-segment
        ' request can be pending at once.
        m_blnSendEndSegmentWithAfterAudioChunk = True
        m_intSendEndSegmentAfterAudioPosMs = intTime
    End Sub

End Class
