' Streams dictation results from a server over a secure WebSocket and republishes them as events.
' StartDictationObserver stores the connection settings and opens the socket on a separate thread.
' Once the socket opens, a start-dictation request is sent and a handler thread is started. The
' socket's message callback logs each raw JSON message and queues it under a lock. The handler
' thread dequeues and deserializes each message, turns error reasons, preview text and stable text
' into events, and starts a periodic heartbeat on the first text message. The loop ends on final
' stable text, an error reason, the stop flag, or a closed socket with an empty queue.
Imports Newtonsoft.Json
Imports WebSocket4Net
Imports SuperSocket.ClientEngine
Imports SuperSocket.ClientEngine.Proxy

Public Class clsWirelessMicrophoneWebsocketDictation

    ''' <summary>
    ''' Preview text arrives in the second argument with final False, and stable text in the first.
    ''' Final True marks the end of the dictation, including the empty-string end raised after an
    ''' unrecognised error reason or a close without final text.
    ''' </summary>
    Public Event WirelessMicrophoneWebsocketDictationTranscribedTextReceivedInternal(ByVal v_strTranscribedText As String, ByVal v_strPreviewText As String, ByVal v_blnFinalText As Boolean, ByVal v_strDictationID As String)
    ''' <summary>
    ''' Raised from the handler thread when the server reports AUTH_FAILED; the handler then ends
    ''' without raising a final text event.
    ''' </summary>
    Public Event WirelessMicrophoneWebsocketDictationUnauthorizedExceptionInternal()
    ''' <summary>
    ''' Raised through ProcessFastDictationError; every shown call passes True as the first
    ''' argument.
    ''' </summary>
    Public Event WirelessMicrophoneWebsocketDictationOnErrorInternal(ByVal v_blnWebException As Boolean, ByVal v_exException As Exception)

    ''' <summary>
    ''' Sent as apiVersion in both the start-dictation message and each heartbeat.
    ''' </summary>
    Private Const WEB_SOCKET_API_VERSION As String = "1.0"

    Private m_clsMXLogging As MXLOGGING.clsLogging
    ''' <summary>
    ''' Raw JSON strings handed from the socket callback to the handler thread; enqueue, dequeue and
    ''' clear lock on the queue itself.
    ''' </summary>
    Private m_queMessages As New Queue(Of String)
    Private m_thrMessageHandlerThread As Threading.Thread
    ''' <summary>
    ''' Restarted just before each heartbeat is sent and read by onMessage when a heartbeat reply
    ''' arrives, so it times only the latest heartbeat.
    ''' </summary>
    Private m_swHeartBeatTime As New Stopwatch
    ''' <summary>
    ''' Reset when the handler starts and set when it ends on AUTH_FAILED or an unrecognised error
    ''' reason.
    ''' </summary>
    Private m_blnErrorFromJsonMessage As Boolean = False
    ''' <summary>
    ''' Taken from the id of the first TEXT message and stamped on heartbeats and events; events
    ''' raised before any text carry whatever value it already holds.
    ''' </summary>
    Private m_strDictationID As String = ""
    ''' <summary>
    ''' Set by ProcessFastDictationError and checked on each pass of the handler loop; cleared when
    ''' a new connection starts.
    ''' </summary>
    Private m_blnStopThreadProcessing As Boolean = False

    ' Set up heartbeat ping functionality
    Private WithEvents m_timHeartBeatTimer As New Timers.Timer
    ''' <summary>
    ''' Incremented before each heartbeat, so the first heartbeat of a new instance carries 1.
    ''' </summary>
    Private m_intHeartBeatSequenceNumber As Integer = 0
    ''' <summary>
    ''' Maps heartbeat sequence number to its send time in Unix milliseconds, so a reply echoing the
    ''' number can be timed.
    ''' </summary>
    Private m_dicHeartBeatTimestamps As New Dictionary(Of Integer, Long)

    ''' <summary>
    ''' Set by onClose; the handler exits only once this is true and the queue is empty, so already
    ''' queued messages are still processed.
    ''' </summary>
    Private m_blnClosed As Boolean = False
    Private m_strObserverID As String
    Private m_strUserID As String
    Private m_strPassword As String
    Private m_strServer As String
    ''' <summary>
    ''' When not empty, it is sent as apikey with an empty authorization instead of the password.
    ''' </summary>
    Private m_strBearerToken As String
    ''' <summary>
    ''' An empty address means the socket connects without a proxy.
    ''' </summary>
    Private m_strProxyAddress As String
    Private m_intProxyPort As Integer
    Private m_strExternalID As String
    Private WithEvents m_wbsWebSocket As WebSocket4Net.WebSocket

    ''' <summary>
    ''' Holds the most recently deserialized message on the handler thread.
    ''' </summary>
    Private _clsWebSocketMessage As New clsWebSocketMessage

    ''' <summary>
    ''' Restarted when a connection begins; onMessage logs its elapsed milliseconds at the
    ''' start-dictation reply and at the first preview text.
    ''' </summary>
    Private m_swStartTime As New Stopwatch
    ''' <summary>
    ''' While true, the next preview text logs the elapsed start time and then clears it.
    ''' </summary>
    Private m_blnWaitingForInitialText As Boolean = False

    Public Sub New(ByRef r_clsMXLogging As MXLOGGING.clsLogging)

        m_clsMXLogging = r_clsMXLogging
    End Sub

    ''' <summary>
    ''' Returns True as soon as the connect thread starts, without waiting for the connection; later
    ''' failures arrive as events. False means storing settings or starting the thread threw.
    ''' </summary>
    Public Function StartDictationObserver(ByVal v_strObserverID As String, ByVal v_strUserID As String, ByVal v_strPassword As String, ByVal v_strServer As String, ByVal v_strBearerToken As String, ByVal v_strProxyAddress As String, ByVal v_intProxyPort As Integer, ByVal v_strExternalID As String) As Boolean

        Try
            m_clsMXLogging.UpdateActivityLog(922431, "Enter", 3, )
            m_strObserverID = v_strObserverID
            m_strUserID = v_strUserID
            m_strPassword = v_strPassword
            m_strServer = v_strServer
            m_strBearerToken = v_strBearerToken
            m_strProxyAddress = v_strProxyAddress
            m_intProxyPort = v_intProxyPort
            m_strExternalID = v_strExternalID
            ' Connecting on a separate thread keeps the caller from blocking on socket setup.
            Dim thrStartDictationObserverThread As New Threading.Thread(AddressOf StartDictationObserverThreaded)
            thrStartDictationObserverThread.Start()
            m_clsMXLogging.UpdateActivityLog(922431, "Exit", 3, )
            Return True

        Catch objException As Exception
            m_clsMXLogging.UpdateActivityLog(922440, "Error occurred while starting dictation observer. " & objException.Message.ToString, 1, objException, )
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resets the per-connection state, then builds and opens the socket; the Opened,
    ''' MessageReceived, Error and Closed handlers carry on from there.
    ''' </summary>
    Private Sub StartDictationObserverThreaded()
        SyncLock m_queMessages
            ' Drops messages left from an earlier dictation so the new handler thread does not
            ' process them.
            m_queMessages.Clear()
        End SyncLock
        m_blnClosed = False
        m_blnStopThreadProcessing = False
        m_swStartTime.Restart()

        m_wbsWebSocket = New WebSocket4Net.WebSocket("wss://" & m_strServer.Replace("https://", "") & ":443/wsapi/v2/wsrouter/" & m_strObserverID, "", Nothing, Nothing, "", "", WebSocketVersion.Rfc6455, Nothing, Security.Authentication.SslProtocols.Tls12, 0)

        ' Set up proxy if needed
        If m_strProxyAddress <> "" Then
            ' Parse throws for a host name, so the catch falls back to a DnsEndPoint resolved by
            ' name with the same port.
            Try   'Attempt to create a proxy Ip address for an IP Address
                Dim objProxyAddress = New Net.IPEndPoint(Net.IPAddress.Parse(m_strProxyAddress), m_intProxyPort)
                m_wbsWebSocket.Proxy = New HttpConnectProxy(objProxyAddress)

            Catch objException As Exception
                m_wbsWebSocket.Proxy = New HttpConnectProxy(New System.Net.DnsEndPoint(m_strProxyAddress, m_intProxyPort))
            End Try
        End If

        m_wbsWebSocket.Open()
    End Sub

    ''' <summary>
    ''' Sends the start request first, then starts the handler; messages arriving in between are
    ''' queued by onMessage, so none are lost.
    ''' </summary>
    Private Sub onOpen(ByVal sender As Object, ByVal e As EventArgs) Handles m_wbsWebSocket.Opened

        Dim clsStartDictationMessage As New clsWebSocketMessage()
        clsStartDictationMessage.apiVersion = WEB_SOCKET_API_VERSION
        clsStartDictationMessage.method = "STARTDICTATION"
        clsStartDictationMessage.params.id = m_strUserID
        ' A bearer token selects API-key authentication; otherwise the password goes in
        ' authorization.
        If m_strBearerToken <> "" Then  ' cloud
            clsStartDictationMessage.params.authorization = ""
            clsStartDictationMessage.params.apikey = m_strBearerToken
        Else    ' password authentication
            clsStartDictationMessage.params.authorization = m_strPassword
        End If

        clsStartDictationMessage.params.externalId = m_strExternalID

        ' The selection offset of 5 equals the length of the five-character context text "word ".
        clsStartDictationMessage.params.snsContext.dictationContextText = "word "
        clsStartDictationMessage.params.snsContext.selectionOffset = 5
        clsStartDictationMessage.params.snsContext.selectionEndIndex = 0

        Dim strJson As String = JsonConvert.SerializeObject(clsStartDictationMessage)
        m_wbsWebSocket.Send(strJson)

        ' The handler starts only after the socket opens, so a socket that never opens has no
        ' handler; onError covers that case.
        m_thrMessageHandlerThread = New Threading.Thread(AddressOf MessageHandlerThread)
        m_thrMessageHandlerThread.Start()

        clsStartDictationMessage = Nothing
    End Sub

    ''' <summary>
    ''' Called once directly when the first TEXT message arrives, then by the timer every 5000 ms.
    ''' </summary>
    Public Sub HeartBeatTimer() Handles m_timHeartBeatTimer.Elapsed
        Try
            m_clsMXLogging.UpdateActivityLog(922441, "Sending heartbeat message.", 4, )
            m_intHeartBeatSequenceNumber += 1
            Dim clsHeartBeatMessage As New clsWebSocketMessage()
            clsHeartBeatMessage.apiVersion = WEB_SOCKET_API_VERSION
            clsHeartBeatMessage.method = "HEARTBEAT"
            clsHeartBeatMessage.id = m_strDictationID
            clsHeartBeatMessage.heartbeatData.sequenceNumber = m_intHeartBeatSequenceNumber
            ' Milliseconds since the Unix epoch in UTC; for example, 1.5 seconds after the epoch
            ' gives 1500.
            clsHeartBeatMessage.heartbeatData.clientSentMilliseconds = CLng((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalMilliseconds)
            ' Recorded before sending so the reply can be matched. Add throws on a repeated key,
            ' and the catch below then skips the send.
            m_dicHeartBeatTimestamps.Add(m_intHeartBeatSequenceNumber, clsHeartBeatMessage.heartbeatData.clientSentMilliseconds)

            Dim strJson As String = JsonConvert.SerializeObject(clsHeartBeatMessage)
            ' Restarted right before Send, so the timing logged in onMessage excludes
            ' serialization.
            m_swHeartBeatTime.Restart()
            m_wbsWebSocket.Send(strJson)
            m_clsMXLogging.UpdateActivityLog(922442, "Heartbeat message sent. Sequence:=" & m_intHeartBeatSequenceNumber & " Timestamp:=" & clsHeartBeatMessage.heartbeatData.clientSentMilliseconds, 4, )
        Catch objException As Exception
            ' Failures, including a send on a closed socket, are logged and swallowed, so the
            ' timer keeps firing.
            m_clsMXLogging.UpdateActivityLog(922443, "Error sending heartbeat message.", 1, )
        End Try
    End Sub

    ''' <summary>
    ''' Sets the stop flag before raising the event, so a running handler loop ends on its next
    ''' pass.
    ''' </summary>
    Private Sub ProcessFastDictationError(ByVal v_blnWebException As Boolean, ByVal v_exException As Exception)

        m_blnStopThreadProcessing = True
        RaiseEvent WirelessMicrophoneWebsocketDictationOnErrorInternal(v_blnWebException, v_exException)
    End Sub

    ''' <summary>
    ''' Sole consumer of the message queue; polls every 50 ms when the queue is empty.
    ''' </summary>
    Private Sub MessageHandlerThread()
        Dim blnWebSocketClosed As Boolean = False
        m_blnErrorFromJsonMessage = False
        Dim blnStableTextReceived As Boolean = False

        ' Error branches leave the whole method with Exit Sub, skipping the empty final text event
        ' at the end.
        While blnWebSocketClosed = False And Not m_blnStopThreadProcessing
            ' Process messages queued from websocket
            Dim strQueuedMessage As String = Nothing
            SyncLock m_queMessages
                If m_queMessages.Count > 0 Then strQueuedMessage = m_queMessages.Dequeue
            End SyncLock
            If strQueuedMessage IsNot Nothing Then
                _clsWebSocketMessage = JsonConvert.DeserializeObject(strQueuedMessage, GetType(clsWebSocketMessage))
                ' SNS Indexing Server is being a bit overly sensitive on this checking additional reason and switching on that then assuming an error for now
                If _clsWebSocketMessage.[Error].reason <> "" Then
                    m_clsMXLogging.UpdateActivityLog(922444, "Websocket Error: Reason:=" & _clsWebSocketMessage.[Error].reason & " Message:=" & _clsWebSocketMessage.[Error].message, 1)
                    If _clsWebSocketMessage.[Error].reason = "AUTH_FAILED" Then
                        m_blnErrorFromJsonMessage = True
                        RaiseEvent WirelessMicrophoneWebsocketDictationUnauthorizedExceptionInternal()
                        Exit Sub
                    Else
                        ' Resource-limit, silence and unintelligible-audio reasons each report
                        ' through ProcessFastDictationError on a new thread, with the reason text
                        ' as the inner exception's message.
                        If _clsWebSocketMessage.[Error].reason = "TOO_MANY_REQUEST" Or _clsWebSocketMessage.[Error].reason = "VIOLATED_POLICY" Then
                            Dim exResourceLimit As New Exception("WebSocket server resources limit", New Exception(_clsWebSocketMessage.[Error].reason))
                            Dim thrProcessError As New Threading.Thread(Sub() ProcessFastDictationError(True, exResourceLimit))
                            thrProcessError.Start()
                            Exit Sub
                        Else
                            If _clsWebSocketMessage.[Error].reason = "TOO_MUCH_SILENCE" Then
                                Dim exTooMuchSilence As New Exception("WebSocket too much silence", New Exception(_clsWebSocketMessage.[Error].reason))
                                Dim thrProcessError As New Threading.Thread(Sub() ProcessFastDictationError(True, exTooMuchSilence))
                                thrProcessError.Start()
                                Exit Sub
                            Else
                                If _clsWebSocketMessage.[Error].reason = "UNINTELLIGIBLE_AUDIO" Then
                                    Dim exUnintelligibleAudio As New Exception("WebSocket unintelligible audio", New Exception(_clsWebSocketMessage.[Error].reason))
                                    Dim thrProcessError As New Threading.Thread(Sub() ProcessFastDictationError(True, exUnintelligibleAudio))
                                    thrProcessError.Start()
                                    Exit Sub
                                Else
                                    ' Any other reason ends the dictation with an empty final
                                    ' text, as a normal end would.
                                    RaiseEvent WirelessMicrophoneWebsocketDictationTranscribedTextReceivedInternal("", "", True, m_strDictationID)
                                    m_blnErrorFromJsonMessage = True
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If
                Else    ' No websocket error detected
                    Select Case _clsWebSocketMessage.method
                        ' The server's acknowledgement needs no action here; onMessage already
                        ' logged its timing.
                        Case "STARTDICTATION"
                            'do nothing
                        Case "HEARTBEAT"
                            Try
                                Dim client_receive_time As Long = CLng((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalMilliseconds)
                                ' A reply whose sequence number was never recorded throws
                                ' KeyNotFoundException, which is swallowed so the loop continues.
                                Dim client_send_time As Long = m_dicHeartBeatTimestamps(_clsWebSocketMessage.heartbeatData.sequenceNumber)
                                m_clsMXLogging.UpdateActivityLog(922445, "Heartbeat response received. Time between send and receive:=" & client_receive_time - client_send_time & " milliseconds.", 4, )
                            Catch ex As Exception

                            End Try
                        Case "TEXT"
                            ' The first TEXT message supplies the dictation id heartbeats need, so
                            ' heartbeats start here: one at once, then every 5000 ms. Enabled then
                            ' stays true, so later TEXT messages skip this.
                            If m_timHeartBeatTimer.Enabled = False Then
                                m_strDictationID = _clsWebSocketMessage.id
                                HeartBeatTimer()
                                m_timHeartBeatTimer.Interval = 5000
                                m_timHeartBeatTimer.Enabled = True
                                m_timHeartBeatTimer.Start()
                            End If
                            If _clsWebSocketMessage.data.text <> "" Then
                                ' Turns two line breaks before "]" or after "_" into the word
                                ' "paragraph"; for example, "x_" followed by two line feeds
                                ' becomes "x_paragraph".
                                _clsWebSocketMessage.data.text = _clsWebSocketMessage.data.text.Replace(vbLf & vbLf & "]", "paragraph]")
                                _clsWebSocketMessage.data.text = _clsWebSocketMessage.data.text.Replace("_" & vbLf & vbLf, "_paragraph")
                            End If

                            ' Text from SNS isHypothesisText or StableText
                            If _clsWebSocketMessage.data.kind = "HYPOTHESISTEXT" Then
                                RaiseEvent WirelessMicrophoneWebsocketDictationTranscribedTextReceivedInternal("", _clsWebSocketMessage.data.text, False, m_strDictationID)
                            Else  ' StableText Check and send to client
                                ' textDone marks the last stable text: it is raised with final
                                ' True and the loop ends after this pass.
                                If _clsWebSocketMessage.data.textDone = True Then
                                    blnStableTextReceived = True
                                    blnWebSocketClosed = True
                                    RaiseEvent WirelessMicrophoneWebsocketDictationTranscribedTextReceivedInternal(_clsWebSocketMessage.data.text, "", True, m_strDictationID) ' Last Word - Transcribe into recording
                                Else
                                    RaiseEvent WirelessMicrophoneWebsocketDictationTranscribedTextReceivedInternal(_clsWebSocketMessage.data.text, "", False, m_strDictationID) ' Normal stable text
                                End If
                            End If
                        Case Else
                            ' Other methods are read and otherwise ignored.
                            Dim response = _clsWebSocketMessage.method
                    End Select
                End If
            Else    ' no messages in the msg queue
                ' Sleep between queue reads
                Threading.Thread.Sleep(50)
            End If

            ' Check to see if web socket has been closed
            If m_blnClosed Then
                ' Exits only once the queue is drained, so messages received before the close are
                ' still raised.
                If m_queMessages.Count = 0 Then 'No more messages to process exit loop
                    m_clsMXLogging.UpdateActivityLog(922446, "Connection closed and no more messages to process", 4, )
                    Exit While
                End If
            End If
        End While

        ' Reached when the loop ends by close or stop flag without a textDone message, so
        ' listeners still see the dictation finish.
        If Not blnStableTextReceived Then
            'This is to notify fast dictation that there is no transcript resolved so sending a StableText event with empty string.
            RaiseEvent WirelessMicrophoneWebsocketDictationTranscribedTextReceivedInternal("", "", True, m_strDictationID)
        End If
    End Sub

    ''' <summary>
    ''' Runs on the socket's thread. It parses only to log the text, logs timing, then queues the
    ''' raw message for the handler. Parse failures are ignored, so the message is still queued.
    ''' </summary>
    Private Sub onMessage(ByVal sender As Object, ByVal msgReceived As MessageReceivedEventArgs) Handles m_wbsWebSocket.MessageReceived
        Try
            Dim strText As String = String.Empty
            Try
                Dim clsReceivedMessage As New clsWebSocketMessage()
                clsReceivedMessage = JsonConvert.DeserializeObject(msgReceived.Message, GetType(clsWebSocketMessage))
                strText = clsReceivedMessage.data.text
            Catch ex As Exception

            End Try

            ' Checks run on the raw JSON in this order, so a message containing several of these
            ' words is logged under the first one that matches.
            If msgReceived.Message.Contains("STABLETEXT") Then
                ' At log level 5 the whole raw message is logged; otherwise only the extracted
                ' text, at level 2.
                If m_clsMXLogging.LogLevel = 5 Then
                    m_clsMXLogging.UpdateActivityLog(922447, "Text Data Received from Server: " & msgReceived.Message.ToString, 5, )
                Else
                    m_clsMXLogging.UpdateActivityLog(922448, "Text Received from Server: " & strText, 2, )
                End If
            ElseIf msgReceived.Message.Contains("HYPOTHESISTEXT") Then
                If m_clsMXLogging.LogLevel = 5 Then
                    m_clsMXLogging.UpdateActivityLog(922449, "Preview Data Received from Server: " & msgReceived.Message.ToString, 5, )
                Else
                    m_clsMXLogging.UpdateActivityLog(922450, "Preview Text Received from Server: " & strText, 2, )
                End If

                If m_blnWaitingForInitialText Then
                    m_clsMXLogging.UpdateActivityLog(922451, "Performance Check: Time from start of communication to initial text: " & m_swStartTime.ElapsedMilliseconds & " ms", 2, )
                    m_blnWaitingForInitialText = False
                End If
            ElseIf msgReceived.Message.Contains("STARTDICTATION") Then

                m_clsMXLogging.UpdateActivityLog(922452, "Performance Check: Time from start of communication to start dictation message: " & m_swStartTime.ElapsedMilliseconds & " ms", 2, )

                If m_clsMXLogging.LogLevel = 5 Then
                    m_clsMXLogging.UpdateActivityLog(922453, "Dictation Started on Server: " & msgReceived.Message.ToString, 5, )
                Else
                    m_clsMXLogging.UpdateActivityLog(922454, "Dictation Started on Server", 2, )
                End If
            Else
                If m_clsMXLogging.LogLevel = 5 Then
                    m_clsMXLogging.UpdateActivityLog(922455, "Data Received from Server:" & msgReceived.Message.ToString, 5, )
                Else
                    m_clsMXLogging.UpdateActivityLog(922456, "Data Received from Server", 2, )
                End If
            End If


            ' Checked apart from the chain above, so a heartbeat reply is timed whichever branch
            ' logged it.
            If msgReceived.Message.Contains("HEARTBEAT") Then
                m_clsMXLogging.UpdateActivityLog(922457, "Performance Check: Heartbeat response: " & m_swHeartBeatTime.ElapsedMilliseconds & " ms", 2, )
            End If

            ' Enqueued last, after logging; this lock pairs with the handler's dequeue.
            SyncLock m_queMessages
                m_queMessages.Enqueue(msgReceived.Message)
            End SyncLock

        Catch objException As Exception
            m_clsMXLogging.UpdateActivityLog(922458, "Error processing Wireless Microphone WebSocket message" & objException.Message.ToString, 1, objException, )
            m_clsMXLogging.UpdateActivityLog(922459, "Exit", 5, )
        End Try
    End Sub

    Private Sub onError(ByVal sender As Object, ByVal e As SuperSocket.ClientEngine.ErrorEventArgs) Handles m_wbsWebSocket.Error
        ' Only a socket that never opened is reported, as no handler thread runs to end the
        ' dictation. Once open, the handler thread ends it with a final text, and WebSocket4Net
        ' also raises errors on a normal close and on heartbeats sent after it.
        If m_wbsWebSocket.State = WebSocketState.Connecting Then
            ProcessFastDictationError(True, e.Exception)
        End If
    End Sub

    ''' <summary>
    ''' Only sets the flag; the handler thread drains the queue before it exits.
    ''' </summary>
    Private Sub onClose(ByVal sender As Object, ByVal e As EventArgs) Handles m_wbsWebSocket.Closed
        m_blnClosed = True
    End Sub
End Class
