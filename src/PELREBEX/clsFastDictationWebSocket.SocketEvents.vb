Imports WebSocket4Net
Imports SuperSocket.ClientEngine
Imports Newtonsoft.Json
Imports System.Text
Imports System.Text.RegularExpressions

Imports System.IO

Partial Public Class clsFastDictationWebSocket


#Region "Event Handlers"
    ''' <summary>
    ''' Streams audio in one of three modes: live from m_clsRaldeRen when no file is set and playback
    ''' is off, a replay driven by a parsed log file when m_blnUsePlaybackMode is set, or a whole
    ''' audio file otherwise. It then waits for the dictation ID and sends CANCEL or AUDIODONE. The
    ''' Finally block clears m_blnChunkingAudio and SendingAudioInProcess on every exit, including
    ''' the early Exit Sub paths.
    ''' </summary>
    Private Sub ChunkAudioByteThreaded()


        Try

            m_clsMXLogging.UpdateActivityLog(921047, "Enter", 3, 4)

            Dim blnAudioSendComplete As Boolean = False

            Dim blnStopAudioReceived As Boolean = False

            ' Counts only bytes sent in live mode, and decides between CANCEL and AUDIODONE when
            ' the device stops. Bytes sent by the short single-click branch are not added.
            Dim intAudioLengthInBytes As Integer = 0

            Dim fabytAudioChunk As Byte()

            Dim msgAudioDone As clsWebSocketMessage

            Dim aryAudioFileData As Byte() = Nothing
            '******* dev/test block read file
            If Not m_strAudioFileToProcess = "" Then
                ' The whole file is held in memory, and both file mode and playback mode slice
                ' their chunks out of this array. Playback mode needs this file set as well.
                aryAudioFileData = File.ReadAllBytes(m_strAudioFileToProcess)
            End If
            '*******

            Dim intNumOfBytesSent As Long = 0
            Dim intNumOfBytesRead As Long = 0
            Dim intNumOfBytesToReadFromFile As Long = m_shtAudioChunkSize
            ' Running total of playback delays in milliseconds, used as the position of replayed
            ' boundary requests.
            Dim lngSendDelay As Long = 0
            Dim intCurrentChunkNumber As Integer = 0

            m_blnChunkingAudio = True

            'Chunking process needs to wait until start response has been sent
            '****************************************************
            '************* WebM audio is data blobs with a static length. We can not look at the first 500ms as done with ogg
            Dim shtMinEdlAudioBytes As Short = 0

            ' Live audio whose total sent bytes stay under this limit ends with CANCEL instead of
            ' AUDIODONE. The limit is 1500 bytes for WebM and 300 * 16 = 4800 bytes otherwise.
            If m_blnUseWebmAudio Then
                shtMinEdlAudioBytes = 1500
            Else
                shtMinEdlAudioBytes = 300 * 16
            End If
            '****************************************************

            'if we have an audio file to process AND this is not a SRM playback (if used m_blnPlaybackLoggedAudioOnly we will process wihin the message handler)
            If m_strAudioFileToProcess = "" And m_blnUsePlaybackMode = False Then

                ' Both exit flags are checked only at the top of each pass, so a stop or close
                ' takes effect after the current send and sleep finish.
                While blnAudioSendComplete = False And m_blnStopThreadProcessing = False

                    If m_clsRaldeRen Is Nothing Then
                        m_clsMXLogging.UpdateActivityLog(921247, "RaldeRen object is nothing, exiting audio chunking thread.", 1, 4)
                        Exit Sub
                    End If

                    If m_blnClosed = True Then
                        m_clsMXLogging.UpdateActivityLog(921248, "Websocket was closed, exiting audio chunking thread.", 1, 4)
                        Exit Sub
                    End If

                    ' A JSON error leaves the loop rather than the method, so the CANCEL below is
                    ' still sent. A closed socket or a missing audio object exits the method and
                    ' sends nothing more.
                    If m_blnErrorFromJsonMessage Then
                        m_clsMXLogging.UpdateActivityLog(921250, "Websocket received json error message from nVoq, exiting audio chunking thread.", 1, 4)
                        Exit While
                    End If

                    'If we need to send an end segment request and have not sent audio yet, we send a boundary request to nVoq before sending audio
                    If m_blnSendEndSegmentWithNextAudioChunk = True Then
                        ' Sent before the next chunk is read, so on the socket the boundary comes
                        ' ahead of that chunk.
                        SendEndSegmentRequest(m_intSendEndSegmentAudioPosMs)
                        m_blnSendEndSegmentWithNextAudioChunk = False
                    End If

                    'Get Next Audio Chunk
                    fabytAudioChunk = m_clsRaldeRen.GetData(0)

                    ' Empty data ends the stream only when the device is Stopped or Listening.
                    ' Empty data in any other state is treated as a gap and polled again after 50
                    ' ms.
                    If fabytAudioChunk.Length = 0 And (m_clsRaldeRen.DeviceAudioState = RALDEREN.Globals.AudioState.Stopped Or m_clsRaldeRen.DeviceAudioState = RALDEREN.Globals.AudioState.Listening) Then

                        m_clsMXLogging.UpdateActivityLog(921122, "GetData Returned no audio data and is stopped", 4, 4)
                        SendingAudioInProcess = False
                        RaiseEvent FastDictationSetLocked()

                        blnAudioSendComplete = True

                        ' Example: without WebM, a recording that sent 4000 bytes before stopping
                        ' is under 4800 and ends with CANCEL.
                        If intAudioLengthInBytes < shtMinEdlAudioBytes Then
                            m_clsMXLogging.UpdateActivityLog(921249, "Aborting Send of Audio, Audio stopped and too few bytes recorded", 4, 4)
                            blnStopAudioReceived = True
                        End If

                    ElseIf fabytAudioChunk.Length <> 0 Then
                        'Send Audio To Job
                        m_clsMXLogging.UpdateActivityLog(921116, "Streaming " & fabytAudioChunk.Length.ToString & " bytes of Audio to Server, Total Bytes Sent Already:=" & intAudioLengthInBytes.ToString, 3, 4)
                        ' This is the first chunk, and it arrived after the device had already
                        ' stopped, as with a quick single click. It is measured on its own against
                        ' the minimum rather than as part of a running total.
                        If intAudioLengthInBytes = 0 AndAlso (m_clsRaldeRen.DeviceAudioState = RALDEREN.Globals.AudioState.Stopped Or m_clsRaldeRen.DeviceAudioState = RALDEREN.Globals.AudioState.Listening) Then
                            'handle audio for a fast sindle click
                            If fabytAudioChunk.Length < shtMinEdlAudioBytes Then
                                'do not send audio to nVoq and return
                                m_clsMXLogging.UpdateActivityLog(921246, "Aborting Send of Audio, Audio stopped and too few bytes recorded", 4, 4)

                                'This is to work with our simulation test mode. In simulation mode we expect send audio followed by cancel
                                '*********************
                                'send the audio back to the simulation test
                                If Not m_wbsWebSocket Is Nothing Then
                                    ' The short audio is still sent so the simulation test
                                    ' receives it before the CANCEL. It is not counted in
                                    ' intAudioLengthInBytes.
                                    If fabytAudioChunk.Length > 0 Then
                                        m_wbsWebSocket.Send(fabytAudioChunk, 0, fabytAudioChunk.Length)
                                        Threading.Thread.Sleep(100)
                                    End If
                                End If
                                '*********************

                                SendingAudioInProcess = False
                                RaiseEvent FastDictationSetLocked()

                                blnAudioSendComplete = True
                                blnStopAudioReceived = True
                            Else
                                'Do normal audio processing
                                If Not m_wbsWebSocket Is Nothing Then
                                    m_clsMXLogging.UpdateActivityLog(921717, "Sending audio", 5, 4)
                                    m_wbsWebSocket.Send(fabytAudioChunk, 0, fabytAudioChunk.Length)
                                    ' The 100 ms pause after each send paces the live stream. When
                                    ' m_wbsWebSocket is Nothing the chunk is neither sent nor
                                    ' counted.
                                    Threading.Thread.Sleep(100)
                                    intAudioLengthInBytes = intAudioLengthInBytes + fabytAudioChunk.Length
                                End If
                            End If
                        Else
                            'Do normal audio processing
                            If Not m_wbsWebSocket Is Nothing Then
                                m_clsMXLogging.UpdateActivityLog(921717, "Sending audio", 5, 4)
                                m_wbsWebSocket.Send(fabytAudioChunk, 0, fabytAudioChunk.Length)
                                Threading.Thread.Sleep(100)
                                intAudioLengthInBytes = intAudioLengthInBytes + fabytAudioChunk.Length
                            End If
                        End If

                        'If an end segment request was received at an audio location that we have already finished sending, we send a boundary request to nVoq after sending audio
                        If m_blnSendEndSegmentWithAfterAudioChunk = True Then
                            ' Sent after the chunk, so on the socket the boundary follows audio
                            ' already sent.
                            SendEndSegmentRequest(m_intSendEndSegmentAfterAudioPosMs)
                            m_blnSendEndSegmentWithAfterAudioChunk = False
                        End If


                    Else 'fabytAudioChunk.Length = 0 and audio is not stopped

                        ' The state name is used only in the log message and does not change
                        ' control flow.
                        Dim strCurrentState As String = ""
                        Select Case m_clsRaldeRen.DeviceAudioState
                            Case RALDEREN.Globals.AudioState.Idle
                                strCurrentState = "Idle"
                            Case RALDEREN.Globals.AudioState.Monitoring
                                strCurrentState = "Monitoring"
                            Case RALDEREN.Globals.AudioState.Playing
                                strCurrentState = "Playing"
                            Case RALDEREN.Globals.AudioState.Recording
                                strCurrentState = "Recording"
                            Case RALDEREN.Globals.AudioState.RequestStart
                                strCurrentState = "RequestedStart"
                            Case RALDEREN.Globals.AudioState.RequestStop
                                strCurrentState = "RequestedStop"
                            Case RALDEREN.Globals.AudioState.Stopped
                                strCurrentState = "Stopped"
                            Case RALDEREN.Globals.AudioState.Winding
                                strCurrentState = "Winding"
                            Case RALDEREN.Globals.AudioState.Listening
                                strCurrentState = "Listening"
                            Case Else
                                strCurrentState = "Unknown"
                        End Select

                        m_clsMXLogging.UpdateActivityLog(921123, "GetData Returned no audio data but is not stopped. Current state:=" & strCurrentState, 4, 4)
                        ' Poll interval while recording goes on but no data has been buffered yet.
                        Threading.Thread.Sleep(50)
                    End If
                End While

            ElseIf m_blnUsePlaybackMode Then
                'playback of download files
                'load code playback file into memory and play it. This is just designed for quick reinactment needs and only works with 1 audio file.
                ' you can not pass an audio file and this playback file
                'using audio files under 2MB in size becuase the file is read into memory at once
                'This code can not effectively playback more than one file
                Dim strPlaybackFile As String = m_strAudioFileToProcess.Replace(".ogg", ".cpb").Replace(".webm", ".cpb")
                ' The playback log path is the audio file path with .ogg or .webm replaced by
                ' .cpb, so both files must share one base name and folder.
                Dim srPlaybackFile As New StreamReader(New FileStream(strPlaybackFile, FileMode.Open, FileAccess.Read))

                m_clsMXLogging.UpdateActivityLog(922485, "Loading playback file into memory", 5, 4)

                Dim lstPlaybackLines As New List(Of String)
                ' Peek returns -1 at end of stream, so every line is read, including a last line
                ' without a newline.
                Try
                    While Not srPlaybackFile.Peek = -1
                        lstPlaybackLines.Add(srPlaybackFile.ReadLine())
                    End While
                Finally
                    srPlaybackFile.Close()
                End Try

                ' These three arrays run parallel to the log lines: one delay, one chunk size and
                ' one boundary flag per line.
                Dim aryDelayMs(lstPlaybackLines.Count - 1) As Long
                Dim aryChunkSizes(lstPlaybackLines.Count - 1) As Short
                Dim aryIsBoundaryRequest(lstPlaybackLines.Count - 1) As Boolean
                Dim dtePreviousTime As DateTime = Nothing

                m_clsMXLogging.UpdateActivityLog(922486, "Parsing and building sequence arrays from playback file log entries", 5, 4)

                ' The CShort conversions cap the file at 32767 lines, each chunk size at 32767
                ' bytes, and the search positions at 32767 characters. Larger values throw
                ' OverflowException, which the outer Catch handles.
                For shtLine As Short = 0 To CShort(lstPlaybackLines.Count - 1)
                    If lstPlaybackLines(shtLine).Contains(".SendEndSegmentRequest]") Then
                        aryIsBoundaryRequest(shtLine) = True
                    Else
                        aryIsBoundaryRequest(shtLine) = False
                    End If

                    Dim strTime As String = ""
                    Dim strChunkSize As String = ""

                    ' Characters 12 to 23 of every line must hold a time CDate can parse.
                    strTime = lstPlaybackLines(shtLine).Substring(12, 12)
                    Dim dteCurrentTime As DateTime = CDate(strTime)

                    If shtLine = 0 Then
                        aryDelayMs(shtLine) = 0
                    Else
                        ' The delay for a line is the gap since the previous line, so two lines
                        ' logged 0.25 s apart give 250. The first line always gets 0.
                        Dim tsElapsed As TimeSpan = dteCurrentTime - dtePreviousTime
                        aryDelayMs(shtLine) = CLng(tsElapsed.TotalMilliseconds)
                    End If
                    dtePreviousTime = dteCurrentTime

                    ' The chunk size is the text between " Streaming " (11 characters) and the
                    ' next space. This matches the message logged for live streaming, so
                    ' "Streaming 3200 bytes of Audio" gives 3200. Boundary lines skip this parse.
                    Dim shtStreamingIndex As Short = CShort(lstPlaybackLines(shtLine).IndexOf(" Streaming "))
                    Dim shtSizeEndIndex As Short = CShort(lstPlaybackLines(shtLine).IndexOf(" ", shtStreamingIndex + 11))

                    If Not aryIsBoundaryRequest(shtLine) Then
                        strChunkSize = lstPlaybackLines(shtLine).Substring(shtStreamingIndex + 11, shtSizeEndIndex - shtStreamingIndex - 11)
                        aryChunkSizes(shtLine) = CShort(strChunkSize)
                    Else
                        aryChunkSizes(shtLine) = 0
                    End If
                Next

                srPlaybackFile.Close()

                ' The live boundary flags are cleared because in this mode boundaries come only
                ' from the log lines.
                m_blnSendEndSegmentWithNextAudioChunk = False
                m_blnSendEndSegmentWithAfterAudioChunk = False

                m_clsMXLogging.UpdateActivityLog(922488, "Starting the submission of sequence data from parsed playback file", 5, 4)

                While blnAudioSendComplete = False And m_blnStopThreadProcessing = False AndAlso intCurrentChunkNumber < aryDelayMs.Length

                    If m_blnClosed = True Then
                        m_clsMXLogging.UpdateActivityLog(922481, "Websocket was closed, exiting audio chunking thread.", 1, 4)
                        Exit Sub
                    End If

                    If m_blnErrorFromJsonMessage Then
                        m_clsMXLogging.UpdateActivityLog(922482, "Websocket received json error message from nVoq, exiting audio chunking thread.", 1, 4)
                        Exit While
                    End If

                    ' Each line waits for its recorded delay before acting, which reproduces the
                    ' logged timing between sends.
                    Threading.Thread.Sleep(CInt(aryDelayMs(intCurrentChunkNumber)))

                    If aryIsBoundaryRequest(intCurrentChunkNumber) Then
                        m_clsMXLogging.UpdateActivityLog(922484, "Sending end segment boundary request", 5, 4)
                        ' lngSendDelay holds only the sum of earlier delays. With delays 0, 100
                        ' and 250, a boundary on the third line is requested at 100 ms.
                        SendEndSegmentRequest(CInt(lngSendDelay))
                    Else
                        intNumOfBytesToReadFromFile = aryChunkSizes(intCurrentChunkNumber)

                        ' The slicing matches file mode, but each chunk takes the logged size.
                        ' Sending ends when the audio runs out, even if log lines remain.
                        If intNumOfBytesSent + intNumOfBytesToReadFromFile < aryAudioFileData.Length Then
                            intNumOfBytesRead = intNumOfBytesToReadFromFile
                            fabytAudioChunk = New Byte(CInt(intNumOfBytesRead - 1)) {}
                            Array.Copy(aryAudioFileData, intNumOfBytesSent, fabytAudioChunk, 0, fabytAudioChunk.Length)
                            intNumOfBytesSent = intNumOfBytesSent + intNumOfBytesRead
                        Else
                            intNumOfBytesRead = aryAudioFileData.Length - intNumOfBytesSent
                            fabytAudioChunk = New Byte(CInt(intNumOfBytesRead - 1)) {}
                            Array.Copy(aryAudioFileData, intNumOfBytesSent, fabytAudioChunk, 0, fabytAudioChunk.Length)
                            intNumOfBytesSent = intNumOfBytesSent + intNumOfBytesRead
                            blnAudioSendComplete = True
                        End If

                        m_clsMXLogging.UpdateActivityLog(922483, "Sending audio", 5, 4)
                        ' There is no sleep here; pacing comes only from the recorded delays.
                        m_wbsWebSocket.Send(fabytAudioChunk, 0, fabytAudioChunk.Length)
                    End If

                    lngSendDelay = lngSendDelay + aryDelayMs(intCurrentChunkNumber)
                    intCurrentChunkNumber = intCurrentChunkNumber + 1
                End While

            Else

                m_clsMXLogging.UpdateActivityLog(921531, "Chunking Audio To WebSocket From File:=" & m_strAudioFileToProcess, 2, 4)

                m_blnSendEndSegmentWithNextAudioChunk = False
                m_blnSendEndSegmentWithAfterAudioChunk = False

                ' The loop also ends once onError has set m_wbsWebSocket to Nothing.
                While (blnAudioSendComplete = False And m_blnStopThreadProcessing = False) AndAlso Not m_wbsWebSocket Is Nothing

                    If m_blnClosed = True Then
                        m_clsMXLogging.UpdateActivityLog(921532, "Websocket was closed, exiting audio chunking thread.", 1, 4)
                        Exit Sub
                    End If

                    If m_blnErrorFromJsonMessage Then
                        m_clsMXLogging.UpdateActivityLog(921533, "Websocket received json error message from nVoq, exiting audio chunking thread.", 1, 4)
                        Exit While
                    End If

                    'Read audio from file
                    If intNumOfBytesSent + intNumOfBytesToReadFromFile < aryAudioFileData.Length Then
                        'we can read at least one more chunk
                        intNumOfBytesRead = intNumOfBytesToReadFromFile
                        ' Example: a 10000-byte file with 4000-byte chunks sends 4000, 4000 and
                        ' then the last 2000. A remainder exactly one chunk long also goes through
                        ' the last-piece branch, so the loop always ends on the final bytes.
                        fabytAudioChunk = New Byte(CInt(intNumOfBytesRead - 1)) {}
                        Array.Copy(aryAudioFileData, intNumOfBytesSent, fabytAudioChunk, 0, fabytAudioChunk.Length)
                        intNumOfBytesSent = intNumOfBytesSent + intNumOfBytesRead

                    Else
                        'this is the last little piece to send
                        intNumOfBytesRead = aryAudioFileData.Length - intNumOfBytesSent
                        fabytAudioChunk = New Byte(CInt(intNumOfBytesRead - 1)) {}
                        Array.Copy(aryAudioFileData, intNumOfBytesSent, fabytAudioChunk, 0, fabytAudioChunk.Length)
                        intNumOfBytesSent = intNumOfBytesSent + intNumOfBytesRead
                        'we don't wait for stop audio to be recognided in classic mode (as we did in speech connect) becase we already know the entire length of the file.
                        blnAudioSendComplete = True
                    End If

                    'Send Audio To Job
                    m_wbsWebSocket.Send(fabytAudioChunk, 0, fabytAudioChunk.Length)
                    ' m_shtAudioSendRate is the pause in milliseconds between file chunks.
                    Threading.Thread.Sleep(m_shtAudioSendRate)


                End While
            End If

            'set up timer to shutdown thread if not responding or receiving messages
            If m_strAudioFileToProcess = "" Then
                'chunking audio from audio stream
                If m_blnCitrixAudio Then
                    ' The timeout is 300000 ms (5 minutes) when m_blnCitrixAudio is set and 8000
                    ' ms for other live audio. It counts from the moment all audio has been sent.
                    m_timCloseTimeoutTimer.Interval = 300000
                Else
                    m_timCloseTimeoutTimer.Interval = 8000
                End If
            Else
                'application test mode playing back audio file worst case scenario
                ' code Editor Jobs and building source files (e,g GenFast - senza openEDl) have taken more than 5 minutes and closed before returning all results
                'That is WAY too long to use for real mre life problems and must be replaced with a better solution
                m_timCloseTimeoutTimer.Interval = 300000
            End If
            ' The timer starts before the dictation-ID wait below, so that wait counts against
            ' this timeout.
            m_timCloseTimeoutTimer.Enabled = True
            m_timCloseTimeoutTimer.Start()

            msgAudioDone = New clsWebSocketMessage
            Dim shtTimePassed As Short = 0

            ' Polls every 50 ms for up to 4000 ms, which is 80 polls. If no ID arrives, the final
            ' message is still sent with an empty id.
            While m_strDictationID = ""
                Threading.Thread.Sleep(50)
                shtTimePassed = shtTimePassed + 50
                If shtTimePassed >= 4000 Then
                    m_clsMXLogging.UpdateActivityLog(921587, "Fast Dictation start message not received within audio done time", 2, 4)
                    Exit While
                End If
            End While

            'Send Audiod Done Message to server.
            If m_blnErrorFromJsonMessage = True Then
                'if there was a json error message then a done response was already received from nVoq. Resending done will just give another done response back and we don;t need to do that
                Try

                    ' CANCEL is sent instead of AUDIODONE, and any failure while sending it is
                    ' ignored without logging.
                    If Not m_wbsWebSocket Is Nothing Then
                        msgAudioDone.apiVersion = WEB_SOCKET_API_VERSION
                        msgAudioDone.method = "CANCEL"
                        msgAudioDone.id = m_strDictationID
                        Dim strMsg As String = JsonConvert.SerializeObject(msgAudioDone)

                        m_clsMXLogging.UpdateActivityLog(921251, "Sending Done Message Due To Json Error From nVoq", 4, 4)
                        m_wbsWebSocket.Send(strMsg)
                    End If

                Catch ex As Exception

                End Try

            Else
                msgAudioDone.apiVersion = WEB_SOCKET_API_VERSION
                ' CANCEL is sent only when the live recording was too short. Every file run and
                ' every playback run ends with AUDIODONE.
                If blnStopAudioReceived = True Then
                    msgAudioDone.method = "CANCEL"
                Else
                    msgAudioDone.method = "AUDIODONE"
                End If

                msgAudioDone.id = m_strDictationID

                Dim strMsg As String = JsonConvert.SerializeObject(msgAudioDone)

                m_clsMXLogging.UpdateActivityLog(921117, "No More Audio, Sending Complete Message to Server", 2, 4)
                Try
                    If Not m_wbsWebSocket Is Nothing Then
                        m_wbsWebSocket.Send(strMsg)
                    End If
                Catch exSend As Exception
                    m_clsMXLogging.UpdateActivityLog(922413, "Unable to send final websocket message. Connection may be closed", 1, 4)
                End Try

                ' Restarted only on this path; the JSON-error path leaves the stopwatch as it was.
                m_swStopWatch.Restart()
            End If

            msgAudioDone = Nothing

            m_clsMXLogging.UpdateActivityLog(921046, "Exit", 3, 4)

        Catch ex As Exception
            Dim t As New Threading.Thread(
            Sub()
                m_clsMXLogging.UpdateActivityLog(921044, "Error chunking fast dictation audio" & ex.Message.ToString(), 1, ex)

            End Sub)

            t.Start()

            m_clsMXLogging.UpdateActivityLog(921044, "Error chunking fast dictation audio" & ex.Message.ToString(), 1, ex, 4)
            m_clsMXLogging.UpdateActivityLog(921045, "Exit", 3, 4)
        Finally
            ' This also runs on Exit Sub, so no path leaves these flags set.
            m_blnChunkingAudio = False
            SendingAudioInProcess = False

        End Try


    End Sub


    ''' <summary>
    ''' Sends BOUNDARYREQUEST at the given audio position. Like the done message, it waits up to
    ''' 4000 ms for the dictation ID, and send errors are logged, not rethrown.
    ''' </summary>
    Private Sub SendEndSegmentRequest(intSendEndSegmentAudioPosMs As Integer)
        Dim msgSend As New clsWebSocketMessage

        m_clsMXLogging.UpdateActivityLog(921716, "Enter: Sending end of segment request to improve response time for voice command", 4, 4)

        Dim shtTimePassed As Short = 0

        While m_strDictationID = ""
            Threading.Thread.Sleep(50)
            shtTimePassed = shtTimePassed + 50
            If shtTimePassed >= 4000 Then
                m_clsMXLogging.UpdateActivityLog(921711, "Fast Dictation start message not received within audio done time", 2, 4)
                Exit While
            End If
        End While

        Try
            msgSend.apiVersion = WEB_SOCKET_API_VERSION
            msgSend.method = "BOUNDARYREQUEST"
            msgSend.id = m_strDictationID

            ' The / operator divides as Double, so 12345 ms becomes 12.345 and rounds to 12.3
            ' seconds. The position sent keeps one decimal place.
            Dim decBoundaryRequestTimeInSecs As Decimal = Math.Round(intSendEndSegmentAudioPosMs / 1000, 1)
            msgSend.params.requestedBoundaryTime = decBoundaryRequestTimeInSecs

            Dim strMsg As String = JsonConvert.SerializeObject(msgSend)
            ' Only the logged copy is altered; strMsg goes out unchanged.
            Dim strDebug As String = strMsg.Replace("Error", "Err")
            m_clsMXLogging.UpdateActivityLog(921712, "Sending Segment End Request at " & decBoundaryRequestTimeInSecs.ToString & " to nVoq: " & strDebug, 4, 4)
            m_wbsWebSocket.Send(strMsg)

        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(921713, "Error sending segment end request: " & ex.Message.ToString, 1, ex, 4)
        End Try

        msgSend = Nothing
        m_clsMXLogging.UpdateActivityLog(921715, "Exit", 4, 4)
    End Sub


    ''' <summary>
    ''' vbCrLf must be replaced first so a CR LF pair shows as one &lt;RETURN&gt; rather than
    ''' &lt;CR&gt;&lt;LF&gt;. Example: "a b" &amp; vbCrLf becomes "a&lt;SP&gt;b&lt;RETURN&gt;".
    ''' </summary>
    Private Function GetDebugText(v_strText As String) As String
        Dim strText As String = v_strText.Replace(vbCrLf, "<RETURN>")
        strText = strText.Replace(ControlChars.Cr, "<CR>")
        strText = strText.Replace(ControlChars.Lf, "<LF>")
        strText = strText.Replace(" ", "<SP>")

        Return strText

    End Function


    ''' <summary>
    ''' All three timers are stopped before the early exit, so a late error still stops any pending
    ''' timeout.
    ''' </summary>
    Private Sub onError(sender As Object, e As SuperSocket.ClientEngine.ErrorEventArgs) Handles m_wbsWebSocket.Error

        'Stop the open, close, and heartbeat event timeout timers
        m_timOpenTimeoutTimer.Stop()
        m_timCloseTimeoutTimer.Stop()
        m_timCloseTimeoutTimer.Enabled = False
        m_timHeartBeatTimer.Stop()
        m_timHeartBeatTimer.Enabled = False

        'WebSocket4Net has a bug that gets back into error after socket closed has been shut down. This stops errors from being passed on and filling the log file when a job was completed.
        If m_blnResourceLimit = True Then
            ' After a resource-limit close, later errors are dropped without logging.
            Exit Sub
        End If


        Dim t As New Threading.Thread(
       Sub()
           m_clsMXLogging.UpdateActivityLog(921030, "Error processing Fast Dictation WebSocket" & e.ToString(), 1, e.Exception, 4)
       End Sub)

        t.Start()

        m_clsMXLogging.UpdateActivityLog(921030, "Error processing Fast Dictation WebSocket" & e.ToString(), 1, e.Exception, 4)

        Try

            ' The flag set here stops later errors from trying to close the socket again.
            If m_blnWebSocketCloseAttemptOnError = False Then
                m_blnWebSocketCloseAttemptOnError = True
                m_wbsWebSocket.Close()
            End If


        Catch ex As Exception

            Dim tClose As New Threading.Thread(
                 Sub()
                     m_clsMXLogging.UpdateActivityLog(921031, "Error closing Fast Dictation WebSocket" & ex.Message.ToString(), 1, ex)
                 End Sub)

            tClose.Start()

            m_clsMXLogging.UpdateActivityLog(921031, "Error closing Fast Dictation WebSocket" & ex.Message.ToString(), 1, ex, 4)

        Finally
            ' The reference is dropped even when Close throws, so every later use must check for
            ' Nothing.
            m_wbsWebSocket = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Setting m_blnClosed makes the chunking loops exit on their next pass.
    ''' </summary>
    Private Sub onClose(sender As Object, e As EventArgs) Handles m_wbsWebSocket.Closed

        m_timCloseTimeoutTimer.Stop()
        m_timCloseTimeoutTimer.Enabled = False

        m_clsMXLogging.UpdateActivityLog(921032, "Connection with Server Closed", 2, 4)
        m_blnClosed = True
        m_timHeartBeatTimer.Stop()
        m_timHeartBeatTimer.Enabled = False
        'consider changing this to stop audio sending
        SendingAudioInProcess = False

        'WebSocket4Net has a bug that gets back into  error after socket closed has been shut down after job has finished or timed out.
        'This stops errors from being passed on and filling the log file when a job was completed.
        If m_blnResourceLimit = True Then
            Exit Sub
        End If


        ' A close whose argument is EventArgs.Empty is treated as a server resource-limit close.
        ' Setting m_blnResourceLimit makes later onError and onClose calls return early.
        If e Is EventArgs.Empty Then

            m_blnResourceLimit = True

            Dim exWebSocket = New Exception("WebSocket server resources limit")

            Dim t As New Threading.Thread(
         Sub()
             m_clsMXLogging.UpdateActivityLog(921029, "Fast Dictation WebSocket Closed due to max wait time exceeded-" & exWebSocket.ToString, 1, exWebSocket, 4)
         End Sub)

            t.Start()
        Else

            ' onOpen clears this flag only after sending the start message, so True here means the
            ' close came before that point.
            If m_blnOpenSocketExecuting Then
                m_clsMXLogging.UpdateActivityLog(921201, "Fast Dictation WebSocket closed before open socket functionality executed.", 1, 4)
                Dim exClosedBeforeOpened = New Exception("WebSocket closed before open socket functionality executed.")
                Dim t As New Threading.Thread(
             Sub()
                 m_clsMXLogging.UpdateActivityLog(921202, "Error Cause: Fast Dictation WebSocket closed before open socket functionality executed.", 1, exClosedBeforeOpened, 4)
             End Sub)

                t.Start()

            End If

            Console.WriteLine("Fast Dictation Socket Closed")

        End If


    End Sub

    ''' <summary>
    ''' Opens a dictation session: it checks for audio, sends STARTDICTATION, then starts the
    ''' chunking and message-handler threads. The threads start only after the start message is
    ''' sent, so audio follows it on the socket.
    ''' </summary>
    Private Sub onOpen(sender As Object, e As EventArgs) Handles m_wbsWebSocket.Opened
        Try

            'If the onOpen event returned then the server startup message timer has run to complete
            m_timOpenTimeoutTimer.Stop()

            m_clsMXLogging.UpdateActivityLog(921106, "Server Connection Established", 2, 4)
            m_blnClosed = False

            'Is Their Audio To Send
            Dim strExternalId As String = m_strExternalId
            Dim blnNoAudioFound As Boolean = False
            ' If blnNoAudioFound comes back True, no start message is sent and no threads start.
            ' The error event is raised on its own thread.
            RaiseEvent CheckAudioStatus(strExternalId, blnNoAudioFound)
            If blnNoAudioFound = True Then
                Dim t As New Threading.Thread(
                      Sub()
                          ProcessFastDictationError(1013, "No Audio From Audio Device")
                      End Sub)

                t.Start()
                m_clsMXLogging.UpdateActivityLog(922281, "Exit", 3, 4)
                Exit Sub
            End If

            'Send A Start Dictation Message To The Server
            Dim msgStartDictation As New clsWebSocketMessage
            msgStartDictation.apiVersion = WEB_SOCKET_API_VERSION
            msgStartDictation.method = "STARTDICTATION"

            msgStartDictation.params.id = m_strUserID
            ' With a bearer token, authorization is sent empty and the token goes in apikey. The
            ' password is used only when no token is set.
            If m_strBearerToken <> "" Then
                msgStartDictation.params.authorization = ""
                msgStartDictation.params.apikey = m_strBearerToken
            Else
                msgStartDictation.params.authorization = m_strPassword
            End If
            msgStartDictation.params.maxNBest = 1
            If m_blnUseWebmAudio Then
                msgStartDictation.params.audioFormat.encoding = "webm"
            Else
                msgStartDictation.params.audioFormat.encoding = "ogg"
            End If

            msgStartDictation.params.audioFormat.sampleRate = 16000
            msgStartDictation.params.timeStamp = DateTime.UtcNow.ToString
            msgStartDictation.params.snsContext.dictationContextText = "word "
            msgStartDictation.params.snsContext.selectionOffset = 5
            msgStartDictation.params.externalId = strExternalId
            msgStartDictation.params.snsContext.selectionEndIndex = 0
            msgStartDictation.params.additionalParams.clientVendor = "Velvavan"
            'overwriting at MXStream level for the MXExpert only - for now
            If IO.Path.GetFileName(My.Application.Info.AssemblyName).ToUpper = "MXEXPERT" Then
                If Not m_strClientProduct = "" Then
                    msgStartDictation.params.additionalParams.clientProduct = m_strClientProduct
                Else
                    msgStartDictation.params.additionalParams.clientProduct = "Fusion Expert"
                End If
            Else
                If Not m_strClientProduct = "" Then
                    msgStartDictation.params.additionalParams.clientProduct = m_strClientProduct
                Else
                    msgStartDictation.params.additionalParams.clientProduct = "Fusion Narrate"
                End If
            End If
            ' Builds a four-part version string, e.g. 5.2.110.0.
            msgStartDictation.params.additionalParams.clientVersion = My.Application.Info.Version.Major.ToString & "." & My.Application.Info.Version.Minor.ToString & "." & My.Application.Info.Version.Build.ToString & "." & My.Application.Info.Version.Revision.ToString

            If m_strExternalId.Contains(",") And m_strAudioFileToProcess = "" Then
                ' Live audio uses the text before the first comma of the external ID as the
                ' microphone name. Any file run reports "File".
                msgStartDictation.params.microphone = m_strExternalId.Substring(0, m_strExternalId.IndexOf(","))
            ElseIf Not m_strAudioFileToProcess = "" Then
                msgStartDictation.params.microphone = "File"
            Else
                msgStartDictation.params.microphone = "<unknown>"
            End If
            msgStartDictation.params.metadata = ""
            msgStartDictation.params.builtinSubstitutions = False
            msgStartDictation.params.handsFree = False

            If m_blnStableText = True Then
                msgStartDictation.params.returnSubscriptions = {"STABLETEXT", "HYPOTHESISTEXT"}
            Else
                msgStartDictation.params.returnSubscriptions = {"HYPOTHESISTEXT"}
            End If


            'Send the voice commands if they are set, otherwise send mid dictation commands if they are enabled. 
            'The voice commands will be just plain text whereas the mid dictation commands will be of like kind.
            '------------------------------------------------------------------------------------------------------------------------------------------------------
            If m_blnSetVoiceCommandWebsocket = True Then
                ' Voice commands take precedence, so when they are set, mid-dictation commands are
                ' not built. Each command text is also its id, and every command gets weight 10.
                Dim commandItemList As New List(Of clsWebSocketMessage.clsCommands)
                For Each command As String In m_lstVoiceCommandWebsocketList
                    Dim voiceCommand As New clsWebSocketMessage.clsCommands
                    voiceCommand.commandId = command
                    voiceCommand.commandPhrase = Normalize(command)
                    voiceCommand.weight = 10
                    commandItemList.Add(voiceCommand)
                Next
                msgStartDictation.params.commandList = commandItemList
                m_lstMidDictationCommands.Clear()
            End If

            If m_blnSetVoiceCommandWebsocket = False Then

                If EnableMidDictationCommands Then
                    Dim commandItemList As New List(Of clsWebSocketMessage.clsCommands)

                    ' With m_blnCreateVocabForRecordingCommands set, only bracketed entries are
                    ' used; otherwise only unbracketed ones, so each mode ignores the other form.
                    If m_blnCreateVocabForRecordingCommands = True Then
                        'We need to use the friendly name of the mid dictation command for the phrase and the command format [xxxx] for the id
                        Dim strCurrentMidDictationFriendlyName As String = ""

                        For Each currentMidDictationCommand In m_lstRecordingCommandList

                            If currentMidDictationCommand.StartsWith("[") Then

                                If m_blnEnableMidDictationFieldCommands = False Then
                                    'Changing to ignore field commmand like previous-field and next-field. This was done to simplify the initial release evaluation
                                    If IsInExceptionList(currentMidDictationCommand) = True Then
                                        m_clsMXLogging.UpdateActivityLog(922467, "Skipping adding next/previous field while recording command for initial release evaluation.", 4, 4)
                                        Continue For
                                    End If
                                End If

                                Dim mrMidDictationCommand As New clsWebSocketMessage.clsCommands
                                mrMidDictationCommand.commandId = currentMidDictationCommand

                                'get the spoken phrase o be recognized by nVoq
                                '=====================================================================================================
                                If currentMidDictationCommand.Contains("::") Then
                                    ' The phrase is the part before "::" with brackets removed and
                                    ' underscores turned into spaces, so "[go_to_end::x]" gives
                                    ' "go to end" before Normalize. The id keeps the full text.
                                    strCurrentMidDictationFriendlyName = currentMidDictationCommand.Substring(0, currentMidDictationCommand.IndexOf("::"))
                                    mrMidDictationCommand.commandPhrase = Normalize(strCurrentMidDictationFriendlyName.Replace("[", "").Replace("]", "").Replace("_", " "))
                                Else
                                    mrMidDictationCommand.commandPhrase = Normalize(currentMidDictationCommand.Replace("[", "").Replace("]", "").Replace("_", " "))
                                End If
                                mrMidDictationCommand.weight = 10
                                ' Duplicates are judged by the equality that clsCommands defines.
                                If commandItemList.Contains(mrMidDictationCommand) = False Then
                                    commandItemList.Add(mrMidDictationCommand)
                                    m_clsMXLogging.UpdateActivityLog(922498, "Mid Dictation Command Add:=" & mrMidDictationCommand.commandPhrase, 5, 4)
                                End If

                                '=====================================================================================================
                            End If

                        Next
                    Else
                        For Each currentMidDictationCommand In m_lstRecordingCommandList

                            If Not currentMidDictationCommand.StartsWith("[") Then

                                If m_blnEnableMidDictationFieldCommands = False Then
                                    'Changing to ignore field commmand like previous-field and next-field. This was done to simplify the initial release evaluation
                                    If IsInExceptionList(currentMidDictationCommand) = True Then
                                        m_clsMXLogging.UpdateActivityLog(922468, "Skipping adding next/previous field while recording command for initial release evaluation.", 4, 4)
                                        Continue For
                                    End If
                                End If

                                Dim mrMidDictationCommand As New clsWebSocketMessage.clsCommands
                                mrMidDictationCommand.commandId = currentMidDictationCommand
                                mrMidDictationCommand.commandPhrase = Normalize(currentMidDictationCommand)
                                mrMidDictationCommand.weight = 10
                                If commandItemList.Contains(mrMidDictationCommand) = False Then
                                    commandItemList.Add(mrMidDictationCommand)
                                    m_clsMXLogging.UpdateActivityLog(922499, "Mid Dictation Command Add:=" & mrMidDictationCommand.commandPhrase, 5, 4)
                                End If

                            End If
                        Next

                    End If

                    msgStartDictation.params.commandList = commandItemList
                    m_lstMidDictationCommands.Clear()
                End If
            End If

            'Convert To Json And Send
            '----------------------------------------------------------------------------------------------
            Dim strJson = JsonConvert.SerializeObject(msgStartDictation)
            Dim strLogJson As String = strJson
            ' JsonConvert.ToString returns the quoted, escaped JSON form, so the replace matches
            ' the value exactly as serialized. Only the logged copy is masked.
            If m_strPassword <> "" Then strLogJson = strLogJson.Replace(JsonConvert.ToString(m_strPassword), """***""")
            If m_strBearerToken <> "" Then strLogJson = strLogJson.Replace(JsonConvert.ToString(m_strBearerToken), """***""")
            m_clsMXLogging.UpdateActivityLog(921118, "Sending Dictation Start Message to Server: " & vbCrLf & strLogJson, 2, 4)
            m_wbsWebSocket.Send(strJson)
            ' Cleared only after the start message is sent; onClose reads it to detect a close
            ' during this method.
            m_blnOpenSocketExecuting = False


            'Start A Thread To Chunk The Audio Data And Send It To WebSocket
            '----------------------------------------------------------------------------------------------

            m_thrChunkAudioThread = New Threading.Thread(AddressOf Me.ChunkAudioByteThreaded)
            m_thrChunkAudioThread.Start()


            'Start Thread To Handle Messages We Receive Back From Server.
            '------------------------------------------------------------------------------------------------
            m_thrMessageHandlerThread = New Threading.Thread(AddressOf Me.MessageHandlerThread)
            m_thrMessageHandlerThread.Start()

            msgStartDictation = Nothing

            m_clsMXLogging.UpdateActivityLog(921107, "Exit", 3, 4)
        Catch ex As Exception
            Dim t As New Threading.Thread(
        Sub()
            m_clsMXLogging.UpdateActivityLog(921108, "Error creating fast dictation job on open." & ex.Message.ToString(), 1, ex, 4)
        End Sub)

            t.Start()
            m_clsMXLogging.UpdateActivityLog(921108, "Error creating fast dictation job on open." & ex.Message.ToString(), 1, ex, 4)
            m_clsMXLogging.UpdateActivityLog(921109, "Exit", 3, 4)
        End Try

    End Sub

    ''' <summary>
    ''' Matches field, bookmark, check and editing commands that are skipped when field commands are
    ''' off. The leading space lets \s match at the start, and the pattern needs whitespace before
    ''' each token, so "go next field" also matches. Example: "[Next_Field::Tab]" becomes "
    ''' [next_field::tab]" and matches.
    ''' </summary>
    Private Function IsInExceptionList(v_strCommand As String) As Boolean

        Dim strCommand As String = " " & v_strCommand.Trim.ToLower

        Dim collMatches As MatchCollection = Regex.Matches(strCommand, "\s(\[next-field\]|next-field|next field|\[next_field\]|\[next_field::|\[previous-field\]|previous-field|previous field|\[previous_field\]|\[previous_field::|\[next_bookmark::|\[next_check::|\[previous_bookmark::|\[previous_check::|\[uselect\]|\[insert_after\]|\[insert_before\]|\[capitalize\]|\[all_caps\]|\[delete\])")

        For Each m As Match In collMatches

            Return True

        Next


        Return False

    End Function


#End Region

End Class
