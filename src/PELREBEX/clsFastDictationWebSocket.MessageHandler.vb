' Drains a queue of parsed WebSocket messages for one dictation session and turns them into text
' and command events, branching on each message's method. Error messages end the handler straight
' away. STARTDICTATION records the dictation id and starts a 5-second heartbeat, HEARTBEAT logs
' round-trip time, COMMAND queues mid-dictation command records and WARNING logs rejected
' commands. TEXT messages are rewritten: queued commands are spliced into the text and word
' markers by audio offset, some segments are held and prefixed to the next one, and markers are
' matched by audio time against VoiceCommandPositions, so that command markup and plain text are
' raised in spoken order. The loop ends on final text, a stop request, or a closed connection with
' an empty queue, after which timers are stopped.
Imports RALDEREN.Globals
Imports System.Text

Partial Public Class clsFastDictationWebSocket

    ''' <summary>
    ''' Runs until final text has been raised, m_blnStopThreadProcessing is set, or the connection
    ''' is closed with nothing left queued. blnSuccess records whether a final text event was
    ''' raised, so the exit path knows whether it must raise an empty final event itself.
    ''' </summary>
    Private Sub MessageHandlerThread()
        Dim blnSuccess As Boolean = False

        ' A Static local keeps its value between calls on the same instance, so it carries the
        ' previous stable segment's text across messages and across dictations. It is compared
        ' further down to join "all caps" at the end of one segment with "on" or "off" at the
        ' start of the next.
        Static strLastSentenceText As String = ""

        Try

            m_clsMXLogging.UpdateActivityLog(921036, "Enter", 5, 4)

            ' Set to YES only where a final text event is raised. The loop also checks the
            ' external stop flag on every pass, so either one ends processing.
            Dim blnProcessingFinished As Boolean = NO

            ' Cleared at the start of each run so the flag reflects only a JSON error reported
            ' during this session; the error branches below set it before leaving.
            m_blnErrorFromJsonMessage = False


            While blnProcessingFinished = NO And m_blnStopThreadProcessing = NO
                ' Work is done only when a message is waiting. Otherwise the Else branch at the
                ' bottom sleeps 50 ms, so an idle loop polls about twenty times a second.
                If m_queMessages.Count > 0 Then
                    Try
                        ' Before each message, pending duration updates are applied. Each update
                        ' replaces the first VoiceCommandPosition with the same Text. An update
                        ' whose text matches no position is dequeued and dropped.
                        While m_queComboBoxUpdateDurationQueue.Count > 0
                            Dim objUpdatedCommand As VoiceCommandPosition = m_queComboBoxUpdateDurationQueue.Dequeue()
                            ' The flag is raised around the scan and cleared in Finally, so other
                            ' code sees it cleared again even when the replacement throws.
                            m_blnVoiceCommandPositionsLocked = YES
                            Try
                                For Each objExistingCommand As VoiceCommandPosition In VoiceCommandPositions
                                    If objExistingCommand.Text = objUpdatedCommand.Text Then
                                        ' Remove and Add move the updated entry to the end of the
                                        ' list, so the list order changes. Exit For runs straight
                                        ' after, because continuing a For Each over a collection
                                        ' that has just been modified throws on the next step.
                                        VoiceCommandPositions.Remove(objExistingCommand)
                                        VoiceCommandPositions.Add(objUpdatedCommand)
                                        Exit For
                                    End If
                                Next
                            Catch ex As Exception
                            Finally
                                m_blnVoiceCommandPositionsLocked = NO
                            End Try
                        End While
                    Catch ex As Exception
                        ' A failure while applying duration updates is only logged, and the
                        ' current message is still processed.
                        m_clsMXLogging.UpdateActivityLog(922199, "Error processing option box duration command queue:=" & ex.Message, 1, 4)
                    End Try

                    ' For live audio (no file being processed), while the device is appending or
                    ' silent, a message counts as activity. Stop followed by Start restarts the
                    ' close timeout's interval from now. The timer is touched only if it is
                    ' already enabled, so this never arms it.
                    If m_strAudioFileToProcess = "" Then
                        ''RALDEREN 4.3.3 and higher and all versions of FD 
                        If m_clsRaldeRen.DeviceAudioState = RALDEREN.Globals.AudioState.STATE_APPENDING Or m_clsRaldeRen.DeviceAudioState = RALDEREN.Globals.AudioState.STATE_SILENCE Then
                            If m_timCloseTimeoutTimer.Enabled Then
                                m_timCloseTimeoutTimer.Stop()
                                m_timCloseTimeoutTimer.Start()
                            End If
                        End If
                    End If
                    ' The message goes into the class field, not a local, so everything below and
                    ' any code reading that field sees the message being handled.
                    _clsWebSocketMessage = m_queMessages.Dequeue()

                    ' Queueing latency is measured against the time stamped when the message was
                    ' added. For example, added at 10.000 s and dequeued at 10.350 s gives 350 ms,
                    ' which is over the 200 ms threshold and is logged as slow processing.
                    Dim tsProcessingDelay As TimeSpan = Now - _clsWebSocketMessage.dtDateAdded
                    If tsProcessingDelay.TotalMilliseconds > 200 Then
                        m_clsMXLogging.UpdateActivityLog(922502, "Slow processing detected, " & tsProcessingDelay.TotalMilliseconds.ToString & " milliseconds behind", 2, 4)
                    End If

                    ' A non-empty error reason ends the handler, and every branch leaves with Exit
                    ' Sub. That exit skips the post-loop steps: no empty final event is raised
                    ' here and the close and heartbeat timers are not stopped by this method.
                    If _clsWebSocketMessage.Error.reason <> "" Then
                        m_clsMXLogging.UpdateActivityLog(921162, "Websocket Error: Reason:=" & _clsWebSocketMessage.Error.reason & " Message:=" & _clsWebSocketMessage.Error.message, 1, 4)
                        If _clsWebSocketMessage.Error.reason = "AUTH_FAILED" Then
                            m_blnErrorFromJsonMessage = True
                            ' Authentication failure is reported by event on this thread, and
                            ' m_blnErrorFromJsonMessage is set before it so listeners can tell
                            ' this ending apart from a normal one.
                            RaiseEvent FastDictationUnauthorizedExceptionInternal()
                            Exit Sub
                        ElseIf _clsWebSocketMessage.Error.reason = "TOO_MANY_REQUEST" Or _clsWebSocketMessage.Error.reason = "VIOLATED_POLICY" Then
                            ' The server's reason string becomes the inner exception, so the error
                            ' handler can tell resource limits apart from the silence and
                            ' unintelligible-audio cases below.
                            Dim exResourceLimit As New Exception("WebSocket server resources limit", New Exception(_clsWebSocketMessage.Error.reason))
                            ' ProcessFastDictationError runs on a new thread, so this handler
                            ' thread can return without waiting for error handling to finish.
                            Dim threadRaiseFastDictationProcessError As Threading.Thread = New Threading.Thread(Sub() ProcessFastDictationError(False, exResourceLimit))
                            threadRaiseFastDictationProcessError.Start()
                            Exit Sub
                        ElseIf _clsWebSocketMessage.Error.reason = "TOO_MUCH_SILENCE" Then
                            Dim exTooMuchSilence As New Exception("WebSocket too much silence", New Exception(_clsWebSocketMessage.Error.reason))
                            Dim threadRaiseFastDictationProcessError As Threading.Thread = New Threading.Thread(Sub() ProcessFastDictationError(False, exTooMuchSilence))
                            threadRaiseFastDictationProcessError.Start()
                            Exit Sub
                        ElseIf _clsWebSocketMessage.Error.reason = "UNINTELLIGIBLE_AUDIO" Then
                            Dim exUnintelligibleAudio As New Exception("WebSocket unintelligible audio", New Exception(_clsWebSocketMessage.Error.reason))
                            Dim threadRaiseFastDictationProcessError As Threading.Thread = New Threading.Thread(Sub() ProcessFastDictationError(False, exUnintelligibleAudio))
                            threadRaiseFastDictationProcessError.Start()
                            Exit Sub
                        Else
                            ' Any other error reason is reported as an empty final text (third
                            ' argument True), which lets listeners close the dictation. The error
                            ' flag is then set so the empty result can be told apart from real
                            ' silence.
                            RaiseEvent FastDictationTranscribedTextReceivedInternal("", "", True, m_strDictationID, 0)
                            m_blnErrorFromJsonMessage = True
                            Exit Sub
                        End If
                    End If

                    ' The server-assigned id is stored first because every later text event passes
                    ' m_strDictationID. HeartBeatTimer is called once straight away, then the
                    ' timer repeats every 5000 ms.
                    If _clsWebSocketMessage.method = "STARTDICTATION" Then
                        m_strDictationID = _clsWebSocketMessage.id
                        HeartBeatTimer()

                        m_timHeartBeatTimer.Interval = 5000
                        m_timHeartBeatTimer.Enabled = YES
                        m_timHeartBeatTimer.Start()

                    ElseIf _clsWebSocketMessage.method = "HEARTBEAT" Then
                        Try
                            ' The current Unix time in milliseconds is found by subtracting
                            ' 1970-01-01 from UtcNow. For example, a heartbeat stored under its
                            ' sequence number at 5000 ms and answered at 5120 ms logs 120 ms. An
                            ' unknown sequence number makes the dictionary lookup throw, and the
                            ' empty Catch ignores it.
                            Dim intEpochTimeMilliSeconds As Long = (DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalMilliseconds
                            Dim intHeartBeatStartMilliSeconds As Long = m_dicHeartBeatTimestamps(_clsWebSocketMessage.heartbeatData.sequenceNumber)
                            m_clsMXLogging.UpdateActivityLog(922259, "Heartbeat response received. Time between send and receive:=" & intEpochTimeMilliSeconds - intHeartBeatStartMilliSeconds & " milliseconds.", 4, 4)
                        Catch ex As Exception
                        End Try

                    ElseIf _clsWebSocketMessage.method = "TEXT" Then

                        ' Blank-line sequences that the server puts inside tokens are turned into
                        ' the word paragraph. For example, "[new_" followed by two line feeds and
                        ' "]" becomes "[new_paragraph]", and "_" followed by two line feeds
                        ' becomes "_paragraph".
                        If _clsWebSocketMessage.data.text <> "" Then
                            _clsWebSocketMessage.data.text = _clsWebSocketMessage.data.text.Replace(vbLf & vbLf & "]", "paragraph]")
                            _clsWebSocketMessage.data.text = _clsWebSocketMessage.data.text.Replace("_" & vbLf & vbLf, "_paragraph")
                        End If

                        ' Stable-text mode separates hypothesis messages from stable ones. The
                        ' Else branch much further down is the non-stable mode, where only
                        ' HYPOTHESISTEXT messages are forwarded.
                        If m_blnStableText Then
                            ' Hypotheses go out in the second event argument as non-final preview
                            ' text. In voice-command websocket mode neither branch runs, so TEXT
                            ' messages are ignored there.
                            If _clsWebSocketMessage.data.kind = "HYPOTHESISTEXT" And Not m_blnSetVoiceCommandWebsocket Then
                                RaiseEvent FastDictationTranscribedTextReceivedInternal("", _clsWebSocketMessage.data.text, False, m_strDictationID, 0)
                            ElseIf Not m_blnSetVoiceCommandWebsocket Then
                                Dim blnSSCommand As Boolean = NO
                                Dim strCommandID As String = ""
                                Dim intVoiceCommandID As Integer = 0


                                ' With mid-dictation commands enabled, markers are logged as
                                ' received, then given positions relative to this segment's text,
                                ' because the server's textStart counts from the start of the
                                ' whole dictation.
                                If m_blnEnableMidDictationCommands Then
                                    For Each objMarker As clsWebSocketMessage.clsMarkers In _clsWebSocketMessage.data.markers
                                        m_clsMXLogging.UpdateActivityLog(922391, "ORIGINAL MARKERS:=" & objMarker.text & " TextPosition:=" & objMarker.textStart & " AudioPosition:=" & objMarker.audioStart & " AudioLength:=" & objMarker.audioLength, 5, 4)

                                    Next


                                    For Each objMarker As clsWebSocketMessage.clsMarkers In _clsWebSocketMessage.data.markers
                                        ' For example, if earlier segments totalled 42 characters
                                        ' and a marker has textStart 45, its textRelativeStart is
                                        ' 3. m_intLastTextPosition is only advanced after this
                                        ' loop, so it still holds the earlier segments' total
                                        ' here.
                                        objMarker.textRelativeStart = objMarker.textStart - m_intLastTextPosition
                                        m_clsMXLogging.UpdateActivityLog(922392, "ADUSTED MARKERS:=" & objMarker.text & " TextPosition:=" & objMarker.textRelativeStart & " AudioPosition:=" & objMarker.audioStart & " AudioLength:=" & objMarker.audioLength, 5, 4)
                                    Next

                                    If _clsWebSocketMessage.data.text <> "" Then
                                        ' The message takes the segment/command id that COMMAND
                                        ' messages have been tagged with since the last text.
                                        ' Setting m_blnResetIDForNewSegment makes the next COMMAND
                                        ' start a fresh id, so commands are matched to the text
                                        ' message that follows them.
                                        _clsWebSocketMessage.SegmentAndCommandID = m_strCurrentSegmentAndCommandID
                                        m_blnResetIDForNewSegment = True
                                    End If

                                    If _clsWebSocketMessage.data.text <> "" Then
                                        ' The running offset grows by this segment's length,
                                        ' measured after the paragraph rewrite above, so the next
                                        ' message's markers become relative to its own text.
                                        m_intLastTextPosition = m_intLastTextPosition + _clsWebSocketMessage.data.text.Length
                                    End If

                                    'For  Mid Dictation Commands that may have the same audio start position
                                    Dim blnPerformMarkerDuplicateCheck As Boolean = True
                                    Dim intPossibleCommandDuplicates As Int16 = 0

                                    ' Duplicate clean-up runs only when at least two commands are
                                    ' queued. On each pass the first command found that shares an
                                    ' audio offset with another causes the group sorted by
                                    ' AudioLength descending to lose its second entry. For
                                    ' example, lengths 0.8 and 0.5 at one offset remove the 0.5
                                    ' one. Each removal restarts the scan, which ends after a pass
                                    ' with no duplicate.
                                    If m_lstMidDictationCommands.Count > 1 Then
                                        While blnPerformMarkerDuplicateCheck
                                            intPossibleCommandDuplicates = CShort(intPossibleCommandDuplicates + 1)

                                            ' The list is locked because COMMAND handling adds to
                                            ' it under the same lock, and the LINQ query and
                                            ' Remove must see one consistent list.
                                            SyncLock m_lstMidDictationCommands
                                                Dim blnDuplicateCommandId As Boolean = NO
                                                For i As Int16 = 0 To CShort(m_lstMidDictationCommands.Count - 1)
                                                    ' Offsets are compared as Double equality, so only
                                                    ' exactly equal offsets count as duplicates. For a
                                                    ' group of three, the middle length goes first and
                                                    ' the next pass removes another.
                                                    Dim dblStartOfWordMarker As Double = Convert.ToDouble(m_lstMidDictationCommands.Item(i).AudioOffset)
                                                    Dim colSameOffsetCommands = From s In m_lstMidDictationCommands Where (dblStartOfWordMarker = Convert.ToDouble(s.AudioOffset)) Order By s.AudioLength Descending Select s

                                                    ' Exit For after a removal is needed because the For
                                                    ' bound and indexes were taken from the list before
                                                    ' it shrank.
                                                    If colSameOffsetCommands.Count > 1 Then
                                                        m_clsMXLogging.UpdateActivityLog(922420, "Multiple Mid Dictation Commands found with the same audio start position. Removing command with the shortest audio length:=" & colSameOffsetCommands(1).ID, 2, 4)
                                                        m_lstMidDictationCommands.Remove(colSameOffsetCommands(1)) 'removed the command with the shorted length. Just a duplicate?
                                                        blnDuplicateCommandId = YES
                                                        Exit For
                                                    End If
                                                Next i
                                                If blnDuplicateCommandId = NO Then
                                                    blnPerformMarkerDuplicateCheck = NO
                                                End If

                                            End SyncLock


                                            ' After 101 passes the clean-up stops anyway and logs
                                            ' the fail-safe, so a list that keeps producing
                                            ' duplicates cannot hold this thread.
                                            If intPossibleCommandDuplicates > 100 Then
                                                blnPerformMarkerDuplicateCheck = NO
                                                m_clsMXLogging.UpdateActivityLog(922419, "Mid Dictation Command multiple commands with same audio start position clean up processing exited due to fail safe", 1, 4)
                                            End If
                                        End While
                                    End If
                                End If

                                ' This counter is shared by whichever insertion loop below runs
                                ' (only one of them can), and caps that loop at 101 passes.
                                Dim intAddMarkerCount As Int16 = 0

                                ' Queued commands that belong to this segment are spliced in one
                                ' per pass, earliest audio offset first. Each spliced command gets
                                ' a marker flagged isMidDictationCommand, its ID goes into the
                                ' text and it is removed from the queue. A pass that inserts
                                ' nothing ends the loop, leaving that command queued.
                                If m_blnEnableMidDictationCommands AndAlso (m_lstMidDictationCommands.Count > 0 And _clsWebSocketMessage.data.text <> "") Then
                                    Dim doContinue As Boolean = True
                                    While doContinue
                                        intAddMarkerCount = CShort(intAddMarkerCount + 1)
                                        Dim continueFlag As Boolean = False
                                        SyncLock m_lstMidDictationCommands
                                            ' Only commands tagged with this message's segment id
                                            ' are considered. Commands from other segments stay
                                            ' queued for their own text message.
                                            Dim lstSegmentCommands = (From s In m_lstMidDictationCommands Where s.SegmentAndCommandID = _clsWebSocketMessage.SegmentAndCommandID Order By (s.AudioOffset) Select s).ToList
                                            If lstSegmentCommands.Count > 0 Then
                                                ' CASE1, no word markers: the command becomes the
                                                ' only marker and the text is replaced by the
                                                ' command ID. If earlier text has already been
                                                ' emitted (m_strDroppedText not empty), a leading
                                                ' space is added and the marker starts at 1 instead
                                                ' of 0.
                                                If _clsWebSocketMessage.data.markers.Count = 0 Then

                                                    'Inserting first marker which was a mid dictation command
                                                    Dim objNewMarkerMidDictation As New clsWebSocketMessage.clsMarkers
                                                    objNewMarkerMidDictation.audioStart = lstSegmentCommands(0).AudioOffset
                                                    objNewMarkerMidDictation.audioLength = lstSegmentCommands(0).AudioLength
                                                    objNewMarkerMidDictation.text = lstSegmentCommands(0).ID
                                                    objNewMarkerMidDictation.textLength = lstSegmentCommands(0).ID.Length
                                                    objNewMarkerMidDictation.isMidDictationCommand = YES
                                                    _clsWebSocketMessage.data.markers.Insert(0, objNewMarkerMidDictation)

                                                    If m_strDroppedText = "" Then
                                                        _clsWebSocketMessage.data.text = objNewMarkerMidDictation.text
                                                        _clsWebSocketMessage.data.markers.Item(0).textRelativeStart = 0
                                                    Else
                                                        _clsWebSocketMessage.data.text = " " & objNewMarkerMidDictation.text
                                                        _clsWebSocketMessage.data.markers.Item(0).textRelativeStart = 1

                                                    End If

                                                    m_lstMidDictationCommands.Remove(lstSegmentCommands(0))

                                                    continueFlag = YES
                                                    m_clsMXLogging.UpdateActivityLog(922393, "Mid Dictation Command added to word marker collection (CASE1)", 2, 4)
                                                ElseIf _clsWebSocketMessage.data.markers.Count > 0 Then

                                                    ' Each marker index is tested against the earliest
                                                    ' command. Index 0 handles commands before the first
                                                    ' marker, or after the only marker. The last index
                                                    ' handles commands after, or just before, the last
                                                    ' marker. Other indexes handle commands between
                                                    ' marker i-1 and marker i. Offsets are compared
                                                    ' strictly, so a command whose offset equals a
                                                    ' marker's audioStart matches no case.
                                                    For i As Int32 = 0 To _clsWebSocketMessage.data.markers.Count - 1

                                                        If i = 0 Then

                                                            ' CASE2A puts the command before the first marker.
                                                            ' With nothing emitted yet, "ID " goes in front and
                                                            ' later markers shift by ID length plus 1. For
                                                            ' example, "bold" before "hello world" gives "bold
                                                            ' hello world", and hello moves from 0 to 5.
                                                            ' Otherwise " ID" is inserted with no trailing
                                                            ' space, giving " boldhello world". The space check
                                                            ' further down then separates the words.
                                                            If lstSegmentCommands.Item(0).AudioOffset < _clsWebSocketMessage.data.markers(i).audioStart Then
                                                                'Inserted first marker which was a dictation command 
                                                                Dim objNewMarkerMidDictation As New clsWebSocketMessage.clsMarkers
                                                                objNewMarkerMidDictation.audioStart = lstSegmentCommands.Item(0).AudioOffset
                                                                objNewMarkerMidDictation.audioLength = lstSegmentCommands.Item(0).AudioLength
                                                                objNewMarkerMidDictation.text = lstSegmentCommands.Item(0).ID
                                                                objNewMarkerMidDictation.textLength = lstSegmentCommands.Item(0).ID.Length
                                                                objNewMarkerMidDictation.isMidDictationCommand = YES
                                                                _clsWebSocketMessage.data.markers.Insert(0, objNewMarkerMidDictation)

                                                                If m_strDroppedText = "" Then
                                                                    _clsWebSocketMessage.data.text = _clsWebSocketMessage.data.text.Insert(0, objNewMarkerMidDictation.text & " ")
                                                                    _clsWebSocketMessage.data.markers.Item(0).textRelativeStart = 0
                                                                Else
                                                                    _clsWebSocketMessage.data.text = _clsWebSocketMessage.data.text.Insert(0, " " & objNewMarkerMidDictation.text)
                                                                    _clsWebSocketMessage.data.markers.Item(0).textRelativeStart = 1
                                                                End If

                                                                ' Every marker after the inserted one moves right by
                                                                ' the command text length plus the one added space.
                                                                For k As Int32 = i + 1 To _clsWebSocketMessage.data.markers.Count - 1
                                                                    _clsWebSocketMessage.data.markers.Item(k).textRelativeStart += objNewMarkerMidDictation.text.Length + 1
                                                                Next

                                                                m_lstMidDictationCommands.Remove(lstSegmentCommands(0))
                                                                continueFlag = YES
                                                                m_clsMXLogging.UpdateActivityLog(922394, "Mid Dictation Command added to word marker collection (CASE2A)", 2, 4)
                                                                Exit For

                                                            ElseIf _clsWebSocketMessage.data.markers.Count = 1 And (lstSegmentCommands.Item(0).AudioOffset > _clsWebSocketMessage.data.markers(i).audioStart And lstSegmentCommands.Item(0).AudioOffset < _clsWebSocketMessage.data.includedTime) Then
                                                                Dim objNewMarkerMidDictation As New clsWebSocketMessage.clsMarkers
                                                                objNewMarkerMidDictation.audioStart = lstSegmentCommands.Item(0).AudioOffset
                                                                objNewMarkerMidDictation.audioLength = lstSegmentCommands.Item(0).AudioLength
                                                                objNewMarkerMidDictation.text = lstSegmentCommands.Item(0).ID
                                                                objNewMarkerMidDictation.textLength = lstSegmentCommands.Item(0).ID.Length
                                                                objNewMarkerMidDictation.isMidDictationCommand = YES
                                                                _clsWebSocketMessage.data.markers.Insert(_clsWebSocketMessage.data.markers.Count, objNewMarkerMidDictation)

                                                                ' The appended marker starts one past the current
                                                                ' end, to allow for the space added with it. For
                                                                ' example, text "hello" (5 characters) and command
                                                                ' "bold" give a marker at 6 and the text "hello
                                                                ' bold".
                                                                _clsWebSocketMessage.data.markers.Item(_clsWebSocketMessage.data.markers.Count - 1).textRelativeStart = _clsWebSocketMessage.data.text.Length + 1
                                                                _clsWebSocketMessage.data.text = _clsWebSocketMessage.data.text.Insert(_clsWebSocketMessage.data.text.Length, " " & objNewMarkerMidDictation.text)
                                                                m_lstMidDictationCommands.Remove(lstSegmentCommands(0))
                                                                continueFlag = YES
                                                                m_clsMXLogging.UpdateActivityLog(922395, "Mid Dictation Command added to word marker collection (CASE2B)", 2, 4)
                                                            End If

                                                        ElseIf i = _clsWebSocketMessage.data.markers.Count - 1 Then
                                                            ' CASE3A puts a command after the last marker's
                                                            ' start at the end of the text, with the same
                                                            ' arithmetic as CASE2B.
                                                            If lstSegmentCommands.Item(0).AudioOffset > _clsWebSocketMessage.data.markers(i).audioStart Then
                                                                'Inserted command after last marker 
                                                                Dim objNewMarkerMidDictation As New clsWebSocketMessage.clsMarkers
                                                                objNewMarkerMidDictation.audioStart = lstSegmentCommands.Item(0).AudioOffset
                                                                objNewMarkerMidDictation.audioLength = lstSegmentCommands.Item(0).AudioLength
                                                                objNewMarkerMidDictation.text = lstSegmentCommands.Item(0).ID
                                                                objNewMarkerMidDictation.textLength = lstSegmentCommands.Item(0).ID.Length
                                                                objNewMarkerMidDictation.isMidDictationCommand = YES
                                                                _clsWebSocketMessage.data.markers.Insert(_clsWebSocketMessage.data.markers.Count, objNewMarkerMidDictation)

                                                                _clsWebSocketMessage.data.markers.Item(_clsWebSocketMessage.data.markers.Count - 1).textRelativeStart = _clsWebSocketMessage.data.text.Length + 1
                                                                _clsWebSocketMessage.data.text = _clsWebSocketMessage.data.text.Insert(_clsWebSocketMessage.data.text.Length, " " & objNewMarkerMidDictation.text)

                                                                m_lstMidDictationCommands.Remove(lstSegmentCommands(0))
                                                                continueFlag = YES
                                                                m_clsMXLogging.UpdateActivityLog(922396, "Mid Dictation Command added to word marker collection (CASE3A)", 2, 4)
                                                                Exit For
                                                            ElseIf lstSegmentCommands.Item(0).AudioOffset < _clsWebSocketMessage.data.markers(i).audioStart And lstSegmentCommands.Item(0).AudioOffset > _clsWebSocketMessage.data.markers(i - 1).audioStart Then
                                                                Dim objNewMarkerMidDictation As New clsWebSocketMessage.clsMarkers
                                                                objNewMarkerMidDictation.audioStart = lstSegmentCommands.Item(0).AudioOffset
                                                                objNewMarkerMidDictation.audioLength = lstSegmentCommands.Item(0).AudioLength
                                                                objNewMarkerMidDictation.text = lstSegmentCommands.Item(0).ID
                                                                objNewMarkerMidDictation.textLength = lstSegmentCommands.Item(0).ID.Length
                                                                objNewMarkerMidDictation.isMidDictationCommand = YES
                                                                _clsWebSocketMessage.data.markers.Insert(i, objNewMarkerMidDictation)

                                                                _clsWebSocketMessage.data.text = _clsWebSocketMessage.data.text.Insert(_clsWebSocketMessage.data.markers.Item(i - 1).textRelativeStart + _clsWebSocketMessage.data.markers.Item(i - 1).textLength, " " & objNewMarkerMidDictation.text)
                                                                _clsWebSocketMessage.data.markers.Item(i).textRelativeStart = _clsWebSocketMessage.data.markers.Item(i - 1).textRelativeStart + _clsWebSocketMessage.data.markers.Item(i - 1).textLength + 1

                                                                For k As Int32 = i + 1 To _clsWebSocketMessage.data.markers.Count - 1
                                                                    ' The shift starts after the new marker, so only the
                                                                    ' markers pushed right by the insertion move.
                                                                    _clsWebSocketMessage.data.markers.Item(k).textRelativeStart += objNewMarkerMidDictation.text.Length + 1
                                                                Next

                                                                m_lstMidDictationCommands.Remove(lstSegmentCommands(0))
                                                                continueFlag = YES
                                                                m_clsMXLogging.UpdateActivityLog(922397, "Mid Dictation Command added to word marker collection (CASE3B)", 2, 4)
                                                                Exit For
                                                            End If
                                                        Else
                                                            ' CASE4 places the command between two middle
                                                            ' markers, i-1 and i, using the same insertion and
                                                            ' shifting as CASE3B.
                                                            If lstSegmentCommands.Item(0).AudioOffset < _clsWebSocketMessage.data.markers(i).audioStart And lstSegmentCommands.Item(0).AudioOffset > _clsWebSocketMessage.data.markers(i - 1).audioStart Then
                                                                Dim objNewMarkerMidDictation As New clsWebSocketMessage.clsMarkers
                                                                objNewMarkerMidDictation.audioStart = lstSegmentCommands.Item(0).AudioOffset
                                                                objNewMarkerMidDictation.audioLength = lstSegmentCommands.Item(0).AudioLength
                                                                objNewMarkerMidDictation.text = lstSegmentCommands.Item(0).ID
                                                                objNewMarkerMidDictation.textLength = lstSegmentCommands.Item(0).ID.Length
                                                                objNewMarkerMidDictation.isMidDictationCommand = YES
                                                                _clsWebSocketMessage.data.markers.Insert(i, objNewMarkerMidDictation)
                                                                _clsWebSocketMessage.data.text = _clsWebSocketMessage.data.text.Insert(_clsWebSocketMessage.data.markers.Item(i - 1).textRelativeStart + _clsWebSocketMessage.data.markers.Item(i - 1).textLength, " " & objNewMarkerMidDictation.text)
                                                                _clsWebSocketMessage.data.markers.Item(i).textRelativeStart = _clsWebSocketMessage.data.markers.Item(i - 1).textRelativeStart + _clsWebSocketMessage.data.markers.Item(i - 1).textLength + 1

                                                                For k As Int32 = i + 1 To _clsWebSocketMessage.data.markers.Count - 1
                                                                    _clsWebSocketMessage.data.markers.Item(k).textRelativeStart += objNewMarkerMidDictation.text.Length + 1
                                                                Next

                                                                m_lstMidDictationCommands.Remove(lstSegmentCommands(0))
                                                                continueFlag = YES
                                                                m_clsMXLogging.UpdateActivityLog(922398, "Mid Dictation Command added to word marker collection (CASE4)", 2, 4)
                                                                Exit For
                                                            End If
                                                        End If
                                                    Next

                                                End If
                                            Else
                                                doContinue = NO
                                            End If
                                        End SyncLock
                                        ' More than 100 passes stops insertion and logs the
                                        ' fail-safe. Any commands still queued wait for later
                                        ' messages.
                                        If intAddMarkerCount > 100 Then
                                            doContinue = NO
                                            m_clsMXLogging.UpdateActivityLog(922399, "Mid Dictation Command processing exited due to fail safe", 1, 4)
                                        End If
                                        ' continueFlag is set only when a command was inserted, so
                                        ' a pass where the earliest command fits no case ends the
                                        ' loop.
                                        If continueFlag = NO Then
                                            doContinue = NO

                                        End If

                                    End While
                                ElseIf m_lstMidDictationCommands.Count > 0 Then
                                    Dim doContinue As Boolean = True
                                    While doContinue
                                        intAddMarkerCount = CShort(intAddMarkerCount + 1)
                                        Dim continueFlag As Boolean = False
                                        SyncLock m_lstMidDictationCommands
                                            Dim lstQueuedCommands = (From s In m_lstMidDictationCommands Order By s.AudioOffset Select s).ToList
                                            If lstQueuedCommands.Count > 0 Then
                                                If lstQueuedCommands.Item(0).AudioOffset <= _clsWebSocketMessage.data.includedTime Then
                                                    ' CASE5 replaces the text with the command ID, as
                                                    ' CASE1 does, including the leading space once
                                                    ' earlier text has been emitted.
                                                    If _clsWebSocketMessage.data.markers.Count = 0 Then

                                                        'Inserting first marker which was a mid dictation command
                                                        Dim objNewMarkerMidDictation As New clsWebSocketMessage.clsMarkers
                                                        objNewMarkerMidDictation.audioStart = lstQueuedCommands(0).AudioOffset
                                                        objNewMarkerMidDictation.audioLength = lstQueuedCommands(0).AudioLength
                                                        objNewMarkerMidDictation.text = lstQueuedCommands(0).ID
                                                        objNewMarkerMidDictation.textLength = lstQueuedCommands(0).ID.Length
                                                        objNewMarkerMidDictation.isMidDictationCommand = YES
                                                        _clsWebSocketMessage.data.markers.Insert(0, objNewMarkerMidDictation)

                                                        If m_strDroppedText = "" Then
                                                            _clsWebSocketMessage.data.text = objNewMarkerMidDictation.text
                                                            _clsWebSocketMessage.data.markers.Item(0).textRelativeStart = 0
                                                        Else
                                                            _clsWebSocketMessage.data.text = " " & objNewMarkerMidDictation.text
                                                            _clsWebSocketMessage.data.markers.Item(0).textRelativeStart = 1

                                                        End If
                                                        m_lstMidDictationCommands.Remove(lstQueuedCommands(0))
                                                        continueFlag = YES
                                                        m_clsMXLogging.UpdateActivityLog(922400, "Mid Dictation Command added to word marker collection (CASE5)", 2, 4)
                                                    Else
                                                        ' CASE6 appends the command after any existing
                                                        ' markers, starting one past the current text end,
                                                        ' because the appended text begins with a space.
                                                        Dim objNewMarkerMidDictation As New clsWebSocketMessage.clsMarkers
                                                        objNewMarkerMidDictation.audioStart = lstQueuedCommands(0).AudioOffset
                                                        objNewMarkerMidDictation.audioLength = lstQueuedCommands(0).AudioLength
                                                        objNewMarkerMidDictation.text = lstQueuedCommands(0).ID
                                                        objNewMarkerMidDictation.textLength = lstQueuedCommands(0).ID.Length
                                                        objNewMarkerMidDictation.isMidDictationCommand = YES
                                                        _clsWebSocketMessage.data.markers.Insert(_clsWebSocketMessage.data.markers.Count, objNewMarkerMidDictation)
                                                        _clsWebSocketMessage.data.markers.Item(_clsWebSocketMessage.data.markers.Count - 1).textRelativeStart = _clsWebSocketMessage.data.text.Length + 1
                                                        _clsWebSocketMessage.data.text = _clsWebSocketMessage.data.text.Insert(_clsWebSocketMessage.data.text.Length, " " & objNewMarkerMidDictation.text)
                                                        m_lstMidDictationCommands.Remove(lstQueuedCommands(0))
                                                        continueFlag = YES
                                                        m_clsMXLogging.UpdateActivityLog(922401, "Mid Dictation Command added to word marker collection (CASE6)", 2, 4)

                                                    End If
                                                End If
                                            Else
                                                doContinue = NO
                                            End If

                                        End SyncLock
                                        If intAddMarkerCount > 100 Then
                                            doContinue = NO
                                            m_clsMXLogging.UpdateActivityLog(922402, "Mid Dictation Command processing exited due to fail safe", 1, 4)
                                        End If
                                        ' As in the other loop, one insertion per pass and a pass
                                        ' with no insertion ends the loop.
                                        If continueFlag = NO Then doContinue = NO

                                    End While
                                End If

                                'For Flex Correct scenario - number <command> which should be ' <Number><Command>'
                                If m_blnEnableMidDictationCommands Then
                                    ' The previous segment ended with a mid-dictation command, so
                                    ' a space is added in front of this segment's first word. For
                                    ' example, first marker "two" at 0 in "two words" becomes "
                                    ' two" with length 4, the text becomes " two words", and the
                                    ' next marker moves from 4 to 5.
                                    If m_blnLastSegmentEndedWithNumberFollowedByCommand Then
                                        If _clsWebSocketMessage.data.markers.Count > 0 Then
                                            m_clsMXLogging.UpdateActivityLog(922418, "Adjusting Text And Word Markers For Number After Command (CASE1)", 4, 4)
                                            _clsWebSocketMessage.data.markers.Item(0).text = " " & _clsWebSocketMessage.data.markers.Item(0).text
                                            _clsWebSocketMessage.data.markers.Item(0).textLength += 1
                                            _clsWebSocketMessage.data.text = _clsWebSocketMessage.data.text.Insert(_clsWebSocketMessage.data.markers.Item(0).textRelativeStart, " ")
                                            If _clsWebSocketMessage.data.markers.Count > 1 Then
                                                For intCount As Int32 = 1 To _clsWebSocketMessage.data.markers.Count - 1
                                                    _clsWebSocketMessage.data.markers.Item(intCount).textRelativeStart += 1
                                                Next
                                            End If

                                        End If
                                    End If
                                End If


                                If m_blnEnableMidDictationCommands Then
                                    ' This checks for the case where a command is submitted immediately after a word (without a leading space)
                                    If _clsWebSocketMessage.data.markers.Count > 0 Then
                                        ' Each command marker followed by another marker must have
                                        ' a space just before that marker. If it doesn't, a space
                                        ' is inserted at the next marker's start, and that
                                        ' marker's text and length absorb it. For example, "
                                        ' boldhello world" becomes " bold hello world", and world
                                        ' moves from 11 to 12.
                                        For intCount As Int16 = 0 To CShort(_clsWebSocketMessage.data.markers.Count - 1)

                                            If _clsWebSocketMessage.data.markers.Item(intCount).isMidDictationCommand Then
                                                If intCount < _clsWebSocketMessage.data.markers.Count - 1 Then
                                                    If _clsWebSocketMessage.data.text.Substring(_clsWebSocketMessage.data.markers.Item(intCount + 1).textRelativeStart - 1, 1) <> " " Then
                                                        m_clsMXLogging.UpdateActivityLog(922416, "Adjusting Text And Word Markers For Number After Command (CASE3)", 4, 4)
                                                        _clsWebSocketMessage.data.markers.Item(intCount + 1).text = " " & _clsWebSocketMessage.data.markers.Item(intCount + 1).text
                                                        _clsWebSocketMessage.data.markers.Item(intCount + 1).textLength += 1
                                                        _clsWebSocketMessage.data.text = _clsWebSocketMessage.data.text.Insert(_clsWebSocketMessage.data.markers.Item(intCount + 1).textRelativeStart, " ")
                                                        If intCount + 2 < _clsWebSocketMessage.data.markers.Count Then
                                                            For intCount2 As Int32 = intCount + 2 To _clsWebSocketMessage.data.markers.Count - 1
                                                                _clsWebSocketMessage.data.markers.Item(intCount2).textRelativeStart += 1
                                                            Next
                                                        End If
                                                    End If
                                                End If
                                            End If

                                        Next
                                    End If

                                End If

                                ' Reset each stable message and set again only when this segment's
                                ' last marker is a spliced command. The next message reads it to
                                ' add its leading space.
                                m_blnLastSegmentEndedWithNumberFollowedByCommand = NO
                                If m_blnEnableMidDictationCommands Then
                                    If _clsWebSocketMessage.data.markers.Count > 0 Then
                                        If _clsWebSocketMessage.data.markers.Item(_clsWebSocketMessage.data.markers.Count - 1).isMidDictationCommand Then
                                            m_blnLastSegmentEndedWithNumberFollowedByCommand = YES
                                        End If
                                    End If
                                End If


                                ' Logs the markers after all splicing and spacing, together with
                                ' includedTime, so the changes to positions can be checked against
                                ' the server's originals.
                                If m_blnEnableMidDictationCommands Then

                                    For Each objMarker As clsWebSocketMessage.clsMarkers In _clsWebSocketMessage.data.markers
                                        m_clsMXLogging.UpdateActivityLog(922403, "FINAL MARKERS:=" & objMarker.text & "  TextPosition:=" & objMarker.textRelativeStart & " AudioPosition:=" & objMarker.audioStart & " AudioLength:=" & objMarker.audioLength, 5, 4)

                                    Next
                                    m_clsMXLogging.UpdateActivityLog(922404, "Mid Dictation included audio time:=" & _clsWebSocketMessage.data.includedTime.ToString, 2, 4)

                                End If

                                'Hold to the next segment if the current segment ending in a command which we don't check
                                If _clsWebSocketMessage.data.text.Trim(" ").ToLower.EndsWith("all caps") OrElse Not CommandExists(_clsWebSocketMessage.data.text, NO, strCommandID, intVoiceCommandID) Then
                                    'we are not at the end of a segment, or the end of the segment is a command which we can't hold for a later point so the only way this
                                    'works is if the command is in the next segment.
                                    If Not _clsWebSocketMessage.data.textDone Then
                                        For Each strCommand As String In m_lstWordsToHoldSegmentFor
                                            If _clsWebSocketMessage.data.text.ToLower.EndsWith(strCommand.ToLower) Then
                                                blnSSCommand = YES
                                                m_strHoldSegmentText &= _clsWebSocketMessage.data.text
                                                m_clsMXLogging.UpdateActivityLog(922178, "Segment Text Being Held: " & m_strHoldSegmentText, 3, 4)
                                                Exit For
                                            End If

                                        Next
                                    End If

                                End If

                                'merge the segemnts together if we have an all caps command such as turn it all caps off and all caps on
                                If (_clsWebSocketMessage.data.text.ToLower.TrimStart(" ") = "on" OrElse _clsWebSocketMessage.data.text.ToLower.TrimStart(" ").StartsWith("on ") OrElse _clsWebSocketMessage.data.text.ToLower.TrimStart(" ") = "off" OrElse _clsWebSocketMessage.data.text.ToLower.TrimStart(" ").StartsWith("off ")) AndAlso strLastSentenceText.ToLower.TrimEnd(" ").EndsWith("all caps") Then
                                    If VoiceCommandPositions.Count > 0 Then
                                        If VoiceCommandPositions.Item(VoiceCommandPositions.Count - 1).Text.ToLower.Trim = "all caps" Then
                                            'We need to merge these segments together
                                            m_clsMXLogging.UpdateActivityLog(922247, "All Caps On / All Caps Off detected across segments, merging segments", 3, 4)
                                            _clsWebSocketMessage.data.markers.Item(0).text = "all caps " & _clsWebSocketMessage.data.markers.Item(0).text.TrimStart(" ")
                                            _clsWebSocketMessage.data.text = "all caps " & _clsWebSocketMessage.data.text.TrimStart(" ")
                                            VoiceCommandPositions.RemoveAt(VoiceCommandPositions.Count - 1)
                                        End If
                                    End If
                                End If

                                'build up the list for selection replace commands
                                strLastSentenceText = _clsWebSocketMessage.data.text
                                ' The text is recorded as the last sentence for the next "all
                                ' caps" check and added to the full stable text. Both happen after
                                ' the merge and before held text is put in front.
                                m_strFullStableText += _clsWebSocketMessage.data.text

                                ' Held text is put in front of this message in two cases. The
                                ' first is when this message is not itself held, text is held and
                                ' this text is not empty. The second is when this message is final
                                ' and text is held. For example, a held " all" followed by " caps
                                ' on" gives " all caps on".
                                If Not (blnSSCommand OrElse m_strHoldSegmentText = "" OrElse _clsWebSocketMessage.data.text = "") OrElse (_clsWebSocketMessage.data.textDone AndAlso m_strHoldSegmentText <> "") Then
                                    'Make sure we're not merging segments where we don't want to merge the segments

                                    Dim strSSCommandID As String = ""
                                    Dim intSSVoiceCommandID As Integer = 0

                                    Dim blnIsLastSegmentCommand As Boolean = NO
                                    ' A held segment that is itself a command, followed by an
                                    ' empty final message, is dropped rather than put in front.
                                    ' Only the other branch clears m_strHoldSegmentText.
                                    If CommandExists(m_strHoldSegmentText, NO, strSSCommandID, intSSVoiceCommandID) AndAlso _clsWebSocketMessage.data.text = "" AndAlso _clsWebSocketMessage.data.textDone Then
                                        'This will discard the last segments text for a command which occured at the end of the last segment but didn't execute until the next utterance
                                        'This only occurs if the Text Done flag is set to false for the last utterance and then the later set via a timeout. As a typical segment ending command does not
                                        'have text with it, the test for an empty text field is the best indicator.
                                        m_clsMXLogging.UpdateActivityLog(922239, "Discarding held text due to S&S command", 2, 4)
                                        blnIsLastSegmentCommand = True
                                    End If

                                    If blnIsLastSegmentCommand = NO Then
                                        'We have some text to add to the new segment which did not match any command
                                        If m_strHoldSegmentText.ToLower.EndsWith("lower-case") AndAlso _clsWebSocketMessage.data.text.ToLower.StartsWith(" that") Then
                                            'patch up test lower-case that
                                            m_strHoldSegmentText = m_strHoldSegmentText.Replace("lower-case", "[lower_case_that]")
                                            m_strHoldSegmentText = m_strHoldSegmentText.Replace("LOWER-CASE", "[lower_case_that]")
                                            _clsWebSocketMessage.data.text = Replace(_clsWebSocketMessage.data.text, " that", "", 1, 1)
                                        End If
                                        _clsWebSocketMessage.data.text = m_strHoldSegmentText & _clsWebSocketMessage.data.text
                                        m_clsMXLogging.UpdateActivityLog(922179, "Held Segment Text Added To New Segment: " & m_strHoldSegmentText, 3, 4)
                                        ' The first marker's text also takes the held text, so the
                                        ' marker matching below sees the joined words. A held "
                                        ' all" is added as "all ". Other held text is joined with
                                        ' one space only when neither side already has one. Marker
                                        ' positions and lengths are not changed.
                                        If m_strHoldSegmentText = " all" Then
                                            If _clsWebSocketMessage.data.markers.Count > 0 Then
                                                _clsWebSocketMessage.data.markers.Item(0).text = "all " & _clsWebSocketMessage.data.markers.Item(0).text
                                            End If
                                        Else
                                            If _clsWebSocketMessage.data.markers.Count > 0 Then
                                                'the hold segment wasn't all caps OR all, so we need to mutate the markers
                                                If Not m_strHoldSegmentText.EndsWith(" ") AndAlso Not _clsWebSocketMessage.data.markers.Item(0).text.StartsWith(" ") Then
                                                    _clsWebSocketMessage.data.markers.Item(0).text = m_strHoldSegmentText & " " & _clsWebSocketMessage.data.markers.Item(0).text
                                                Else
                                                    _clsWebSocketMessage.data.markers.Item(0).text = m_strHoldSegmentText & _clsWebSocketMessage.data.markers.Item(0).text
                                                End If
                                                m_clsMXLogging.UpdateActivityLog(922241, "New full text:'" & _clsWebSocketMessage.data.markers.Item(0).text & "'", 5, 4)
                                            End If
                                        End If
                                        ' Cleared once joined, so the same held text cannot be put
                                        ' in front of a later segment again.
                                        m_strHoldSegmentText = ""
                                    End If

                                End If

                                ' A spoken on or off after a caps-lock token decides its final
                                ' state, and the spoken word is removed. For example,
                                ' "[caps_lock_off] on" becomes "[caps_lock_on]". The \b stops a
                                ' longer word such as "online" from matching.
                                If _clsWebSocketMessage.data.text <> "" Then
                                    'Replace all caps back to normal
                                    _clsWebSocketMessage.data.text = System.Text.RegularExpressions.Regex.Replace(_clsWebSocketMessage.data.text, "\[caps_lock_on\] on\b", "[caps_lock_on]")
                                    _clsWebSocketMessage.data.text = System.Text.RegularExpressions.Regex.Replace(_clsWebSocketMessage.data.text, "\[caps_lock_on\] off\b", "[caps_lock_off]")
                                    _clsWebSocketMessage.data.text = System.Text.RegularExpressions.Regex.Replace(_clsWebSocketMessage.data.text, "\[caps_lock_off\] on\b", "[caps_lock_on]")
                                    _clsWebSocketMessage.data.text = System.Text.RegularExpressions.Regex.Replace(_clsWebSocketMessage.data.text, "\[caps_lock_off\] off\b", "[caps_lock_off]")
                                End If

                                ' A held segment raises nothing now. Its text waits in
                                ' m_strHoldSegmentText for the next segment.
                                If blnSSCommand Then
                                    'This is a special case for a multi utterance which start with a command and ends with dictation text
                                    'This should only happen if part of a text segment ends with an ending command like 'heading one'

                                ElseIf _clsWebSocketMessage.data.textDone Then

                                    'Game over on this dictation. We want to process the next dictation
                                    m_strLastReceivedText = _clsWebSocketMessage.data.text
                                    ' Final text is raised as a single event with isFinal set, and
                                    ' no per-marker command matching is done. Setting both flags
                                    ' ends the loop after this pass and stops the exit path from
                                    ' raising a second, empty final event.
                                    m_strDroppedText &= _clsWebSocketMessage.data.text
                                    RaiseEvent FastDictationTranscribedTextReceivedInternal(_clsWebSocketMessage.data.text, "", YES, m_strDictationID, 0)
                                    blnSuccess = YES
                                    blnProcessingFinished = YES

                                    Console.WriteLine("Fast Dictation Is Final")

                                    If _clsWebSocketMessage.data.markers.Count > 0 And Not m_clsRaldeRen Is Nothing Then
                                        ' The processed-audio time is the recording start plus the
                                        ' last marker's adjusted start plus its length, in
                                        ' seconds. For example, if GetAdjustedAudioStart returns
                                        ' 12.4 and the length is 0.6, the time is 13.0 s after
                                        ' recording started.
                                        m_dtAudioProcessedTime = m_clsRaldeRen.StartingRecordingTimeStamp.AddSeconds(CDbl(GetAdjustedAudioStart(_clsWebSocketMessage.data.markers.Item(_clsWebSocketMessage.data.markers.Count - 1).audioStart) + _clsWebSocketMessage.data.markers.Item(_clsWebSocketMessage.data.markers.Count - 1).audioLength))
                                        m_clsMXLogging.UpdateActivityLog(922257, "Last Marker Time:=" & _clsWebSocketMessage.data.markers.Item(_clsWebSocketMessage.data.markers.Count - 1).audioStart & ", Adjusted:=" & GetAdjustedAudioStart(_clsWebSocketMessage.data.markers.Item(_clsWebSocketMessage.data.markers.Count - 1).audioStart) & ", AudioProcessedTime:=" & m_dtAudioProcessedTime.ToString("yyyy-MM-dd HH:mm:ss.fff"), 5, 4)
                                    End If
                                Else
                                    'Dim dtWordMarkerStartTime As DateTime
                                    'Dim dtWordMarkerEndTime As DateTime
                                    Dim strFinalCommandID As String = ""
                                    Dim intFinalVoiceCommandID As Integer = 0
                                    Dim blnIndicatorsDisplayed As Boolean = NO
                                    ' Listeners are asked whether indicators are showing. If
                                    ' blnIndicatorsDisplayed is True after the event, the listed
                                    ' misrecognitions of select are replaced with "select" in the
                                    ' text.
                                    RaiseEvent GetIndicatorsDisplayedEvent(blnIndicatorsDisplayed)
                                    If blnIndicatorsDisplayed Then
                                        _clsWebSocketMessage.data.text = System.Text.RegularExpressions.Regex.Replace(_clsWebSocketMessage.data.text, "\b(selected|Selected|slept|Slept|slump|Slump|slick|Slick|Schlecht)\b", "select")
                                    End If
                                    'If the early signal says we interupted DLA, this causes the text overwrite issue and we need to hardcode select
                                    Dim markerCount As Integer = 0
                                    ' "[delete]" markers that come before a navigation word get
                                    ' the plain word delete. The four text replacements below make
                                    ' the same change to the text, so markers and text stay
                                    ' aligned for command lookup.
                                    For Each objMarker In _clsWebSocketMessage.data.markers
                                        Dim nextidx As Integer = markerCount + 1
                                        If (objMarker.text.ToLower = "[delete]") AndAlso (nextidx < _clsWebSocketMessage.data.markers.Count) AndAlso (Not (_clsWebSocketMessage.data.markers(nextidx).text.ToLower <> "next" AndAlso _clsWebSocketMessage.data.markers(nextidx).text.ToLower <> "previous" AndAlso _clsWebSocketMessage.data.markers(nextidx).text.ToLower <> "sentence") OrElse _clsWebSocketMessage.data.markers(nextidx).text.ToLower = "last") Then
                                            objMarker.text = "delete"
                                        End If
                                        markerCount = markerCount + 1
                                    Next

                                    _clsWebSocketMessage.data.text = _clsWebSocketMessage.data.text.Replace("[delete] next", "delete next")
                                    _clsWebSocketMessage.data.text = _clsWebSocketMessage.data.text.Replace("[delete] last", "delete last")
                                    _clsWebSocketMessage.data.text = _clsWebSocketMessage.data.text.Replace("[delete] previous", "delete previous")
                                    _clsWebSocketMessage.data.text = _clsWebSocketMessage.data.text.Replace("[delete] sentence", "delete sentence")
                                    m_clsMXLogging.UpdateActivityLog(922240, "Scanning final text for S&S Commands:" & GetDebugText(_clsWebSocketMessage.data.text), 5, 4)
                                    ' If the whole text contains a command, each marker is checked
                                    ' as the start of a command. The two-word starters listed next
                                    ' are tried first, and otherwise the marker's own word is
                                    ' used. Each marker that is a command becomes a new
                                    ' VoiceCommandPosition.
                                    If CommandExists(_clsWebSocketMessage.data.text, NO, strFinalCommandID, intFinalVoiceCommandID) Then
                                        Dim intCount As Integer = 0
                                        Dim strSearchString As String = ""
                                        For Each objMarker In _clsWebSocketMessage.data.markers
                                            Dim nextidx As Integer = intCount + 1
                                            If (objMarker.text.ToLower = "insert") AndAlso (nextidx < _clsWebSocketMessage.data.markers.Count) AndAlso (_clsWebSocketMessage.data.markers(nextidx).text.ToLower = "after") Then
                                                strSearchString = "insert after"
                                            ElseIf (objMarker.text.ToLower = "insert") AndAlso (nextidx < _clsWebSocketMessage.data.markers.Count) AndAlso (_clsWebSocketMessage.data.markers(nextidx).text.ToLower = "before") Then
                                                strSearchString = "insert before"
                                            ElseIf (objMarker.text.ToLower = "select") AndAlso (nextidx < _clsWebSocketMessage.data.markers.Count) AndAlso (_clsWebSocketMessage.data.markers(nextidx).text.ToLower = "word") Then
                                                strSearchString = "select word"
                                            ElseIf (objMarker.text.ToLower = "select") AndAlso (nextidx < _clsWebSocketMessage.data.markers.Count) AndAlso (_clsWebSocketMessage.data.markers(nextidx).text.ToLower = "through") Then
                                                strSearchString = "select through"
                                            ElseIf (objMarker.text.ToLower = "command") AndAlso (nextidx < _clsWebSocketMessage.data.markers.Count) AndAlso (_clsWebSocketMessage.data.markers(nextidx).text.ToLower = "select") Then
                                                strSearchString = "command select"
                                            ElseIf (objMarker.text.ToLower = "all") AndAlso (nextidx < _clsWebSocketMessage.data.markers.Count) AndAlso (_clsWebSocketMessage.data.markers(nextidx).text.ToLower = "caps") AndAlso (intCount + 2 < _clsWebSocketMessage.data.markers.Count) AndAlso (_clsWebSocketMessage.data.markers(intCount + 2).text.ToLower <> "on") AndAlso (_clsWebSocketMessage.data.markers(intCount + 2).text.ToLower <> "off") Then
                                                strSearchString = "all caps"
                                            Else
                                                ' Single words are normalised with the same select
                                                ' regex, which changes the marker text in place for
                                                ' all later matching, and then used as the search
                                                ' string.
                                                objMarker.text = System.Text.RegularExpressions.Regex.Replace(objMarker.text, "\b(selected|Selected|slept|Slept|slump|Slump|slick|Slick|Schlecht)\b", "select")
                                                strSearchString = objMarker.text
                                            End If
                                            'Now to try for one word commands.
                                            If CommandExists(strSearchString, NO, strFinalCommandID, intFinalVoiceCommandID) Then
                                                m_clsMXLogging.UpdateActivityLog(922203, "Added select and say command audio markers for " & strSearchString & " plus 2.5 seconds", 4, 4)
                                                ' The command's text starts from whatever
                                                ' strFinalCommandID holds after the CommandExists
                                                ' call. Each later marker that starts within 2.5 s
                                                ' after this marker ends is added to it. For
                                                ' example, "select" at 3.0 s with length 0.4 sets a
                                                ' window ending at 5.9 s, so markers starting before
                                                ' 5.9 s are appended.
                                                For intCount2 As Integer = intCount + 1 To _clsWebSocketMessage.data.markers.Count - 1
                                                    'Second marker start point gets added to commandstart plus command length plus 2.5 seconds 
                                                    If CDbl(_clsWebSocketMessage.data.markers(intCount2).audioStart) < CDbl(objMarker.audioStart + objMarker.audioLength) + 2.5 Then
                                                        strFinalCommandID = strFinalCommandID & " " & _clsWebSocketMessage.data.markers(intCount2).text
                                                    End If
                                                Next
                                                ' Doubled words appear when the second word of a
                                                ' two-word starter is appended again. For example,
                                                ' "insert after" plus " after the" gives "insert
                                                ' after after the", which becomes "insert after
                                                ' the".
                                                strFinalCommandID = strFinalCommandID.Replace("after after", "after").Replace("before before", "before").Replace("caps caps", "caps")
                                                ' The new position starts at the marker's audio time
                                                ' and lasts for the marker length plus 2500 ms. For
                                                ' the example above that is 400 + 2500 = 2900 ms.
                                                ' Confidence -1 makes the markup below leave out a
                                                ' confidence value.
                                                VoiceCommandPositions.Add(New VoiceCommandPosition(m_clsRaldeRen.StartingRecordingTimeStamp.AddSeconds(CDbl(objMarker.audioStart)), CInt((objMarker.audioLength * 1000) + 2500), strFinalCommandID, -1, True))
                                            End If
                                            intCount = intCount + 1
                                        Next

                                    End If

                                    ' objVoiceCommandList holds markers used up by commands, which
                                    ' are kept out of plain text. objVoiceCommandListReraise holds
                                    ' positions matched or raised in this message, and these are
                                    ' marked CommandRaised at the end. strSelectThroughTextToRaise
                                    ' gathers command markup waiting to be raised.
                                    Dim objVoiceCommandList As New List(Of clsWebSocketMessage.clsMarkers)
                                    Dim objVoiceCommandRemoveList As New List(Of VoiceCommandPosition)
                                    Dim objVoiceCommandListReraise As New List(Of VoiceCommandPosition)
                                    Dim strPlainText As String = String.Empty
                                    Dim strSelectThroughTextToRaise As String = String.Empty
                                    Dim intPastTextToRemoveTotal As Short = 0
                                    Dim decMarkerOverlapSecs As Decimal = 0
                                    ' dtLastUtterancePositionEndTime is a field, reset to Nothing
                                    ' (DateTime.MinValue) so that at first no command is skipped
                                    ' for starting before it.
                                    dtLastUtterancePositionEndTime = Nothing
                                    Dim intCommandLengthInWords As Integer = 0
                                    Dim dtCommandAudioStartTime As DateTime = Nothing
                                    Dim dtLastMarkerEndTime As DateTime = Nothing
                                    Dim objVoiceCommandsToRaiseList As New List(Of VoiceCommandPosition)
                                    Dim intLastProcessedPlainTextPosition As Integer = 0
                                    Dim strSkipField As String = ""

                                    ' The whole text is recorded as received and emitted, and it
                                    ' is the default plain text. The marker-driven paths below
                                    ' replace it when there are markers.
                                    m_strLastReceivedText = _clsWebSocketMessage.data.text
                                    m_strDroppedText &= _clsWebSocketMessage.data.text

                                    strPlainText = _clsWebSocketMessage.data.text

                                    ' At log level 5 every known command position is listed. The
                                    ' flag is set around the loop and cleared in Finally.
                                    If m_clsMXLogging.LogLevel >= 5 Then
                                        Try
                                            m_clsMXLogging.UpdateActivityLog(921640, "===================== Text:" & GetLogText(strPlainText) & " =====================", 5, 4)
                                            m_blnVoiceCommandPositionsLocked = YES
                                            For Each objPos In VoiceCommandPositions
                                                m_clsMXLogging.UpdateActivityLog(921641, "Command:=" & objPos.Text & ", CommandRaised:=" & objPos.CommandRaised & ", Start:=" & objPos.StartTime.ToString("HH:mm:ss.fff") & ", End:=" & objPos.EndTime.ToString("HH:mm:ss.fff"), 5, 4)
                                            Next
                                        Catch ex As Exception
                                        Finally
                                            m_blnVoiceCommandPositionsLocked = NO
                                        End Try

                                    End If

                                    '<note that we should not be removing past text when audio play block is set and end block disabled>
                                    If _clsWebSocketMessage.data.markers.Count > 0 AndAlso VoiceCommandPositions.Count > 0 Then


                                        'Adding this to ensure we are not losing commands when we need to use late arriving commands against late arriving audio blocks
                                        If m_clsMXLogging.LogLevel >= 5 Then
                                            For Each marker In _clsWebSocketMessage.data.markers
                                                dtWordMarkerStartTime = m_clsRaldeRen.StartingRecordingTimeStamp.AddSeconds(CDbl(marker.audioStart))
                                                dtWordMarkerEndTime = dtWordMarkerStartTime.AddSeconds(CDbl(marker.audioLength))
                                                m_clsMXLogging.UpdateActivityLog(921642, "WordMarker:=" & GetLogText(marker.text) & ", Start:=" & dtWordMarkerStartTime.ToString("HH:mm:ss.fff") & ", End:=" & dtWordMarkerEndTime.ToString("HH:mm:ss.fff") & ", AudioLength:=" & marker.audioLength, 5, 4)
                                            Next

                                        End If

                                        ' strAudioTextCalculator collects, across markers, the
                                        ' lowercased words that form the start of an unraised
                                        ' command's text. This lets a multi-word command take its
                                        ' words even with little time overlap.
                                        Try
                                            Dim strAudioTextCalculator As String = String.Empty
                                            For Each marker In _clsWebSocketMessage.data.markers
                                                ' Marker offsets in seconds become absolute times
                                                ' measured from the recording start, the same
                                                ' timeline as the command positions' StartTime and
                                                ' EndTime.
                                                dtWordMarkerStartTime = m_clsRaldeRen.StartingRecordingTimeStamp.AddSeconds(CDbl(marker.audioStart))
                                                dtWordMarkerEndTime = dtWordMarkerStartTime.AddSeconds(CDbl(marker.audioLength))
                                                m_clsMXLogging.UpdateActivityLog(921643, "Marker:" & GetLogText(marker.text), 5, 4)
                                                m_blnVoiceCommandPositionsLocked = YES
                                                Try
                                                    ' ChangeType positions are never matched. RemoveOnly
                                                    ' positions skip the time filter. Any other position
                                                    ' starting before dtLastUtterancePositionEndTime is
                                                    ' skipped because an earlier complete match has
                                                    ' already used up that stretch of audio.
                                                    For Each commandposition In VoiceCommandPositions
                                                        If commandposition.ChangeType Then Continue For
                                                        If commandposition.RemoveOnly Then
                                                        ElseIf commandposition.StartTime < dtLastUtterancePositionEndTime Then
                                                            Continue For
                                                        End If

                                                        decMarkerOverlapSecs = 0

                                                        ' Case one, the marker starts inside the command
                                                        ' window. Overlap is the whole marker length if the
                                                        ' marker also ends inside, otherwise the part before
                                                        ' the command ends. For example, a command from 10.0
                                                        ' to 11.0 and a marker at 10.8 lasting 0.5 overlap
                                                        ' by 0.2 s. A bracketed marker under 0.35 s is
                                                        ' forced to 1 so it counts as inside.
                                                        If dtWordMarkerStartTime >= commandposition.StartTime AndAlso dtWordMarkerStartTime < commandposition.EndTime Then
                                                            m_clsMXLogging.UpdateActivityLog(922491, "Reco text starts after start and before end", 5, 4)
                                                            If dtWordMarkerEndTime <= commandposition.EndTime Then
                                                                decMarkerOverlapSecs = marker.audioLength
                                                            Else
                                                                decMarkerOverlapSecs = CDec((commandposition.EndTime - dtWordMarkerStartTime).TotalMilliseconds) / 1000
                                                                'We need to see if we can trick the resolution for commands starting before the start of the marker
                                                                If marker.text.Trim().StartsWith("[") AndAlso decMarkerOverlapSecs < 0.35D Then
                                                                    m_clsMXLogging.UpdateActivityLog(922492, "Command start confirmed, override amount calculation", 5, 4)
                                                                    decMarkerOverlapSecs = 1
                                                                End If
                                                            End If
                                                        ElseIf dtWordMarkerEndTime > commandposition.StartTime AndAlso dtWordMarkerEndTime <= commandposition.EndTime Then
                                                            m_clsMXLogging.UpdateActivityLog(921645, "Reco text ends after start and before end", 5, 4)
                                                            If dtWordMarkerStartTime >= commandposition.StartTime Then
                                                                decMarkerOverlapSecs = marker.audioLength
                                                            Else
                                                                decMarkerOverlapSecs = CDec((dtWordMarkerEndTime - commandposition.StartTime).TotalMilliseconds) / 1000
                                                            End If
                                                        ElseIf dtWordMarkerStartTime < commandposition.StartTime AndAlso dtWordMarkerEndTime > commandposition.StartTime Then
                                                            m_clsMXLogging.UpdateActivityLog(922490, "Reco text starts before command and ends after", 5, 4)
                                                            decMarkerOverlapSecs = CDec((dtWordMarkerEndTime - commandposition.StartTime).TotalMilliseconds) / 1000
                                                        ElseIf marker.text.Trim().StartsWith("[") AndAlso marker.text.Trim().Replace("[", "").Replace("]", "").Replace("_", "").ToLower = commandposition.Text.ToLower Then
                                                            'if we are within 500 milliseconds before the start of the command, let's pretend that the marker is all in the command
                                                            m_clsMXLogging.UpdateActivityLog(922495, "Command match, checking start again", 5, 4)
                                                            If commandposition.StartTime.AddMilliseconds(-500) < dtWordMarkerEndTime Then
                                                                m_clsMXLogging.UpdateActivityLog(922493, "Passing command", 5, 4)
                                                                decMarkerOverlapSecs = 1
                                                            Else
                                                                m_clsMXLogging.UpdateActivityLog(922494, "Not Passing command", 5, 4)
                                                            End If

                                                        End If

                                                        'This code is to add to the total length where a command was raised half way

                                                        Dim strNewCommandText As String = commandposition.Text.ToLower & " "
                                                        ' A marker word that carries on the text of an
                                                        ' unraised command gets a minimum ratio of 0, so it
                                                        ' is accepted whatever its timing. For example, with
                                                        ' "next field", "next" matches "next field " and
                                                        ' then "field" matches as "next field ". Any other
                                                        ' marker must overlap at least 35 % of its length.
                                                        Dim decMinOverlapRatio As Decimal
                                                        If (strNewCommandText.StartsWith(marker.text.ToLower.Trim(" ") & " ") OrElse (strAudioTextCalculator <> "" AndAlso strNewCommandText.StartsWith(strAudioTextCalculator & marker.text.ToLower.Trim(" ") & " "))) AndAlso Not commandposition.CommandRaised Then
                                                            decMinOverlapRatio = 0
                                                            strAudioTextCalculator &= marker.text.ToLower.Trim(" ") & " "
                                                            m_clsMXLogging.UpdateActivityLog(921690, "In Command Based on Text: " & strAudioTextCalculator, 5, 4)
                                                        Else
                                                            decMinOverlapRatio = 0.35D
                                                        End If


                                                        'This handles commands that cam back after everything has been typed up to the ending square bracket
                                                        Dim blnCommandEndMarkerFound As Boolean = False
                                                        ' A marker that ends an unraised command's text is
                                                        ' also accepted, unless the command starts more than
                                                        ' 2 s after the marker ends or the command is
                                                        ' RemoveOnly. This catches commands that arrive
                                                        ' after all their words have already been typed.
                                                        If commandposition.Text.ToLower.EndsWith(GetLogText(marker.text.ToLower.Trim(" "))) AndAlso Not commandposition.CommandRaised Then
                                                            If commandposition.StartTime > dtWordMarkerEndTime.AddSeconds(2) Then
                                                                m_clsMXLogging.UpdateActivityLog(921691, "Marker ignored since command is more than 2 seconds ahead", 5, 4)
                                                            Else
                                                                If commandposition.RemoveOnly = False Then
                                                                    blnCommandEndMarkerFound = YES
                                                                Else
                                                                    m_clsMXLogging.UpdateActivityLog(922244, "Marker ignored a remove only command", 5, 4)
                                                                End If
                                                            End If
                                                        End If
                                                        m_clsMXLogging.UpdateActivityLog(921646, "Marker Block Check: AmountOfMarkerInCommand:=" & decMarkerOverlapSecs & ", AudioLength:=" & marker.audioLength & ", Ratio:=" & (decMarkerOverlapSecs / marker.audioLength).ToString & ", MinRatio:=" & decMinOverlapRatio.ToString & ", EndsWith:=" & blnCommandEndMarkerFound & ", Text:=" & marker.text, 5, 4)

                                                        ' A marker is taken by this command if it is not
                                                        ' already taken and its ratio meets the minimum, or
                                                        ' if it ends the command. For example, 0.2 s overlap
                                                        ' on a 0.5 s marker is 0.4, which passes 0.35. An
                                                        ' end marker already taken is not added a second
                                                        ' time.
                                                        If Not (CollectionContainsMarker(objVoiceCommandList, marker) OrElse decMarkerOverlapSecs / marker.audioLength < decMinOverlapRatio) OrElse blnCommandEndMarkerFound = YES Then
                                                            If Not CollectionContainsMarker(objVoiceCommandList, marker) Then

                                                                objVoiceCommandList.Add(marker)
                                                            End If
                                                            '<MAIN LOGIC TO STOP PROCESSING MARKERS>

                                                            'v4.3.5 changed to account for command text that is not in the markers
                                                            If Not CollectionContainsCommand(objVoiceCommandListReraise, commandposition) Then
                                                                If commandposition.Text.ToLower = "previous field" OrElse commandposition.Text.ToLower = "next field" Then
                                                                    m_clsMXLogging.UpdateActivityLog(922261, "Field command raised", 5, 4)
                                                                    marker.textInserted = 1
                                                                End If
                                                                m_clsMXLogging.UpdateActivityLog(921648, "Adding command to raise list 1: " & commandposition.Text & " - " & commandposition.StartTime.ToString("HH:mm:ss.fff"), 5, 4)

                                                                'Add a command to the processed list
                                                                objVoiceCommandListReraise.Add(commandposition)

                                                                'set the option flag
                                                                If commandposition.Text.Contains("OPTIONBOX") Then
                                                                    marker.inOption = 1
                                                                End If

                                                            End If

                                                            ' When the last N markers taken, joined by spaces,
                                                            ' equal the command text, ignoring case, the
                                                            ' command's end time becomes the cut-off that stops
                                                            ' later markers from matching audio before it. Here
                                                            ' N is the command's word count. For example, "next
                                                            ' field" is 2 words, matched by the markers "next"
                                                            ' and "field".
                                                            intCommandLengthInWords = System.Text.RegularExpressions.Regex.Matches(commandposition.Text, "\S+").Count

                                                            If objVoiceCommandList.Count >= intCommandLengthInWords Then
                                                                Dim correspondingMarkers As List(Of clsWebSocketMessage.clsMarkers) = objVoiceCommandList.GetRange(objVoiceCommandList.Count - intCommandLengthInWords, intCommandLengthInWords)
                                                                Dim correspondingWordsList As List(Of String) = correspondingMarkers.ConvertAll(Function(i) i.text)
                                                                If String.Equals(String.Join(Space(1), correspondingWordsList), commandposition.Text, StringComparison.OrdinalIgnoreCase) Then
                                                                    dtLastUtterancePositionEndTime = commandposition.EndTime
                                                                End If
                                                            End If

                                                            ' A marker is given to the first command that
                                                            ' accepts it, and the remaining positions are not
                                                            ' checked for that marker.
                                                            Exit For
                                                        End If
                                                    Next
                                                Catch ex As Exception
                                                    m_clsMXLogging.UpdateActivityLog(922388, "Error processing voice commands", 1, ex, 4)
                                                Finally
                                                    m_blnVoiceCommandPositionsLocked = NO
                                                End Try

                                            Next

                                            dtCommandAudioStartTime = m_clsRaldeRen.StartingRecordingTimeStamp.AddSeconds(CDbl(_clsWebSocketMessage.data.markers.Last.audioStart))
                                            dtLastMarkerEndTime = dtCommandAudioStartTime.AddSeconds(CDbl(_clsWebSocketMessage.data.markers.Last.audioLength))
                                            objVoiceCommandsToRaiseList.Clear()

                                            ' Commands picked by predGetCommandsToRaise are raised
                                            ' in the middle of the text rather than at the end. If
                                            ' there are any, plain text is rebuilt marker by
                                            ' marker, and pending text is emitted before each
                                            ' group of commands.
                                            objVoiceCommandsToRaiseList = VoiceCommandPositions.FindAll(AddressOf predGetCommandsToRaise)


                                            'capture the set of commands that should be raised at this point vs the end of the segment (i.e. and then save para vs save select and say)
                                            If objVoiceCommandsToRaiseList.Count > 0 Then
                                                'objVoiceCommandsToRaiseList is the list of commands that may need to be raised
                                                m_clsMXLogging.UpdateActivityLog(921650, "Commands to raise: " & objVoiceCommandsToRaiseList.Count, 5, 4)
                                                ' The whole-text default is dropped because the
                                                ' rebuild below puts text together only from markers
                                                ' not used up by commands.
                                                strPlainText = String.Empty

                                                dtLastUtterancePositionEndTime = Nothing

                                                For Each marker In _clsWebSocketMessage.data.markers

                                                    dtWordMarkerStartTime = m_clsRaldeRen.StartingRecordingTimeStamp.AddSeconds(CDbl(marker.audioStart))
                                                    dtWordMarkerEndTime = dtWordMarkerStartTime.AddSeconds(CDbl(marker.audioLength))

                                                    ' The candidate list is checked again for every
                                                    ' marker, after the marker time fields above have
                                                    ' been updated, so the commands raised can change as
                                                    ' the rebuild moves forward.
                                                    objVoiceCommandsToRaiseList.Clear()

                                                    objVoiceCommandsToRaiseList = VoiceCommandPositions.FindAll(AddressOf predGetCommandsToRaise)

                                                    'ensure that the commands to raise list has already had commands raised removed
                                                    If objVoiceCommandsToRaiseList.Count > 0 Then
                                                        ' Order matters for each raise: earlier command
                                                        ' markup goes first, with its past-text removal
                                                        ' count, then plain text gathered since, then this
                                                        ' marker's commands. This keeps events in spoken
                                                        ' order.
                                                        If String.IsNullOrEmpty(strSelectThroughTextToRaise) = False Then
                                                            m_clsMXLogging.UpdateActivityLog(921651, "Raising Text 0", 5, 4)

                                                            RaiseEvent FastDictationTranscribedTextReceivedInternal(strSelectThroughTextToRaise, "", NO, m_strDictationID, intPastTextToRemoveTotal)
                                                            'ok we have justraised the select through command and associated text

                                                            strSelectThroughTextToRaise = String.Empty
                                                            intPastTextToRemoveTotal = 0

                                                        End If

                                                        If String.IsNullOrEmpty(strPlainText) = False Then
                                                            'process unrecognized text into dictation and commands that will not be processed without a force bracket
                                                            strPlainText = ProcessUnrecognizedRecordingCommands(strPlainText)
                                                            m_clsMXLogging.UpdateActivityLog(921506, "Partial TranscribedText: " & GetLogText(strPlainText), 5, 4)
                                                            RaiseEvent FastDictationTranscribedTextReceivedInternal(strPlainText, "", NO, m_strDictationID, 0)
                                                            strPlainText = String.Empty

                                                        End If

                                                        m_clsMXLogging.UpdateActivityLog(921652, "Raising command 1, count:=" & objVoiceCommandsToRaiseList.Count, 5, 4)
                                                        Dim intTotalCommandsFound As Integer = 0
                                                        For Each objVoiceCommandToRaise In objVoiceCommandsToRaiseList
                                                            ' Each unraised command adds " {{Text}} ", or "
                                                            ' {{Text:Confidence}} " when confidence is not -1.
                                                            ' For example, bold at 87 gives " {{bold:87}} ".
                                                            ' Each command overwrites the past-text count, so
                                                            ' the last command's value is the one raised.
                                                            If objVoiceCommandToRaise.CommandRaised = NO Then
                                                                If objVoiceCommandToRaise.Confidence = -1 Then
                                                                    strSelectThroughTextToRaise &= " {{" & objVoiceCommandToRaise.Text & "}} "
                                                                Else
                                                                    strSelectThroughTextToRaise &= " {{" & objVoiceCommandToRaise.Text & ":" & objVoiceCommandToRaise.Confidence & "}} "
                                                                End If

                                                                intTotalCommandsFound += 1
                                                                m_clsMXLogging.UpdateActivityLog(921653, "Checking past text 1", 5, 4)
                                                                intPastTextToRemoveTotal = CheckIfNeedToRemovePastText(objVoiceCommandToRaise)
                                                            Else
                                                                m_clsMXLogging.UpdateActivityLog(921654, "Command already raised 1", 5, 4)

                                                            End If
                                                        Next

                                                        If intTotalCommandsFound > 0 Then
                                                            ' The whole candidate list is passed, including
                                                            ' commands already raised, but only when at least
                                                            ' one new command was found.
                                                            RaiseEvent FastDictationQueuedCommands(objVoiceCommandsToRaiseList)
                                                        End If

                                                        For Each objVoiceCommandToRaise In objVoiceCommandsToRaiseList
                                                            ' Candidates are added to the raised list so they
                                                            ' are marked CommandRaised below. A field command
                                                            ' marks the current marker textInserted.
                                                            If CollectionContainsCommand(objVoiceCommandListReraise, objVoiceCommandToRaise) = False Then
                                                                If objVoiceCommandToRaise.Text.ToLower = "previous field" OrElse objVoiceCommandToRaise.Text.ToLower = "next field" Then
                                                                    m_clsMXLogging.UpdateActivityLog(922262, "Field command raised", 5, 4)
                                                                    marker.textInserted = 1
                                                                End If
                                                                m_clsMXLogging.UpdateActivityLog(921656, "Adding command to raised list 2: " & objVoiceCommandToRaise.Text & " - " & objVoiceCommandToRaise.StartTime.ToString("HH:mm:ss.fff") & ", Raised:=" & objVoiceCommandToRaise.CommandRaised, 5, 4)
                                                                objVoiceCommandListReraise.Add(objVoiceCommandToRaise)
                                                            End If
                                                        Next
                                                    End If

                                                    ' Markers not used by commands are added to plain
                                                    ' text. Before each one except the first, spaces
                                                    ' fill the gap since the previous marker ended. For
                                                    ' example, a previous marker at 0 with length 5 ends
                                                    ' at index 4, and a marker starting at 6 gets
                                                    ' Space(6 - 4 - 1), one space.
                                                    If CollectionContainsMarker(objVoiceCommandList, marker) = NO Then

                                                        If m_blnEnableMidDictationCommands Then
                                                            If marker IsNot _clsWebSocketMessage.data.markers.First AndAlso marker.textRelativeStart > intLastProcessedPlainTextPosition + 1 Then
                                                                strPlainText &= Space(marker.textRelativeStart - intLastProcessedPlainTextPosition - 1)
                                                            End If
                                                        Else
                                                            If marker IsNot _clsWebSocketMessage.data.markers.First AndAlso marker.textStart > intLastProcessedPlainTextPosition + 1 Then
                                                                'add a space to the plain text if the string doesnt begin with a white space
                                                                strPlainText &= Space(marker.textStart - intLastProcessedPlainTextPosition - 1)
                                                            End If
                                                        End If

                                                        ' A leading space in the message text is kept when
                                                        ' nothing has been put together yet, so the text
                                                        ' joins onto earlier text with a space.
                                                        If strPlainText = "" And _clsWebSocketMessage.data.text.StartsWith(" ") Then
                                                            strPlainText = strPlainText & " "
                                                        End If
                                                        marker.textInserted = 1

                                                        strPlainText &= marker.text
                                                        m_clsMXLogging.UpdateActivityLog(922242, "Current assembled text:=" & strPlainText, 5, 4)
                                                    Else
                                                        m_clsMXLogging.UpdateActivityLog(922243, "Skip text " & marker.text, 5, 4)
                                                    End If

                                                    ' The last processed position is the index of the
                                                    ' marker's last character. It is updated for markers
                                                    ' used by commands too, so the gap after a command
                                                    ' is measured from the command's end.
                                                    If m_blnEnableMidDictationCommands Then
                                                        intLastProcessedPlainTextPosition = marker.textRelativeStart + marker.textLength - 1
                                                    Else
                                                        intLastProcessedPlainTextPosition = marker.textStart + marker.textLength - 1
                                                    End If

                                                    'work out the latest time of the last command we processed. 

                                                    dtLastUtterancePositionEndTime = dtWordMarkerStartTime

                                                Next

                                                'objVoiceCommandsToRaiseList contains commands that need to be raised here


                                                If String.IsNullOrEmpty(strSelectThroughTextToRaise) = False Then
                                                    m_clsMXLogging.UpdateActivityLog(921657, "Raising Text 1", 5, 4)
                                                    RaiseEvent FastDictationTranscribedTextReceivedInternal(strSelectThroughTextToRaise, "", NO, m_strDictationID, intPastTextToRemoveTotal)
                                                    'ok we have justraised the select through command and associated text

                                                    strSelectThroughTextToRaise = String.Empty
                                                    intPastTextToRemoveTotal = 0

                                                End If


                                                If String.IsNullOrEmpty(strPlainText) = False Then
                                                    m_clsMXLogging.UpdateActivityLog(921658, "Raising Text 2", 5, 4)
                                                    strPlainText = ProcessUnrecognizedRecordingCommands(strPlainText)
                                                    m_clsMXLogging.UpdateActivityLog(921508, "Partial TranscribedText: " & strPlainText, 5, 4)
                                                    RaiseEvent FastDictationTranscribedTextReceivedInternal(strPlainText, "", NO, m_strDictationID, 0)
                                                    strPlainText = String.Empty
                                                End If

                                                objVoiceCommandsToRaiseList.Clear()

                                                ' A second predicate picks commands still due after
                                                ' the rebuild. RemoveOnly entries give no markup but
                                                ' are still added to the raised list below. This
                                                ' markup always includes confidence, so -1 shows up
                                                ' as ":-1".
                                                objVoiceCommandsToRaiseList = VoiceCommandPositions.FindAll(AddressOf predGetCommandsToRaiseSecondPass)

                                                'ensure that the commands to raise list has already had commands raised removed
                                                If objVoiceCommandsToRaiseList.Count > 0 Then
                                                    Dim intCommandRaiseCount As Integer = 0
                                                    For Each objVoiceCommandToRaise In objVoiceCommandsToRaiseList
                                                        If objVoiceCommandToRaise.CommandRaised = NO Then
                                                            If objVoiceCommandToRaise.RemoveOnly = NO Then
                                                                strSelectThroughTextToRaise &= " {{" & objVoiceCommandToRaise.Text & ":" & objVoiceCommandToRaise.Confidence & "}} "

                                                                intCommandRaiseCount += 1
                                                                '3. to pick up a free utterance after the utterance containing some commands and text. Text after the command is processed (subject to bug) but text not after the command is not
                                                                'skipped even though it should be.
                                                                m_clsMXLogging.UpdateActivityLog(921659, "Checking past text 1", 5, 4)
                                                                intPastTextToRemoveTotal = CheckIfNeedToRemovePastText(objVoiceCommandToRaise)
                                                            Else 'A "remove only" utterance should occur after a command has run. 
                                                                'such as "previous". In which case it has been raised more than 500ms ago
                                                                'assume that it is there to restore the pre mouse click state.
                                                                m_clsMXLogging.UpdateActivityLog(922500, "Remove command only", 5, 4)
                                                            End If
                                                        Else
                                                            m_clsMXLogging.UpdateActivityLog(921660, "Command already raised 2", 5, 4)

                                                        End If
                                                    Next
                                                    If intCommandRaiseCount > 0 Then
                                                        m_clsMXLogging.UpdateActivityLog(921662, "Raising Command 2", 5, 4)
                                                        RaiseEvent FastDictationQueuedCommands(objVoiceCommandsToRaiseList)
                                                    End If
                                                    ' Commands from the second pass are added to the
                                                    ' raised list as well, so that they are marked as
                                                    ' raised below.
                                                    For Each objVoiceCommandToRaise In objVoiceCommandsToRaiseList
                                                        If CollectionContainsCommand(objVoiceCommandListReraise, objVoiceCommandToRaise) = NO Then
                                                            m_clsMXLogging.UpdateActivityLog(921663, "Adding command to raised list 3: " & objVoiceCommandToRaise.Text & " - " & objVoiceCommandToRaise.StartTime.ToString("HH:mm:ss.fff"), 5, 4)
                                                            objVoiceCommandListReraise.Add(objVoiceCommandToRaise)
                                                        End If
                                                    Next
                                                End If

                                            End If

                                            m_clsMXLogging.UpdateActivityLog(921488, "Raw WebsocketMessageText: " & _clsWebSocketMessage.data.text, 4, 4)

                                            For Each objVoiceCommandToRemove In objVoiceCommandRemoveList
                                                m_clsMXLogging.UpdateActivityLog(921664, "Removing command", 5, 4)
                                                VoiceCommandPositions.Remove(objVoiceCommandToRemove)

                                            Next

                                            ' For each matched or raised entry, the first unraised
                                            ' position with the same CommandID and StartTime is
                                            ' marked CommandRaised. This stops the entry from
                                            ' being raised again for later messages.
                                            For Each objVoiceCommandToRaise As VoiceCommandPosition In objVoiceCommandListReraise
                                                m_clsMXLogging.UpdateActivityLog(921665, "Marking command", 5, 4)
                                                m_blnVoiceCommandPositionsLocked = YES
                                                Try

                                                    For Each objCurrentVoiceCommand In VoiceCommandPositions
                                                        If objCurrentVoiceCommand.CommandID = objVoiceCommandToRaise.CommandID Then
                                                            If objCurrentVoiceCommand.CommandRaised = NO Then
                                                                If objCurrentVoiceCommand.StartTime = objVoiceCommandToRaise.StartTime Then
                                                                    objCurrentVoiceCommand.CommandRaised = YES
                                                                    m_clsMXLogging.UpdateActivityLog(921666, "Marking command complete", 5, 4)
                                                                    Exit For
                                                                End If
                                                            End If
                                                        End If
                                                    Next
                                                Catch ex As Exception
                                                    'an error may occur here if the collection is modified by another thread. In all liklihood, if that occurs then the command has been raised now.
                                                    m_clsMXLogging.UpdateActivityLog(922389, "Unexpected error processing voice commands", 1, 4)
                                                Finally
                                                    m_blnVoiceCommandPositionsLocked = NO
                                                End Try

                                            Next

                                        Catch ex As Exception
                                            ' Any failure in matching or raising is logged, and
                                            ' processing of this message carries on with the
                                            ' word-marker copy and flushes below.
                                            m_clsMXLogging.UpdateActivityLog(921487, "Error removing commands from Fast Dictation" & ex.Message.ToString, 1, ex, 4)
                                        End Try
                                    ElseIf _clsWebSocketMessage.data.markers.Count > 0 AndAlso VoiceCommandPositions.Count = 0 Then
                                        ' With markers but no command positions, and a discard
                                        ' time set (not Nothing), plain text is rebuilt only from
                                        ' markers that start after the discard time. Earlier words
                                        ' are logged and dropped. Gaps are filled with the same
                                        ' spacing arithmetic as the main rebuild.
                                        If m_dtDiscardTime <> Nothing Then
                                            strPlainText = ""
                                            intLastProcessedPlainTextPosition = 0

                                            For Each marker In _clsWebSocketMessage.data.markers
                                                dtWordMarkerStartTime = m_clsRaldeRen.StartingRecordingTimeStamp.AddSeconds(CDbl(marker.audioStart))
                                                If dtWordMarkerStartTime > m_dtDiscardTime Then

                                                    If m_blnEnableMidDictationCommands Then
                                                        If marker IsNot _clsWebSocketMessage.data.markers.First AndAlso marker.textRelativeStart > intLastProcessedPlainTextPosition + 1 Then
                                                            strPlainText &= Space(marker.textRelativeStart - intLastProcessedPlainTextPosition - 1)
                                                        End If
                                                    Else
                                                        If marker IsNot _clsWebSocketMessage.data.markers.First AndAlso marker.textStart > intLastProcessedPlainTextPosition + 1 Then
                                                            'add a space to the plain text if the string doesnt begin with a white space
                                                            strPlainText &= Space(marker.textStart - intLastProcessedPlainTextPosition - 1)
                                                        End If
                                                    End If
                                                    If strPlainText = "" And _clsWebSocketMessage.data.text.StartsWith(" ") Then
                                                        strPlainText = strPlainText & " "
                                                    End If

                                                    strPlainText &= marker.text

                                                Else
                                                    m_clsMXLogging.UpdateActivityLog(921700, "Recognized word discarded due to mouse click, text:=" & marker.text, 3, 4)
                                                End If

                                                If m_blnEnableMidDictationCommands Then
                                                    intLastProcessedPlainTextPosition = marker.textRelativeStart + marker.textLength - 1
                                                Else
                                                    intLastProcessedPlainTextPosition = marker.textStart + marker.textLength - 1
                                                End If

                                            Next
                                        End If

                                        ' Unrecognised recording commands are processed for this
                                        ' path before the flushes that follow.
                                        strPlainText = ProcessUnrecognizedRecordingCommands(strPlainText)

                                    End If


                                    ' Each marker not used by a command is copied into WordMarkers
                                    ' as a new object with its absolute textStart. Used markers go
                                    ' to PerformSkipCheck with strSkipField, unless they were
                                    ' inserted as text or lie in an option box.
                                    If _clsWebSocketMessage.data.markers.Count > 0 Then
                                        For Each marker In _clsWebSocketMessage.data.markers
                                            If CollectionContainsMarker(objVoiceCommandList, marker) = NO Then
                                                Dim objNewMarker As New clsWebSocketMessage.clsMarkers
                                                objNewMarker.audioLength = marker.audioLength
                                                objNewMarker.audioStart = marker.audioStart
                                                objNewMarker.textStart = marker.textStart
                                                objNewMarker.textLength = marker.textLength
                                                objNewMarker.text = marker.text

                                                objNewMarker.textInserted = marker.textInserted

                                                WordMarkers.Add(objNewMarker)
                                                m_clsMXLogging.UpdateActivityLog(921668, "Marker '" & GetLogText(marker.text) & "' added to list", 5, 4)
                                            Else
                                                If marker.textInserted <> 1 Then
                                                    If marker.inOption <> 1 Then
                                                        PerformSkipCheck(marker.text.Trim.ToLower, strSkipField)
                                                    Else
                                                        m_clsMXLogging.UpdateActivityLog(922499, "Skipped field check, in option box", 5, 4)
                                                    End If
                                                Else
                                                    m_clsMXLogging.UpdateActivityLog(922263, "Inserted found, so ignored", 5, 4)
                                                End If
                                            End If

                                        Next

                                    End If

                                    ' Command markup still pending from the matching paths is
                                    ' raised before the remaining plain text, keeping
                                    ' command-then-text order.
                                    If String.IsNullOrEmpty(strSelectThroughTextToRaise) = NO Then
                                        m_clsMXLogging.UpdateActivityLog(921670, "Raising Text 3", 5, 4)
                                        RaiseEvent FastDictationTranscribedTextReceivedInternal(strSelectThroughTextToRaise, "", NO, m_strDictationID, intPastTextToRemoveTotal)
                                        strSelectThroughTextToRaise = String.Empty
                                        intPastTextToRemoveTotal = 0

                                    End If

                                    ' Remaining plain text goes through unrecognised-command
                                    ' processing and is raised as non-final.
                                    If String.IsNullOrEmpty(strPlainText) = NO Then
                                        m_clsMXLogging.UpdateActivityLog(921671, "Raising Text 4", 5, 4)
                                        'process unrecognized text into dictation and commands that will not be processed without a force bracket
                                        strPlainText = ProcessUnrecognizedRecordingCommands(strPlainText)
                                        RaiseEvent FastDictationTranscribedTextReceivedInternal(strPlainText, "", NO, m_strDictationID, 0)
                                        m_clsMXLogging.UpdateActivityLog(921507, "TranscribedText: " & strPlainText, 4, 4)
                                    End If
                                    ' Grows by the final text length after splicing, holding and
                                    ' rewriting, not by the length the server sent.
                                    m_intLastKnownDictationLength += _clsWebSocketMessage.data.text.Length

                                    If _clsWebSocketMessage.data.markers.Count > 0 And Not m_clsRaldeRen Is Nothing Then
                                        ' Same processed-audio calculation as the final-text path,
                                        ' so m_dtAudioProcessedTime moves forward after every
                                        ' stable segment that has markers.
                                        m_dtAudioProcessedTime = m_clsRaldeRen.StartingRecordingTimeStamp.AddSeconds(CDbl(GetAdjustedAudioStart(_clsWebSocketMessage.data.markers.Item(_clsWebSocketMessage.data.markers.Count - 1).audioStart) + _clsWebSocketMessage.data.markers.Item(_clsWebSocketMessage.data.markers.Count - 1).audioLength))
                                        m_clsMXLogging.UpdateActivityLog(922256, "Last Marker Time:=" & _clsWebSocketMessage.data.markers.Item(_clsWebSocketMessage.data.markers.Count - 1).audioStart & ", Adjusted:=" & GetAdjustedAudioStart(_clsWebSocketMessage.data.markers.Item(_clsWebSocketMessage.data.markers.Count - 1).audioStart) & ", AudioProcessedTime:=" & m_dtAudioProcessedTime.ToString("yyyy-MM-dd HH:mm:ss.fff"), 5, 4)
                                    End If

                                End If
                            End If
                        Else
                            ' Outside stable mode only HYPOTHESISTEXT is handled, and its text
                            ' goes in the first event argument. A textDone message is raised as
                            ' final and ends the loop, and any other message is raised as interim
                            ' text.
                            If _clsWebSocketMessage.data.kind = "HYPOTHESISTEXT" Then
                                If _clsWebSocketMessage.data.textDone Then
                                    m_strLastReceivedText = _clsWebSocketMessage.data.text
                                    RaiseEvent FastDictationTranscribedTextReceivedInternal(_clsWebSocketMessage.data.text, "", YES, m_strDictationID, 0)
                                    blnSuccess = YES
                                    blnProcessingFinished = YES
                                    Console.WriteLine("Fast Dictation Is Final")
                                Else
                                    m_strLastReceivedText = _clsWebSocketMessage.data.text
                                    RaiseEvent FastDictationTranscribedTextReceivedInternal(_clsWebSocketMessage.data.text, "", NO, m_strDictationID, 0)

                                End If
                            End If
                        End If

                    ElseIf _clsWebSocketMessage.method = "COMMAND" Then
                        'Capture a command so it will remain in correct sequence
                        If m_blnEnableMidDictationCommands Then
                            ' With mid-dictation commands enabled, each command is logged, then
                            ' either raised straight away in voice-command mode or queued for
                            ' splicing into the text.
                            Dim strCommand As String = _clsWebSocketMessage.method
                            m_clsMXLogging.UpdateActivityLog(922405, "Mid Dictation Command received:=" & _clsWebSocketMessage.commandData.id, 2, 4)
                            m_clsMXLogging.UpdateActivityLog(922406, "Command debug info:(ID:=" & _clsWebSocketMessage.commandData.id & " PHRASE:=" & _clsWebSocketMessage.commandData.word & " AUDIO_OFFSET:=" & _clsWebSocketMessage.commandData.audio_offset & " AUDIO_LENGTH:=" & _clsWebSocketMessage.commandData.audio_length & ")", 5, 4)
                            ' In voice-command mode a command ends the dictation. The loop waits
                            ' in 50 ms steps while audio is still being chunked, with no time
                            ' limit, raises " {{ ID }} " as final, and Exit While skips the
                            ' closed-connection check.
                            If m_blnSetVoiceCommandWebsocket Then
                                blnSuccess = YES
                                blnProcessingFinished = YES
                                While m_blnChunkingAudio
                                    System.Threading.Thread.Sleep(50)
                                End While
                                m_clsMXLogging.UpdateActivityLog(922424, "Mid Dictation Command raised for voice command mode", 2, 4)
                                RaiseEvent FastDictationTranscribedTextReceivedInternal(" {{ " & _clsWebSocketMessage.commandData.id & " }}", "", YES, m_strDictationID, 0)
                                Exit While
                            Else
                                ' The queued command keeps its audio offset and length for
                                ' splicing. TextLength is the length of the spoken phrase, while
                                ' the ID is what is later spliced into the text.
                                Dim objMidDictationCommand As New clsMidDictationCommands
                                objMidDictationCommand.AudioLength = _clsWebSocketMessage.commandData.audio_length
                                objMidDictationCommand.AudioOffset = _clsWebSocketMessage.commandData.audio_offset
                                objMidDictationCommand.ID = _clsWebSocketMessage.commandData.id
                                objMidDictationCommand.Phrase = _clsWebSocketMessage.commandData.word
                                objMidDictationCommand.TextLength = _clsWebSocketMessage.commandData.word.Length
                                ' A new GUID is created for the first command, and for the first
                                ' command after a text message has claimed the current id. For
                                ' example, COMMAND a and b get id 1, TEXT takes id 1, and COMMAND
                                ' c gets id 2.
                                If m_strCurrentSegmentAndCommandID = "" Or m_blnResetIDForNewSegment Then
                                    m_strCurrentSegmentAndCommandID = Guid.NewGuid.ToString
                                    m_blnResetIDForNewSegment = NO
                                End If
                                objMidDictationCommand.SegmentAndCommandID = m_strCurrentSegmentAndCommandID
                                ' Added under the same lock used by the splicing and duplicate
                                ' clean-up above.
                                SyncLock m_lstMidDictationCommands
                                    m_lstMidDictationCommands.Add(objMidDictationCommand)
                                End SyncLock
                            End If


                        End If
                    ElseIf _clsWebSocketMessage.method = "WARNING" Then
                        ' Only invalid and duplicate command warnings are logged, as errors. Other
                        ' warning reasons, and all warnings when mid-dictation commands are off,
                        ' are ignored.
                        If m_blnEnableMidDictationCommands Then
                            If _clsWebSocketMessage.warning.reason = "INVALID_COMMANDS" Then
                                m_clsMXLogging.UpdateActivityLog(922407, "Mid Dictation invalid commands submitted:=" & _clsWebSocketMessage.warning.message, 1, 4)
                            ElseIf _clsWebSocketMessage.warning.reason = "DUPLICATE_COMMANDS" Then
                                m_clsMXLogging.UpdateActivityLog(922489, "Mid Dictation duplicate commands submitted:=" & _clsWebSocketMessage.warning.message, 1, 4)
                            End If
                        End If
                    Else
                        ' Any other method is read and otherwise ignored.
                        Dim strMethod As String = _clsWebSocketMessage.method
                    End If
                Else
                    System.Threading.Thread.Sleep(50)
                End If
                ' A closed connection ends the loop only after the queue is empty, so messages
                ' already received are still processed.
                If m_blnClosed AndAlso m_queMessages.Count = 0 Then
                    m_clsMXLogging.UpdateActivityLog(921145, "Connection closed and no more messages to process", 4, 4)
                    Exit While
                End If
            End While

            ' The error-reason branches leave with Exit Sub earlier, so this empty final event is
            ' raised only when the loop ended without final text.
            If blnSuccess = NO Then
                'Because the user has hit cancel instantly or early enough then we won't get a final message so just fire the transcribed text final event 
                RaiseEvent FastDictationTranscribedTextReceivedInternal("", "", YES, m_strDictationID, 0)
            End If
            m_clsMXLogging.UpdateActivityLog(921684, "Stopping Close Timeout Timer. Message Processing Finished.", 4, 4)
            ' Both timers are stopped here so no close timeout or heartbeat fires after processing
            ' has ended.
            m_timCloseTimeoutTimer.Stop()

            m_timHeartBeatTimer.Stop()
            m_timHeartBeatTimer.Enabled = NO

            ' Outside voice-command mode, audio still being chunked after final text is reported
            ' through ProcessFastDictationError on a separate thread with no exception attached.
            If m_blnChunkingAudio = YES And m_blnSetVoiceCommandWebsocket = NO Then 'But this shouldn't be happening. if it is we want to know about it 
                m_clsMXLogging.UpdateActivityLog(922355, "Unexpected error condition. Audio still being sent but already received final text.", 1, 4)
                Dim threadRaiseChunkingError As Threading.Thread = New Threading.Thread(Sub() ProcessFastDictationError(False, Nothing))
                threadRaiseChunkingError.Start()
            End If

            m_clsMXLogging.UpdateActivityLog(921037, "Exit", 5, 4)

        Catch ex As Exception
            ' On an unexpected exception the VoiceCommandPositions flag is cleared first, so other
            ' code does not see the list as still in use. The error is then raised on its own
            ' thread and logged.
            m_blnVoiceCommandPositionsLocked = NO
            Dim threadRaiseDictationMessageHandlerThreadError As Threading.Thread = New Threading.Thread(Sub() ProcessFastDictationError(False, ex))
            threadRaiseDictationMessageHandlerThreadError.Start()

            m_clsMXLogging.UpdateActivityLog(921104, "Error processing Fast Dictation WebSocket message queue" & ex.Message.ToString, 1, ex, 4)
            m_clsMXLogging.UpdateActivityLog(921105, "Exit", 5, 4)
        End Try
    End Sub

End Class
