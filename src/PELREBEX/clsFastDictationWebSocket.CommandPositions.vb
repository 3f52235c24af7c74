' Tracks where spoken and non-spoken commands fall in a dictation's audio timeline and turns
' streamed recognition results into command events. Incoming WebSocket messages are logged by
' kind, stamped with the time they arrived and queued. Transcribed text can be split around
' configured recording commands, and each piece is raised in order as a transcribed-text event.
' Writers wait on a shared busy flag before adding voice command positions. Word markers, timed
' against the recording start, give the number of characters of recognized text that a command
' overlaps. Dictation topic names are mapped to server model path names.
Imports RALDEREN
Imports MXLOGGING
Imports PELREBEX.clsFastDictationWebSocket
Imports PELREBEX.MXMessaging
Imports System.Threading
Imports WebSocket4Net
Imports SuperSocket.ClientEngine
Imports Newtonsoft.Json

Partial Public Class clsFastDictationWebSocket

    ''' <summary>
    ''' Time window and selection details of one recognized voice command, located against the
    ''' recording clock.
    ''' </summary>
    Public Class VoiceCommandPosition
        Public CommandID As String
        Public StartTime As Date
        Public DurationMSEC As Integer
        ''' <summary>
        ''' Starts as QueueChangeType.CommandText when built through the full constructor.
        ''' </summary>
        Public ChangeType As QueueChangeType 'The Command defines the type of text (i.e. commandtext, commandreplacementtext, commanderrortext
        ''' <summary>
        ''' SelStart, SelLen and TextLen start at -1 in the full constructor and keep that value
        ''' until other code sets them.
        ''' </summary>
        Public SelStart As Integer
        Public SelLen As Integer
        Public TextLen As Integer
        Public Text As String
        Public RemoveOnly As Boolean
        Public CommandRaised As Boolean
        Public Confidence As Integer

        ''' <summary>
        ''' Derived from StartTime plus DurationMSEC. For example, a start of 10:00:01.200 with 800
        ''' ms gives 10:00:02.000.
        ''' </summary>
        Public ReadOnly Property EndTime As Date
            Get
                Return StartTime.AddMilliseconds(DurationMSEC)
            End Get
        End Property

        ''' <summary>
        ''' Leaves every field at its language default (Nothing, 0, False), unlike the full
        ''' constructor, which sets the -1 values and CommandText.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Confidence defaults to 100 and RemoveOnly to False when the caller omits them. CommandID
        ''' starts empty.
        ''' </summary>
        Public Sub New(v_datStartTime As Date, v_intDurationMSEC As Integer, v_strCommandText As String, Optional v_intConfidence As Integer = 100, Optional v_blnRemoveOnly As Boolean = False)
            StartTime = v_datStartTime
            DurationMSEC = v_intDurationMSEC
            Text = v_strCommandText
            CommandID = String.Empty
            ChangeType = QueueChangeType.CommandText
            SelStart = -1
            SelLen = -1
            TextLen = -1
            Confidence = v_intConfidence
            RemoveOnly = v_blnRemoveOnly
        End Sub
    End Class

    ''' <summary>
    ''' Timing of a command that is not spoken, kept both as a wall-clock start and as millisecond
    ''' offsets.
    ''' </summary>
    Public Class NonVocalCommandPosition
        Public CommandType As NonVocalCommandType
        Public StartTime As Date
        Public StartTimeMS As Integer
        Public AudioStartMS As Integer
        Public DurationMS As Integer

        Public Sub New()
        End Sub

        Public Sub New(v_datStartTime As Date, v_intStartTimeMS As Integer, v_intAudioStartMS As Integer, v_intDurationMS As Integer, v_NonVocalCommandType As NonVocalCommandType)
            StartTime = v_datStartTime
            StartTimeMS = v_intStartTimeMS
            AudioStartMS = v_intAudioStartMS
            DurationMS = v_intDurationMS
            CommandType = v_NonVocalCommandType
        End Sub
    End Class

    ''' <summary>
    ''' Returns True when the marker should just be skipped, and False when it was recognized as a
    ''' field-navigation command and raised. Either way the marker text is stored in
    ''' r_strPreviousSkipText, so the next call can match the two-marker form "next" then "field".
    ''' </summary>
    Private Function PerformSkipCheck(v_strMarkText As String, ByRef r_strPreviousSkipText As String) As Boolean
        PerformSkipCheck = False
        ' "field" counts only if the previous marker was exactly "next". The joined forms are
        ' matched anywhere inside the marker text.
        If (v_strMarkText = "field" AndAlso r_strPreviousSkipText = "next") OrElse v_strMarkText.Contains("next_field") OrElse v_strMarkText.Contains("next-field") Then 'There is an issue if the user says "go to next field"
            m_clsMXLogging.UpdateActivityLog(903846, "Found next field in command text, raising", LOG_ENTRY_LEVEL.Performance, 4)
            ' Navigation is passed on as ordinary transcribed text with the fixed token
            ' "next-field". The empty second argument and the False and 0 values are the same as
            ' in the other raises in this file.
            RaiseEvent FastDictationTranscribedTextReceivedInternal("next-field", "", False, m_strDictationID, 0)

        ElseIf (v_strMarkText = "field" AndAlso r_strPreviousSkipText = "previous") OrElse v_strMarkText.Contains("previous_field") OrElse v_strMarkText.Contains("previous-field") Then 'There is an issue if the user says "go to previous field"
            m_clsMXLogging.UpdateActivityLog(903848, "Found previous field in command text, raising", LOG_ENTRY_LEVEL.Performance, 4)
            RaiseEvent FastDictationTranscribedTextReceivedInternal("previous-field", "", False, m_strDictationID, 0)
        Else

        m_clsMXLogging.UpdateActivityLog(922243, "Skip marker text '" & GetDebugText(v_strMarkText) & "'", LOG_ENTRY_LEVEL.Detailed, 4)
            PerformSkipCheck = True
        End If
        ' Updated after both branches, so a "field" after "previous" still resets the pairing for
        ' the next call.
        r_strPreviousSkipText = v_strMarkText
    End Function

    ''' <summary>
    ''' Two positions count as duplicates only when their StartTime values are equal. Text, duration
    ''' and ID are not compared.
    ''' </summary>
    Private Function CollectionContainsCommand(v_colCommands As List(Of clsFastDictationWebSocket.VoiceCommandPosition), v_clsVoiceCommandPosition As clsFastDictationWebSocket.VoiceCommandPosition) As Boolean
        For Each objVCP As clsFastDictationWebSocket.VoiceCommandPosition In v_colCommands
            If objVCP.StartTime = v_clsVoiceCommandPosition.StartTime Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Waits for the busy flag (or its timeout) before appending. Errors are logged rather than
    ''' thrown, so the caller is not told when an add fails.
    ''' </summary>
    Public Sub AddVoiceCommandPosition(v_clsVoiceCommandPosition As VoiceCommandPosition)
        Try
            WaitForUnlockOfVoiceCommandPositions()
            Me.VoiceCommandPositions.Add(v_clsVoiceCommandPosition)
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(922387, "Unexpected error adding Voice Command Position", LOG_ENTRY_LEVEL.MXError, ex, 4)
        End Try
    End Sub
    ''' <summary>
    ''' Polls the flag every 20 ms for at most 500 ms (25 polls), logging the warning only on the
    ''' first wait. On timeout it clears the flag itself and returns, so the caller goes ahead as if
    ''' the flag had been released.
    ''' </summary>
    Private Sub WaitForUnlockOfVoiceCommandPositions()
        Dim intTimeWaited As Integer = 0
        Do Until intTimeWaited >= 500 Or m_blnVoiceCommandPositionsLocked = False
            If intTimeWaited = 0 Then
                m_clsMXLogging.UpdateActivityLog(922390, "Detected voice command position lock, waiting up to 500 ms", LOG_ENTRY_LEVEL.Warning, 4)
            End If
            intTimeWaited += 20
            Thread.Sleep(20)
        Loop
        If intTimeWaited >= 500 Then
            m_clsMXLogging.UpdateActivityLog(922386, "Unexpected error waiting for Voice Command Positions to unlock", LOG_ENTRY_LEVEL.MXError, 4)
            m_blnVoiceCommandPositionsLocked = False
        End If
    End Sub
    ''' <summary>
    ''' Markers are treated as the same when their audioStart offsets match. The text is not
    ''' compared.
    ''' </summary>
    Private Function CollectionContainsMarker(v_colMarkers As List(Of clsWebSocketMessage.clsMarkers), v_clsMarker As clsWebSocketMessage.clsMarkers) As Boolean
        For Each objMarker As clsWebSocketMessage.clsMarkers In v_colMarkers
            If objMarker.audioStart = v_clsMarker.audioStart Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Plain data holder for one mid-dictation command. TextLength is stored as a String, not a
    ''' number.
    ''' </summary>
    Public Class clsMidDictationCommands
        Public ID As String
        Public Phrase As String
        Public AudioOffset As Decimal
        Public AudioLength As Decimal
        Public TextLength As String
        Public SegmentAndCommandID As String
    End Class
    ''' <summary>
    ''' When the text contains recording commands, every segment (plain text and wrapped command) is
    ''' raised in order and "" is returned, so the caller has nothing left to insert. With no
    ''' command list, no segments (for example, empty input) or an error, the original text is
    ''' returned unchanged.
    ''' </summary>
    Private Function ProcessUnrecognizedRecordingCommands(v_txtReturnText As String) As String
        Try
            If m_lstRecordingCommandList Is Nothing OrElse m_lstRecordingCommandList.Count = 0 Then
                Return v_txtReturnText
            End If
            ' The segment list is shared state filled by SegmentTranscribedText, so it is cleared
            ' before each split.
            m_lstTranscribedTextSegments.Clear()
            SegmentTranscribedText(v_txtReturnText)
            If m_lstTranscribedTextSegments.Count > 0 Then
                For Each strSegment As String In m_lstTranscribedTextSegments
                    RaiseEvent FastDictationTranscribedTextReceivedInternal(strSegment, "", False, m_strDictationID, 0)
                Next
            Else
                Return v_txtReturnText
            End If
            Return ""
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(921689, "Unexpected error checking for unrecognized recording command", LOG_ENTRY_LEVEL.MXError, ex, 4)
            Return v_txtReturnText
        End Try
    End Function
    ''' <summary>
    ''' Recursively splits text at the earliest command that appears as a whole word. Each round
    ''' adds the text before the command and the wrapped command to m_lstTranscribedTextSegments,
    ''' then recurses on the remainder. The text after the last command is added as the final
    ''' segment.
    ''' </summary>
    Private Sub SegmentTranscribedText(v_strTranscribedText As String)
        m_clsMXLogging.UpdateActivityLog(922264, "Enter", LOG_ENTRY_LEVEL.Detailed, 4)
        Dim intEarliestCommandIndex As Integer = 9999999
        Dim strEarliestCommand As String = ""
        Dim intCommandIndex As Integer = 0

        ' Matching runs on a lower-cased copy, but the segments are cut from the original text at
        ' the same indexes, so the original casing is kept.
        Dim strWorkingInputText As String = v_strTranscribedText.ToLower
        Dim strWorkingReturnText As String = ""
        Dim strWorkingSourceRemainderText As String = ""
        ' The list is sorted by character count, longest first. Because the earliest-index test
        ' below uses a strict <, a longer command beats a shorter one that starts at the same
        ' index.
        m_lstRecordingCommandList = m_lstRecordingCommandList.OrderByDescending(Function(z) z.Count).ToList()
        If m_lstRecordingCommandList.Count > 0 And v_strTranscribedText <> "" Then
            For intI As Integer = 0 To m_lstRecordingCommandList.Count - 1

                ' Only the first occurrence of each command is tested in this pass.
                intCommandIndex = strWorkingInputText.IndexOf(m_lstRecordingCommandList(intI).ToLower)
                If intCommandIndex >= 0 Then
                    ' The command must start the text or follow a space, line feed, carriage
                    ' return or "(".
                    If intCommandIndex = 0 OrElse Not (strWorkingInputText.Substring(intCommandIndex - 1, 1) <> " " AndAlso strWorkingInputText.Substring(intCommandIndex - 1, 1) <> vbLf AndAlso strWorkingInputText.Substring(intCommandIndex - 1, 1) <> "(") OrElse strWorkingInputText.Substring(intCommandIndex - 1, 1) = vbCr Then
                        ' The command must end the text or be followed by one of , : . ) space, CR
                        ' or LF. Otherwise it is treated as part of a longer word.
                        If strWorkingInputText.Length <> (intCommandIndex + m_lstRecordingCommandList(intI).Length) AndAlso ",:.) ".Contains(strWorkingInputText.Substring(intCommandIndex + m_lstRecordingCommandList(intI).Length, 1)) = False AndAlso strWorkingInputText.Substring(intCommandIndex + m_lstRecordingCommandList(intI).Length, 1) <> vbCr AndAlso strWorkingInputText.Substring(intCommandIndex + m_lstRecordingCommandList(intI).Length, 1) <> vbLf Then
                            m_clsMXLogging.UpdateActivityLog(921897, "Possible command ignored since part of a word", LOG_ENTRY_LEVEL.Performance, 4)
                            intCommandIndex = -1
                        End If
                    Else
                        m_clsMXLogging.UpdateActivityLog(921898, "Possible command ignored since part of a word, character:" & strWorkingInputText.Substring(intCommandIndex - 1, 1), LOG_ENTRY_LEVEL.Performance, 4)
                        intCommandIndex = -1
                    End If
                    If intCommandIndex >= 0 Then
                        If intCommandIndex < intEarliestCommandIndex Then
                            intEarliestCommandIndex = intCommandIndex
                            strEarliestCommand = m_lstRecordingCommandList(intI)
                        End If
                    End If

                End If
            Next
            If strEarliestCommand <> "" Then
                m_clsMXLogging.UpdateActivityLog(922265, "Possible command found, verifying text:=" & GetLogText(strEarliestCommand), LOG_ENTRY_LEVEL.Detailed, 4)
                Dim intNumCharsAdvance As Integer = 0
                Dim blnIncludedSpaceCommand As Boolean = False
                If intEarliestCommandIndex >= 0 Then
                    ' Worked example: "Hello next line world" with command "next line" found at 6.
                    ' The text before it is "Hello ", which ends in a space, so it is trimmed to
                    ' "Hello" and the command becomes " next line" (10 characters). The remainder
                    ' then starts at 6+10-1=15, which is " world".
                    strWorkingReturnText = v_strTranscribedText.Substring(0, intEarliestCommandIndex)
                    If strWorkingReturnText.EndsWith(" ") Then
                        strWorkingReturnText = strWorkingReturnText.TrimEnd(" "c)
                        strEarliestCommand = " " & strEarliestCommand
                        blnIncludedSpaceCommand = True
                    End If
                    intNumCharsAdvance = strEarliestCommand.Length
                    ' A bracketed command such as "[new_line]" has its brackets and underscores
                    ' turned into spaces inside the {{ }} wrapper. Any other command is wrapped as
                    ' it stands.
                    If strEarliestCommand.Trim.StartsWith("[") And strEarliestCommand.Trim.EndsWith("]") Then
                        strEarliestCommand = " {{" & strEarliestCommand.Replace("[", " ").Replace("]", " ").Replace("_", " ") & "}}"
                    Else
                        strEarliestCommand = " {{ " & strEarliestCommand & " }}"
                    End If

                    ' The text before the command is added even when it is empty, which happens
                    ' when the command starts the text.
                    m_lstTranscribedTextSegments.Add(strWorkingReturnText)
                    m_lstTranscribedTextSegments.Add(strEarliestCommand)
                    m_clsMXLogging.UpdateActivityLog(922266, "Command found and added to text segment list:=" & strEarliestCommand, LOG_ENTRY_LEVEL.Detailed, 4)
                    m_clsMXLogging.UpdateActivityLog(922267, "Return text after command found:=" & GetLogText(strWorkingReturnText), LOG_ENTRY_LEVEL.Detailed, 4)
                Else
                    strWorkingReturnText = ""
                End If
                If blnIncludedSpaceCommand Then
                    ' The space joined onto the command came from before the match index, so the
                    ' advance is reduced by one to keep the character after the command.
                    strWorkingSourceRemainderText = v_strTranscribedText.Substring(intEarliestCommandIndex + intNumCharsAdvance - 1)
                Else
                    strWorkingSourceRemainderText = v_strTranscribedText.Substring(intEarliestCommandIndex + intNumCharsAdvance)
                End If
                ' Only when the list holds exactly three segments and the first ends in a line
                ' break are leading spaces dropped from the remainder.
                If m_lstTranscribedTextSegments.Count = 3 Then
                    If m_lstTranscribedTextSegments(0).EndsWith(vbLf) Or m_lstTranscribedTextSegments(0).EndsWith(vbCr) Or m_lstTranscribedTextSegments(0).EndsWith(vbCrLf) Then
                        strWorkingSourceRemainderText = strWorkingSourceRemainderText.TrimStart(" "c)
                    End If
                End If
                SegmentTranscribedText(strWorkingSourceRemainderText)
            Else
                m_clsMXLogging.UpdateActivityLog(922268, "No commands found in text:=" & GetLogText(v_strTranscribedText), LOG_ENTRY_LEVEL.Detailed, 4)
                ' Also the base case of the recursion: whatever follows the last command becomes
                ' the final segment.
                m_lstTranscribedTextSegments.Add(v_strTranscribedText)
            End If
        Else
            If m_lstRecordingCommandList.Count = 0 Then
                m_clsMXLogging.UpdateActivityLog(922269, "Recording command list contains no items", LOG_ENTRY_LEVEL.Detailed, 4)
            End If
        End If
        m_clsMXLogging.UpdateActivityLog(922270, "Exit", LOG_ENTRY_LEVEL.Detailed, 4)
    End Sub
    Private Function GetLogText(v_strText As String) As String
        Dim strTempString As String
        ' CRLF is replaced first so that a pair shows as a single <RETURN> and not as <CR><LF>.
        strTempString = v_strText.Replace(vbCrLf, "<RETURN>")
        strTempString = strTempString.Replace(vbCr, "<CR>")
        strTempString = strTempString.Replace(vbLf, "<LF>")
        Return strTempString
    End Function
    ''' <summary>
    ''' Minimum fraction of a marker's audio length that must lie at or after the command start
    ''' before the marker's text counts as overlapped.
    ''' </summary>
    Private Const RECORDING_COMMAND_MIN As Decimal = 0.35D
    ''' <summary>
    ''' Returns the number of characters of marker text overlapped by the command. Words are joined
    ''' with one separator, so overlapped "patient" then "stable" give 7+1+6=14. Returns 0 when no
    ''' marker qualifies.
    ''' </summary>
    Private Function CheckIfNeedToRemovePastText(v_objCommand As VoiceCommandPosition) As Integer
        Dim datMarkerStart As Date
        Dim datMarkerEnd As Date
        Dim decOverlapSecs As Decimal = 0
        CheckIfNeedToRemovePastText = 0
        m_clsMXLogging.UpdateActivityLog(921672, "WordMarkers Current Count:" & WordMarkers.Count, LOG_ENTRY_LEVEL.Detailed, 4)
        For Each objMarker As clsWebSocketMessage.clsMarkers In WordMarkers
            ' Marker offsets are seconds relative to the recording start, so they are turned into
            ' wall-clock times to compare with the command's StartTime.
            datMarkerStart = m_clsRaldeRen.StartingRecordingTimeStamp.AddSeconds(objMarker.audioStart)
            datMarkerEnd = datMarkerStart.AddSeconds(objMarker.audioLength)
            If m_clsMXLogging.LogLevel >= LOG_ENTRY_LEVEL.Detailed Then m_clsMXLogging.UpdateActivityLog(921673, "Marker:" & objMarker.text & ", MarkerStart:=" & datMarkerStart.ToString("HH:mm:ss.fff") & ", MarkerEnd:=" & datMarkerEnd.ToString("HH:mm:ss.fff") & ", CommandStart:=" & v_objCommand.StartTime.ToString("HH:mm:ss.fff") & ", ", LOG_ENTRY_LEVEL.Detailed, 4)
            decOverlapSecs = 0
            ' A marker that starts after the command is counted as fully overlapped, a ratio of 1.
            If datMarkerStart > v_objCommand.StartTime Then
                decOverlapSecs = objMarker.audioLength
                m_clsMXLogging.UpdateActivityLog(921674, "Marker start time after Command Start:=" & GetLogText(objMarker.text) & ", Ratio:=" & (decOverlapSecs / objMarker.audioLength).ToString, LOG_ENTRY_LEVEL.Warning, 4)
            ElseIf datMarkerEnd > v_objCommand.StartTime Then
                ' Partial overlap. A marker at 2.0 s lasting 0.5 s, with the command at 2.3 s,
                ' overlaps by 0.2 s, a ratio of 0.4. That is at least 0.35, so it counts.
                decOverlapSecs = CDec((datMarkerEnd - v_objCommand.StartTime).TotalMilliseconds) / 1000
                m_clsMXLogging.UpdateActivityLog(921675, "Marker end time after Command Start:=" & GetLogText(objMarker.text) & ", Ratio:=" & (decOverlapSecs / objMarker.audioLength).ToString, LOG_ENTRY_LEVEL.Warning, 4)
            End If
            If decOverlapSecs / objMarker.audioLength >= RECORDING_COMMAND_MIN Then
                m_clsMXLogging.UpdateActivityLog(921676, "Text to remove from target identified: " & GetLogText(objMarker.text), LOG_ENTRY_LEVEL.Warning, 4)
                ' The separator is added only between words, never before the first counted one.
                If CheckIfNeedToRemovePastText > 0 Then
                    CheckIfNeedToRemovePastText += 1 'Add 1 to text marking the presence of one word in between
                End If
                CheckIfNeedToRemovePastText += objMarker.text.Length
            End If
        Next


    End Function
    ''' <summary>
    ''' Classifies each raw message by substring, in a fixed order: server warning, then stable
    ''' text, then hypothesis text, then start dictation, then anything else. Only the log entry
    ''' depends on this. Every message is then timestamped and queued for later processing.
    ''' </summary>
    Private Sub onMessage(ByVal sender As System.Object, ByVal msgReceived As WebSocket4Net.MessageReceivedEventArgs) Handles m_wbsWebSocket.MessageReceived

        Try
            Dim strTempText As String = String.Empty
            Dim objWSMessage As New clsWebSocketMessage
            ' Parse failures are ignored. The message is still queued, as an empty
            ' clsWebSocketMessage, and strTempText stays empty.
            Try
                objWSMessage = JsonConvert.DeserializeObject(Of clsWebSocketMessage)(msgReceived.Message)
                strTempText = objWSMessage.data.text
            Catch ex As Exception
            End Try

            If msgReceived.Message.Contains("""SERVER"",""warning""") Then
                m_clsMXLogging.UpdateActivityLog(922504, "Warning message received from Server: " & msgReceived.Message.ToString, LOG_ENTRY_LEVEL.Warning, 4)
            ElseIf msgReceived.Message.Contains("STABLETEXT") Then
                m_clsMXLogging.UpdateActivityLog(921265, "Text Data Received from Server: " & vbNewLine & msgReceived.Message.ToString, LOG_ENTRY_LEVEL.Warning, 4)
            ElseIf msgReceived.Message.Contains("HYPOTHESISTEXT") Then
                ' The full payload is logged only when the level equals Detailed exactly.
                ' Otherwise only the extracted text is logged.
                If m_clsMXLogging.LogLevel = LOG_ENTRY_LEVEL.Detailed Then
                    m_clsMXLogging.UpdateActivityLog(921281, "Preview Data Received from Server: " & msgReceived.Message.ToString, LOG_ENTRY_LEVEL.Detailed, 4)
                Else
                    m_clsMXLogging.UpdateActivityLog(921281, "Preview Text Received from Server: " & strTempText, LOG_ENTRY_LEVEL.Warning, 4)
                End If
                ' The first hypothesis after the start logs the startup latency. Clearing the flag
                ' keeps it to one measurement.
                If m_blnWaitingForInitialText Then
                    m_clsMXLogging.UpdateActivityLog(922356, "Performance Check: Time from start of communication to initial text: " & m_swStartTime.ElapsedMilliseconds & " ms", LOG_ENTRY_LEVEL.Warning, 4)
                    m_blnWaitingForInitialText = False
                End If
            ElseIf msgReceived.Message.Contains("STARTDICTATION") Then
                m_clsMXLogging.UpdateActivityLog(922357, "Performance Check: Time from start of communication to start dictation message: " & m_swStartTime.ElapsedMilliseconds & " ms", LOG_ENTRY_LEVEL.Warning, 4)
                If m_clsMXLogging.LogLevel = LOG_ENTRY_LEVEL.Detailed Then
                    m_clsMXLogging.UpdateActivityLog(921267, "Dictation Started on Server: " & msgReceived.Message.ToString, LOG_ENTRY_LEVEL.Detailed, 4)
                Else
                    m_clsMXLogging.UpdateActivityLog(921267, "Dictation Started on Server", LOG_ENTRY_LEVEL.Warning, 4)
                End If
            Else
                If m_clsMXLogging.LogLevel = LOG_ENTRY_LEVEL.Detailed Then
                    m_clsMXLogging.UpdateActivityLog(921268, "Data Received from Server:" & msgReceived.Message.ToString, LOG_ENTRY_LEVEL.Detailed, 4)
                Else
                    m_clsMXLogging.UpdateActivityLog(921268, "Data Received from Server", LOG_ENTRY_LEVEL.Warning, 4)
                End If
            End If
            ' Heartbeat and textDone are checked outside the classification chain, so they are
            ' noticed whatever branch ran above.
            If msgReceived.Message.Contains("HEARTBEAT") Then
                m_clsMXLogging.UpdateActivityLog(922358, "Performance Check: Heartbeat response: " & m_swHeartBeatTime.ElapsedMilliseconds & " ms", LOG_ENTRY_LEVEL.Warning, 4)
            End If
            If msgReceived.Message.Contains("""textDone"":true") Then
                ' The stopwatch stops on the final-text flag, so the logged time runs from the
                ' final audio to this message.
                m_swStopWatch.Stop()
                m_clsMXLogging.UpdateActivityLog(921270, "Performance Check: Time from final audio to final text:=" & m_swStopWatch.ElapsedMilliseconds & " ms", LOG_ENTRY_LEVEL.Warning, 4)
            End If
            objWSMessage.dtDateAdded = Now()
            m_queMessages.Enqueue(objWSMessage)
        Catch ex As Exception
            ' The pause error is raised on a new thread, so this message handler returns without
            ' waiting for it.
            Dim objThread As New Thread(Sub() RaisePauseDictationError(ex))
            objThread.Start()
            m_clsMXLogging.UpdateActivityLog(921038, "Error processing Fast Dictation WebSocket message" & ex.Message.ToString, LOG_ENTRY_LEVEL.MXError, ex, 4)
            m_clsMXLogging.UpdateActivityLog(921039, "Exit", LOG_ENTRY_LEVEL.Detailed, 4)
        End Try
    End Sub
    ''' <summary>
    ''' Exact, case-sensitive match on the display topic name. Several specialties share
    ''' "general_medicine", and any unknown name also falls back to it.
    ''' </summary>
    Private Function TranslateTopicToFastDictationWebPath(v_strTopicName As String) As String
        m_clsMXLogging.UpdateActivityLog(921034, "Enter", LOG_ENTRY_LEVEL.Performance, 4)
        Select Case v_strTopicName
            Case "Behavioral Health"
                TranslateTopicToFastDictationWebPath = "behavioral_health"
            Case "Cardiology"
                TranslateTopicToFastDictationWebPath = "cardiology"
            Case "Chiropractic"
                TranslateTopicToFastDictationWebPath = "chiropractic"
            Case "Gastroenterology"
                TranslateTopicToFastDictationWebPath = "general_medicine"
            Case "General Medicine"
                TranslateTopicToFastDictationWebPath = "general_medicine"
            Case "General Medicine 8kHz"
                TranslateTopicToFastDictationWebPath = "fisher_general_medicine"
            Case "Home Healthcare and Hospice"
                TranslateTopicToFastDictationWebPath = "general_medicine"
            Case "Narrative"
                TranslateTopicToFastDictationWebPath = "narrative"
            Case "Neurosurgery"
                TranslateTopicToFastDictationWebPath = "surgery"
            Case "Obstetrics and Gynecology"
                TranslateTopicToFastDictationWebPath = "general_medicine"
            Case "Oncology"
                TranslateTopicToFastDictationWebPath = "general_medicine"
            Case "Orthopedics"
                TranslateTopicToFastDictationWebPath = "orthopedics"
            Case "Pathology"
                TranslateTopicToFastDictationWebPath = "pathology"
            Case "Radiology"
                TranslateTopicToFastDictationWebPath = "radiology"
            Case "Surgery"
                TranslateTopicToFastDictationWebPath = "surgery"
            Case "Veterinary"
                TranslateTopicToFastDictationWebPath = "veterinary"
            Case Else
                TranslateTopicToFastDictationWebPath = "general_medicine"
        End Select
        m_clsMXLogging.UpdateActivityLog(921035, "Exit", LOG_ENTRY_LEVEL.Performance, 4)
    End Function
End Class
