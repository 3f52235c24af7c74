' Coordinates real-time dictation across two job instances that take turns being the main one,
' using worker loops that share module-level flags. The state loop snapshots those flags every 300
' ms, raises them as an event and, for live device audio, writes them to the activity log. The
' chunking loop posts audio to the main instance's location, and the polling loop pulls transcript
' text, splits it into segments, adjusts it and raises text events.
' RealTimeDictationCheckForPendingInstanceAndWrapUp either hands over to a standby instance or
' sets the completion flag that ends polling. FinalizeRealTimeDictation sets every shutdown flag
' and resets the shared state so the loops stop and dictation unlocks.
Imports System.IO
Imports System.Threading
Imports System.Net
Imports System.Text

Partial Public Class clsCommunicationInterface

#Region "Class for Real Time Dictation Work Processing"

#End Region

    ''' <summary>
    ''' Runs the state-reporting loop until m_blnShutDownRealTimeDictationStateUpdateThread is set.
    ''' It returns True on a normal exit. Any exception, including one thrown by a handler of the
    ''' raised event (RaiseEvent calls handlers synchronously on this thread), ends reporting for
    ''' good, raises the error event and returns False.
    ''' </summary>
    Private Function RealTimeDictationStateUpdateThreaded() As Boolean

        Try

            'method entry
            m_clsMXLogging.UpdateActivityLog(920229, "Enter", 3, 4)

            ' The shutdown flag is read only at the top of each pass, so one more snapshot can
            ' still be raised up to about 300 ms after FinalizeRealTimeDictation sets it.
            Do While Not m_blnShutDownRealTimeDictationStateUpdateThread

                'wait a bit
                Thread.Sleep(300)

                'create state object and update values
                Dim objState As New RealTimeDictationState
                ' A new state object is filled on every pass, so handlers receive the Boolean
                ' values as they stood at this moment while the other loops keep changing the live
                ' fields.
                objState.blnDictationLocked = m_blnRealTimeDictationLocked
                objState.blnFinalTranscribedFlag = m_blnRealTimeDictationTranscriptionCompleted
                ' Both instance objects must exist while this loop runs. A Nothing instance throws
                ' here and ends the loop through the Catch.
                objState.blnInstanceOneActive = m_clsRealTimeDictationInstanceOne.InstanceActive
                objState.blnInstanceOneChunkingFinished = m_clsRealTimeDictationInstanceOne.FinishedChunkingAudio
                objState.blnInstanceOneIsMain = m_clsRealTimeDictationInstanceOne.IsMain
                objState.blnInstanceOneTextPollingFinished = m_clsRealTimeDictationInstanceOne.FinishedPollingText
                objState.blnInstanceOneChunkingClear = m_clsRealTimeDictationInstanceOne.FinishedChunkingAudioClear
                objState.blnInstanceOneReadyForChunking = m_clsRealTimeDictationInstanceOne.ReadyForChunking
                objState.blnInstanceTwoActive = m_clsRealTimeDictationInstanceTwo.InstanceActive
                objState.blnInstanceTwoChunkingFinished = m_clsRealTimeDictationInstanceTwo.FinishedChunkingAudio
                objState.blnInstanceTwoIsMain = m_clsRealTimeDictationInstanceTwo.IsMain
                objState.blnInstanceTwoTextPollingFinished = m_clsRealTimeDictationInstanceTwo.FinishedPollingText
                objState.blnInstanceTwoChunkingClear = m_clsRealTimeDictationInstanceTwo.FinishedChunkingAudioClear
                objState.blnInstanceTwoReadyForChunking = m_clsRealTimeDictationInstanceTwo.ReadyForChunking

                'raise event
                RaiseEvent RealTimeDictationStateUpdate(objState)

                'log if we are recording
                Dim strAudioState As String = ""
                ' The verbose log block runs only when no audio file is being processed. In file
                ' mode only the event is raised.
                If m_strFastDictationAudioFileToProcess = "" Then
                    ' Maps the device audio state to a readable label. A value not listed here
                    ' leaves strAudioState empty, so the log shows "Audio State:=" with nothing
                    ' after it.
                    Select Case m_clsRaldeRen.DeviceAudioState
                        Case RALDEREN.Globals.AudioState.Idle
                            strAudioState = "Idle"
                        Case RALDEREN.Globals.AudioState.Recording
                            strAudioState = "Recording"
                        Case RALDEREN.Globals.AudioState.Stopped
                            strAudioState = "Stopped"
                        Case RALDEREN.Globals.AudioState.Playing
                            strAudioState = "Playing"
                        Case RALDEREN.Globals.AudioState.Monitoring
                            strAudioState = "Monitoring"
                        Case RALDEREN.Globals.AudioState.RequestedStop
                            strAudioState = "Requested Stop"
                        Case RALDEREN.Globals.AudioState.RequestedStart
                            strAudioState = "Requested Start"
                        Case RALDEREN.Globals.AudioState.Winding
                            strAudioState = "Winding"
                    End Select

                    ' Builds one multi-line block framed by asterisk rules. Boolean fields
                    ' concatenate as True or False, and the block is written on every 300 ms pass
                    ' while audio is live.
                    Dim strMessage As String
                    strMessage = vbCrLf & vbCrLf
                    strMessage = strMessage & "*******************************************************************************" & vbCrLf
                    strMessage = strMessage & "Real Time Dictation State" & vbCrLf
                    strMessage = strMessage & "Audio State:=" & strAudioState & vbCrLf
                    strMessage = strMessage & "Audio Position:=" & m_clsRaldeRen.Position & vbCrLf
                    strMessage = strMessage & "Microphone Level:=" & m_clsRaldeRen.MicrophoneLevel & vbCrLf
                    strMessage = strMessage & "Dictation Locked:=" & m_blnRealTimeDictationLocked & vbCrLf
                    strMessage = strMessage & "Transcript Complete:=" & m_blnRealTimeDictationTranscriptionCompleted & vbCrLf
                    strMessage = strMessage & "Instance 1 Active:=" & m_clsRealTimeDictationInstanceOne.InstanceActive & vbCrLf
                    strMessage = strMessage & "Instance 1 Chunking Finished:=" & m_clsRealTimeDictationInstanceOne.FinishedChunkingAudio & vbCrLf
                    strMessage = strMessage & "Instance 1 IsMain:=" & m_clsRealTimeDictationInstanceOne.IsMain & vbCrLf
                    strMessage = strMessage & "Instance 1 Finished Text Polling:=" & m_clsRealTimeDictationInstanceOne.FinishedPollingText & vbCrLf
                    strMessage = strMessage & "Instance 1 Chunking Clear:=" & m_clsRealTimeDictationInstanceOne.FinishedChunkingAudioClear & vbCrLf
                    strMessage = strMessage & "Instance 1 Chunking Ready:=" & m_clsRealTimeDictationInstanceOne.ReadyForChunking & vbCrLf
                    strMessage = strMessage & "Instance 2 Active:=" & m_clsRealTimeDictationInstanceTwo.InstanceActive & vbCrLf
                    strMessage = strMessage & "Instance 2 Chunking Finished:=" & m_clsRealTimeDictationInstanceTwo.FinishedChunkingAudio & vbCrLf
                    strMessage = strMessage & "Instance 2 IsMain:=" & m_clsRealTimeDictationInstanceTwo.IsMain & vbCrLf
                    strMessage = strMessage & "Instance 2 Finished Text Polling:=" & m_clsRealTimeDictationInstanceTwo.FinishedPollingText & vbCrLf
                    strMessage = strMessage & "Instance 2 Chunking Clear:=" & m_clsRealTimeDictationInstanceTwo.FinishedChunkingAudioClear & vbCrLf
                    strMessage = strMessage & "Instance 2 Chunking Ready:=" & m_clsRealTimeDictationInstanceTwo.ReadyForChunking & vbCrLf
                    strMessage = strMessage & "*******************************************************************************"
                    strMessage = strMessage & vbCrLf
                    m_clsMXLogging.UpdateActivityLog(920565, strMessage, 5, 4)
                End If

            Loop

            'method exit
            m_clsMXLogging.UpdateActivityLog(920230, "Exit", 3, 4)
            'return true
            RealTimeDictationStateUpdateThreaded = True
        Catch excError As Exception
            ' Reporting does not restart after this point. Listeners learn of the failure only
            ' through the error event.
            m_clsMXLogging.UpdateActivityLog(920231, "Error occurred while updating real time dictation state. " & excError.Message.ToString, 1, excError, 4)
            RaiseEvent RealTimeDictationOnError(False, excError, False)
            'method exit
            m_clsMXLogging.UpdateActivityLog(920232, "Exit", 3, 4)
            'return error code
            RealTimeDictationStateUpdateThreaded = False
        End Try
    End Function

    ''' <summary>
    ''' Sets all three shutdown flags, then returns both instances to an idle, finished state,
    ''' clears drop tracking and the completion flag, and unlocks dictation. It does not wait for
    ''' the loops to exit; each loop notices its flag on its next pass.
    ''' </summary>
    Public Function FinalizeRealTimeDictation() As Boolean

        Try

            'method entry
            m_clsMXLogging.UpdateActivityLog(920233, "Enter", 3, 4)
            'abort threads
            m_blnShutDownRealTimeDictationChunkingThread = True
            ' The polling loop also exits by itself once the completion flag is set. Setting its
            ' shutdown flag here covers the case where completion never arrives.
            m_blnShutDownRealTimeDictationTextPollingThread = True
            m_blnShutDownRealTimeDictationStateUpdateThread = True

            'reset dictation instances
            'do we have any instances
            If Not m_clsRealTimeDictationInstanceOne Is Nothing Then
                'yes, reset instance 1
                m_clsRealTimeDictationInstanceOne.InstanceActive = False
                ' With InstanceActive and IsMain both False, the instance counts as free.
                ' RealTimeDictationCheckForPendingInstanceAndWrapUp creates a new job only on an
                ' instance in that state.
                m_clsRealTimeDictationInstanceOne.IsMain = False
                m_clsRealTimeDictationInstanceOne.FinishedChunkingAudio = True
                m_clsRealTimeDictationInstanceOne.FinishedPollingText = True
                m_clsRealTimeDictationInstanceOne.FinishedChunkingAudioClear = True
                m_clsRealTimeDictationInstanceOne.ReadyForChunking = False
            End If
            'do we have an instance 2
            If Not m_clsRealTimeDictationInstanceTwo Is Nothing Then

                'yes, reset instance 2
                m_clsRealTimeDictationInstanceTwo.InstanceActive = False
                m_clsRealTimeDictationInstanceTwo.IsMain = False
                m_clsRealTimeDictationInstanceTwo.FinishedChunkingAudio = True
                m_clsRealTimeDictationInstanceTwo.FinishedPollingText = True
                m_clsRealTimeDictationInstanceTwo.FinishedChunkingAudioClear = True
                m_clsRealTimeDictationInstanceTwo.ReadyForChunking = False

            End If
            'reset our drop variables
            ReDim m_strLastWordsDropped(3)
            m_strTextFromServerDuringLastDrop = ""
            ' The no-text-change counter starts again from zero for the next dictation.
            m_bytRealTimeTextPollingNoTextChangeCurrent = 0

            'reset real time dictation complete flag
            m_blnRealTimeDictationTranscriptionCompleted = False

            'unlock dictation
            m_clsMXLogging.UpdateActivityLog(921149, "Unlocking Dictation", 5, 4)
            ' Unlocking comes last, after the completion flag has been cleared, so a dictation
            ' started once the lock is released does not see the previous run's completed flag.
            m_blnRealTimeDictationLocked = False

            'method exit
            m_clsMXLogging.UpdateActivityLog(920234, "Exit", 3, 4)
            'return success
            FinalizeRealTimeDictation = True
        Catch excError As Exception
            ' A failure here can leave some flags reset and others not, and dictation may stay
            ' locked.
            m_clsMXLogging.UpdateActivityLog(920235, "Error occurred while finalizing real time dictation. " & excError.Message.ToString, 1, excError, 4)
            RaiseEvent RealTimeDictationOnError(False, excError, False)
            'method exit
            m_clsMXLogging.UpdateActivityLog(920236, "Exit", 3, 4)
            'return error code
            FinalizeRealTimeDictation = False
        End Try

    End Function

    ''' <summary>
    ''' Chunking thread entry. In file mode it posts the whole file through
    ''' RealTimeDictationChunkAudioFromFile and returns without looking at the shutdown flag.
    ''' Otherwise it calls RealTimeDictationChunkAudio once per
    ''' m_intRealTimeDictationChunkPostingDelayMilliseconds until shutdown.
    ''' </summary>
    Private Sub RealTimeDictationAudioChunkingAndPostingThreaded()
        Try

            'log
            m_clsMXLogging.UpdateActivityLog(920237, "Enter", 3, 4)
            ' A non-empty m_strFastDictationAudioFileToProcess selects file mode.
            If m_strFastDictationAudioFileToProcess <> "" Then

                RealTimeDictationChunkAudioFromFile()

            Else

                ' In live mode the sleep comes before each attempt, so the first chunk is posted
                ' only after one full delay.
                Do While Not m_blnShutDownRealTimeDictationChunkingThread

                    'wait for a bit
                    Thread.Sleep(m_intRealTimeDictationChunkPostingDelayMilliseconds)

                    'skip if last thread has not completed execution yet
                    If m_blnAudioChunkingThreadExecuting Then
                        ' While m_blnAudioChunkingThreadExecuting is True, this pass posts
                        ' nothing. Continue Do goes back to the shutdown test, so the next attempt
                        ' waits another full delay.
                        Continue Do
                    End If

                    'chunk and post
                    RealTimeDictationChunkAudio()

                Loop
            End If

            'method exit
            m_clsMXLogging.UpdateActivityLog(920238, "Exit", 3, 4)

        Catch excError As Exception
            ' Any exception ends chunking for this dictation. That includes a WebException or a
            ' URL error raised while posting from a file.
            m_clsMXLogging.UpdateActivityLog(920239, "Error occurred while starting real time dictation audio chunking thread. " & excError.Message.ToString, 1, excError, 4)
            RaiseEvent RealTimeDictationOnError(False, excError, False)
            'method exit
            m_clsMXLogging.UpdateActivityLog(920240, "Exit", 3, 4)
        End Try
    End Sub

    ''' <summary>
    ''' Polling thread. On each pass it sleeps, pulls a transcript, splits the dropped text into
    ''' segments and raises one text event per segment with its backspace count, then raises any
    ''' preliminary text. It leaves after the first pass that finds the completion flag set.
    ''' </summary>
    Private Sub RealTimeDictationTextPollingThreaded()
        Dim objPiecesOfText As TranscribedText
        Dim strPreliminaryText As String

        Try

            'method entry
            m_clsMXLogging.UpdateActivityLog(920241, "Enter", 3, 4)

            'reset our flags
            '************************************************************************************************************
            Dim blnRequestStable As Boolean
            blnRequestStable = False

            'first time through should always return stabilized text
            blnRequestStable = True

            ' The shutdown flag is checked only here. The completion flag is checked at the
            ' bottom, so a full pass of events is always raised before the loop exits.
            Do While Not m_blnShutDownRealTimeDictationTextPollingThread

                'wait a bit
                Thread.Sleep(m_intRealTimeDictationTextPollingWaitIntervalMilliseconds)

                ' Nothing in the loop clears blnRequestStable, so every pass calls
                ' RealTimeDictationPullStableTranscript.
                If blnRequestStable Then
                    objPiecesOfText = RealTimeDictationPullStableTranscript()
                Else
                    objPiecesOfText = RealTimeDictationPullIncrementalTranscript()
                End If

                'First, break apart the text to separate out commands.
                m_lstTranscribedTextSegments.Clear()
                ' SegmentTranscribedTextHTTPDictation fills the shared
                ' m_lstTranscribedTextSegments from the dropped text. Clearing the list just
                ' before means only this pass's segments are processed.
                SegmentTranscribedTextHTTPDictation(objPiecesOfText.strDroppedText)
                Dim intIdx As Integer
                intIdx = 0

                'process each command
                For Each strElement In m_lstTranscribedTextSegments

                    ' intIdx counts from 1, so intIdx = Count marks the last segment.
                    intIdx += 1
                    Dim strFinalText As String
                    ' Segments beginning with a space followed by "{{" skip substitution and
                    ' always go out with zero backspace.
                    If strElement.StartsWith(" {{") Then

                        'set the flag if this is the last element , but don't unlock yet. we need make sure we fire this event with no text first so that it is logged in with the last word.
                        If intIdx = m_lstTranscribedTextSegments.Count Then
                            ' Only the last segment carries the completion flag as its lock
                            ' argument, so a lock is requested once, with the final piece of text.
                            ' Earlier segments pass False.
                            RaiseEvent RealTimeDictationTranscribedTextReceived(strElement, "", m_blnRealTimeDictationTranscriptionCompleted, 0, objPiecesOfText.strDictationID, m_blnRealTimeDictationTranscriptionCompleted, False)
                        Else
                            RaiseEvent RealTimeDictationTranscribedTextReceived(strElement, "", m_blnRealTimeDictationTranscriptionCompleted, 0, objPiecesOfText.strDictationID, False, False)
                        End If
                    Else
                        ' blnLockDictation stays False for every segment except the last. On the
                        ' last one it follows the completion flag.
                        Dim blnLockDictation As Boolean = False

                        If intIdx = m_lstTranscribedTextSegments.Count Then
                            blnLockDictation = m_blnRealTimeDictationTranscriptionCompleted
                        End If

                        ' ApplySubstitutions returns the rewritten text together with the number
                        ' of characters the receiver should erase before typing it.
                        Dim objSubstitutionReturnValues As SubstitutionReturnValues = ApplySubstitutions(strElement, objPiecesOfText.blnFinalText, False, False)
                        strFinalText = objSubstitutionReturnValues.strText

                        ' This rejoins a phrase split across drops. Example: the previous context
                        ' is "type all" and this segment is "caps on". The first "caps on" is
                        ' rewritten to "all caps on", and the backspace grows by 4 to erase "
                        ' all", so the whole phrase is retyped. If the context ends in "all" with
                        ' no space before it, the backspace grows by 3 instead.
                        If (m_strLastDroppedTextContext.ToLower.EndsWith("all") And strFinalText.Trim.ToLower.StartsWith("caps on")) Then
                            strFinalText = Replace(strFinalText, "caps on", "all caps on", 1, 1, CompareMethod.Text)
                            If m_strLastDroppedTextContext.ToLower.EndsWith(" all") Then
                                objSubstitutionReturnValues.shtCharactersToBackSpace += 4 'jump back so we can add in "on" on the end
                            Else
                                objSubstitutionReturnValues.shtCharactersToBackSpace += 3 'jump back so we can add in "on" on the end
                            End If
                        End If

                        ' This handles the split after "caps" instead. Example: the context ends
                        ' in " all caps" and the segment is " on". It becomes " all caps on", and
                        ' the backspace grows by 9 (or by 8 when no space precedes "all"). The
                        ' check on the third character rejects words such as "one" or "only".
                        If (m_strLastDroppedTextContext.ToLower.EndsWith("all caps") AndAlso strFinalText.Trim.ToLower.StartsWith("on") AndAlso (strFinalText.Trim.Length = 2 OrElse Not Char.IsLetterOrDigit(strFinalText.Trim.Chars(2)))) Then
                            strFinalText = Replace(strFinalText, "on", "all caps on", 1, 1, CompareMethod.Text)
                            If m_strLastDroppedTextContext.ToLower.EndsWith(" all caps") Then
                                objSubstitutionReturnValues.shtCharactersToBackSpace += 9
                            Else
                                objSubstitutionReturnValues.shtCharactersToBackSpace += 8
                            End If
                        End If

                        ' The backspace count sent here includes any extra added by the two rejoin
                        ' cases above.
                        RaiseEvent RealTimeDictationTranscribedTextReceived(strFinalText, "", m_blnRealTimeDictationTranscriptionCompleted, objSubstitutionReturnValues.shtCharactersToBackSpace, objPiecesOfText.strDictationID, blnLockDictation, False)
                    End If
                Next

                ' If a final pull produced no segments, an empty event still goes out, so the
                ' completion and lock signal reaches listeners.
                If m_lstTranscribedTextSegments.Count = 0 And objPiecesOfText.blnFinalText Then
                    RaiseEvent RealTimeDictationTranscribedTextReceived("", "", m_blnRealTimeDictationTranscriptionCompleted, 0, objPiecesOfText.strDictationID, m_blnRealTimeDictationTranscriptionCompleted, False)
                End If

                strPreliminaryText = ""
                ' A Nothing preliminary text is treated as empty, so no preliminary event is
                ' raised for it.
                If objPiecesOfText.strPreliminaryText Is Nothing Then
                    strPreliminaryText = ""
                Else
                    strPreliminaryText = objPiecesOfText.strPreliminaryText
                End If

                ' Preliminary text never carries a lock request and is always raised after that
                ' pass's stable segments.
                If strPreliminaryText <> "" Then
                    'IMPORTANT...we shouldn't send any preliminary text until after the post has marked
                    'this text as stabilized...so this should always occur last.
                    RaiseEvent RealTimeDictationTranscribedTextReceived("", strPreliminaryText, m_blnRealTimeDictationTranscriptionCompleted, 0, objPiecesOfText.strDictationID, False, False)
                End If

                'if we received a final text message, end the thread
                If m_blnRealTimeDictationTranscriptionCompleted = True Then

                    'leave the thread
                    Exit Do

                End If

            Loop

            'method exit
            m_clsMXLogging.UpdateActivityLog(920242, "Exit", 3, 4)

        Catch excError As Exception
            ' After an error the loop does not restart, and no further text for this dictation is
            ' raised.
            m_clsMXLogging.UpdateActivityLog(920243, "Error occurred while starting real time dictation text polling thread. " & excError.Message.ToString, 1, excError, 4)
            RaiseEvent RealTimeDictationOnError(False, excError, False)
            'method exit
            m_clsMXLogging.UpdateActivityLog(920244, "Exit", 3, 4)
        End Try
    End Sub

    ''' <summary>
    ''' Takes v_blnPollingFinished, which says whether the current main instance has finished text
    ''' polling. First, while the device is recording and neither instance is ready for chunking, it
    ''' creates a standby job on a free instance, preferring instance one. Then, if polling has
    ''' finished, it either promotes a standby instance or marks the whole dictation complete.
    ''' </summary>
    Private Function RealTimeDictationCheckForPendingInstanceAndWrapUp(v_blnPollingFinished As Boolean) As Boolean
        Dim blnAllowSameSHAOnMany As Boolean
        Try

            'method entry
            m_clsMXLogging.UpdateActivityLog(920245, "Enter", 3, 4)
            blnAllowSameSHAOnMany = False
            blnAllowSameSHAOnMany = True

            'do we have a pending main instance waiting for us?
            If m_strFastDictationAudioFileToProcess = "" Then
                ' And evaluates every operand, so both instances must exist. Example: while
                ' instance one is main and ReadyForChunking is True, no job is created. Once its
                ' chunking completes and ReadyForChunking is cleared, a standby job is created if
                ' recording continues.
                If m_clsRaldeRen.DeviceAudioState = RALDEREN.Globals.AudioState.Recording And (Not m_clsRealTimeDictationInstanceOne.ReadyForChunking And Not m_clsRealTimeDictationInstanceTwo.ReadyForChunking) Then

                    'create the new main instance
                    If Not m_clsRealTimeDictationInstanceOne.InstanceActive And Not m_clsRealTimeDictationInstanceOne.IsMain Then

                        'create a real time dictation job
                        m_clsMXLogging.UpdateActivityLog(920395, "Creating new real time dictation on instance one", 3, 4)
                        ' The new job reuses the same topic, job id, credentials, demographics and
                        ' bearer token. blnAllowSameSHAOnMany reaches CreateJob as True. The
                        ' instance is then active but neither main nor ready, which is the standby
                        ' state the handover below looks for.
                        m_clsRealTimeDictationInstanceOne.CreateJob(m_strTopic, m_strJobID, m_strUserID, m_strPassword, m_strDictationDemographics, blnAllowSameSHAOnMany, m_strBearerToken)
                        m_clsRealTimeDictationInstanceOne.InstanceActive = True
                        m_clsRealTimeDictationInstanceOne.IsMain = False
                        m_clsRealTimeDictationInstanceOne.FinishedChunkingAudio = False
                        m_clsRealTimeDictationInstanceOne.FinishedChunkingAudioClear = False
                        m_clsRealTimeDictationInstanceOne.FinishedPollingText = False
                        m_clsRealTimeDictationInstanceOne.ReadyForChunking = False

                    ElseIf Not m_clsRealTimeDictationInstanceTwo.InstanceActive And Not m_clsRealTimeDictationInstanceTwo.IsMain Then

                        'create a real time dictation job
                        m_clsMXLogging.UpdateActivityLog(920396, "Creating new real time dictation on instance two", 3, 4)
                        ' Instance two gets a standby job only when instance one is already active
                        ' or main.
                        m_clsRealTimeDictationInstanceTwo.CreateJob(m_strTopic, m_strJobID, m_strUserID, m_strPassword, m_strDictationDemographics, blnAllowSameSHAOnMany, m_strBearerToken)
                        m_clsRealTimeDictationInstanceTwo.InstanceActive = True
                        m_clsRealTimeDictationInstanceTwo.IsMain = False
                        m_clsRealTimeDictationInstanceTwo.FinishedChunkingAudio = False
                        m_clsRealTimeDictationInstanceTwo.FinishedChunkingAudioClear = False
                        m_clsRealTimeDictationInstanceTwo.FinishedPollingText = False
                        m_clsRealTimeDictationInstanceTwo.ReadyForChunking = False

                    End If

                End If
            End If

            'did this instance signal it was done
            If v_blnPollingFinished Then

                'yes, we are finished with this instance, but do we have another pending?
                If Not m_clsRealTimeDictationInstanceOne.IsMain And m_clsRealTimeDictationInstanceOne.InstanceActive Then

                    'yes, turn over to this instance
                    m_clsMXLogging.UpdateActivityLog(920397, "Starting new dictation on instance one", 3, 4)
                    ' Handover to instance one: instance two is demoted, marked inactive and its
                    ' job ended, and its polling is marked finished. Instance one becomes main and
                    ' ready, so the chunking code posts to its location from then on.
                    m_clsRealTimeDictationInstanceTwo.IsMain = False
                    m_clsRealTimeDictationInstanceTwo.InstanceActive = False
                    m_clsRealTimeDictationInstanceTwo.EndJob()
                    m_clsRealTimeDictationInstanceTwo.FinishedPollingText = True
                    m_clsRealTimeDictationInstanceOne.IsMain = True
                    m_clsRealTimeDictationInstanceOne.ReadyForChunking = True

                    If m_strFastDictationAudioFileToProcess = "" Then
                        'Reset our initial words variable so we decide to drop initial words again.
                        m_clsRaldeRen.StartDictation(0)
                    End If

                    'reset our drop variables
                    ReDim m_strLastWordsDropped(3)
                    ' Drop tracking and the text position restart at zero, so text from the new
                    ' job is not compared against the old job's text.
                    m_strTextFromServerDuringLastDrop = ""
                    m_bytRealTimeTextPollingNoTextChangeCurrent = 0
                    m_lngRealTimeDictationLastTextPosition = 0

                ElseIf Not m_clsRealTimeDictationInstanceTwo.IsMain And m_clsRealTimeDictationInstanceTwo.InstanceActive Then
                    ' This mirrors the instance-one handover with the roles swapped.
                    m_clsMXLogging.UpdateActivityLog(920398, "Starting new dictation on instance two", 3, 4)
                    m_clsRealTimeDictationInstanceOne.IsMain = False
                    m_clsRealTimeDictationInstanceOne.InstanceActive = False
                    m_clsRealTimeDictationInstanceOne.EndJob()
                    m_clsRealTimeDictationInstanceOne.FinishedPollingText = True
                    m_clsRealTimeDictationInstanceTwo.IsMain = True
                    m_clsRealTimeDictationInstanceTwo.ReadyForChunking = True

                    If m_strFastDictationAudioFileToProcess = "" Then
                        'Reset our initial words variable so we decide to drop initial words again.
                        m_clsRaldeRen.StartDictation(0)
                    End If

                    'reset our drop variables
                    ReDim m_strLastWordsDropped(3)
                    m_strTextFromServerDuringLastDrop = ""
                    m_bytRealTimeTextPollingNoTextChangeCurrent = 0
                    m_lngRealTimeDictationLastTextPosition = 0

                Else

                    'nope, this master dictation is complete, set final flag true
                    m_clsMXLogging.UpdateActivityLog(920399, "No pending instance. Setting the final flag.", 3, 4)
                    ' Setting the completion flag makes the polling loop exit after its current
                    ' pass. It also makes the last segment of that pass request the lock.
                    m_blnRealTimeDictationTranscriptionCompleted = True

                    ' Ends the job of whichever instance is main. If neither is marked main,
                    ' instance two's EndJob is called.
                    If m_clsRealTimeDictationInstanceOne.IsMain Then
                        m_clsRealTimeDictationInstanceOne.EndJob()
                    Else
                        m_clsRealTimeDictationInstanceTwo.EndJob()
                    End If

                End If

            End If

            'method exit
            m_clsMXLogging.UpdateActivityLog(920246, "Exit", 3, 4)

            ' Returns True even when nothing was created or handed over. False means only that an
            ' exception occurred.
            RealTimeDictationCheckForPendingInstanceAndWrapUp = True

        Catch excError As Exception
            m_clsMXLogging.UpdateActivityLog(920224, "Error occurred while checking for pending and wrap up real time dictation. " & excError.Message.ToString, 1, excError, 4)
            RaiseEvent RealTimeDictationOnError(False, excError, False)
            'method exit
            m_clsMXLogging.UpdateActivityLog(920247, "Exit", 3, 4)
            'return error code
            RealTimeDictationCheckForPendingInstanceAndWrapUp = False
        End Try
    End Function

#Region "Chunk Audio From File On Another Thread"
    ''' <summary>
    ''' Posts a whole audio file in fixed-size chunks to the main instance's "/audio" URL, then
    ''' marks that instance's chunking as done. It has no Try of its own and does not check any
    ''' shutdown flag. Failures propagate to RealTimeDictationAudioChunkingAndPostingThreaded, which
    ''' logs them and raises the error event.
    ''' </summary>
    Private Function RealTimeDictationChunkAudioFromFile() As Boolean

        Dim strTaskURL As String
        Dim objHTTPRequest As HttpWebRequest
        Dim objHTTPResponse As HttpWebResponse
        Dim objRequestStream As Stream
        m_clsMXLogging.UpdateActivityLog(920248, "Enter", 3, 4)
        Dim bytsAudioFile() As Byte = Nothing
        If m_strFastDictationAudioFileToProcess <> "" Then
            ' The whole file is held in memory. The only caller invokes this in file mode, so the
            ' array is loaded before the loop reads its Length.
            bytsAudioFile = System.IO.File.ReadAllBytes(m_strFastDictationAudioFileToProcess)
        End If

        Dim lngPosition As Long
        Dim lngAudioChunkSizeBytes As Long
        Dim bytsAudioChunk() As Byte
        lngPosition = 0
        lngAudioChunkSizeBytes = 0
        Dim lngBytesToRead As Long
        ' Every chunk except the last is exactly m_shtAudioChunkSize bytes.
        lngBytesToRead = m_shtAudioChunkSize

        Dim blnLastChunk As Boolean
        blnLastChunk = False

        'loop until we are done
        '**********************************************************************************
        Do While Not blnLastChunk

            're-initialize the audio chunk byte array for this loop
            ReDim bytsAudioChunk(0)

            'if this chunk will be the last chunk to be posted, alter the size of bytsAudioChunk and set blnLastChunk = true.
            '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
            If lngPosition + lngBytesToRead < bytsAudioFile.Length Then
                'we are not at the end of the file, so read in a max sized chunk
                lngAudioChunkSizeBytes = lngBytesToRead
                ' Example: a 10,000-byte file with 4,096-byte chunks gives full chunks at
                ' positions 0 and 4,096. At 8,192 the test 8,192 + 4,096 < 10,000 fails, so the
                ' remainder of 1,808 bytes becomes the last chunk.
                ReDim bytsAudioChunk(CInt(lngAudioChunkSizeBytes - 1))
                Array.Copy(bytsAudioFile, lngPosition, bytsAudioChunk, 0, CLng(bytsAudioChunk.Length))
                'increment the position
                lngPosition = lngPosition + lngAudioChunkSizeBytes

            Else
                'set the last chunk flag and size the chunk accordingly
                lngAudioChunkSizeBytes = CInt(bytsAudioFile.Length - lngPosition)
                ' Because the test above uses strict less-than, an 8,192-byte file with 4,096-byte
                ' chunks ends with a full 4,096-byte last chunk. An empty file gives a size of 0,
                ' and ReDim to upper bound -1 yields an empty array, so one empty POST is sent.
                ReDim bytsAudioChunk(CInt(lngAudioChunkSizeBytes - 1))

                Array.Copy(bytsAudioFile, lngPosition, bytsAudioChunk, 0, bytsAudioChunk.Length)

                'NOTE: this position is now invalid. but it won't be used again.
                lngPosition = lngPosition + lngAudioChunkSizeBytes
                ' The loop stops after this pass. The pacing sleep at the bottom still runs once
                ' after the last chunk.
                blnLastChunk = True

            End If

            '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

            'let's make a call to get the current active audio file name
            strTaskURL = ""
            'handle real time dictation instance one
            If m_clsRealTimeDictationInstanceOne.InstanceActive And m_clsRealTimeDictationInstanceOne.IsMain Then

                ' If no instance is both active and main, strTaskURL stays empty and
                ' WebRequest.Create throws, which ends file chunking.
                strTaskURL = m_clsRealTimeDictationInstanceOne.RealTimeDictationLocation & "/" & "audio"
                'log
                m_clsMXLogging.UpdateActivityLog(920201, "Instance One Audio Dictation Location URL: " & m_clsRealTimeDictationInstanceOne.RealTimeDictationLocation, 4, 4)

            ElseIf m_clsRealTimeDictationInstanceTwo.InstanceActive And m_clsRealTimeDictationInstanceTwo.IsMain Then
                'handle real time dictation instance two
                strTaskURL = m_clsRealTimeDictationInstanceTwo.RealTimeDictationLocation & "/" & "audio"
                'log
                m_clsMXLogging.UpdateActivityLog(920202, "Instance Two Audio Dictation Location URL: " & m_clsRealTimeDictationInstanceTwo.RealTimeDictationLocation, 4, 4)

            End If


            objHTTPRequest = WebRequest.Create(strTaskURL)

            objHTTPRequest.Method = "POST"

            ' With a bearer token, the header sends the user id and the token joined by a colon.
            ' Otherwise it uses Basic authentication with the Base64 of ASCII "user:password".
            If m_strBearerToken <> "" Then
                objHTTPRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
            Else
                objHTTPRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
            End If

            objHTTPRequest.ContentType = "application/octet-stream"
            ' HttpWebRequest.Timeout is in milliseconds, so the configured seconds are scaled by
            ' iC_MILLISECONDS_PER_SECOND.
            objHTTPRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

            'set the length of the audio chunk
            objHTTPRequest.ContentLength = bytsAudioChunk.Length

            'get a reference to our stream.
            objRequestStream = objHTTPRequest.GetRequestStream

            ' The request stream is closed in Finally, so it is released even if Write throws. The
            ' body is complete before GetResponse is called.
            Try
                'write our data to the request
                objRequestStream.Write(bytsAudioChunk, 0, bytsAudioChunk.Length)
            Finally
                objRequestStream.Close()
            End Try

            'log
            m_clsMXLogging.UpdateActivityLog(920404, "Executing POST for real time dictation audio chunk to nVoq", 3, 4)

            'receive the response from the server
            objHTTPResponse = objHTTPRequest.GetResponse

            'log
            m_clsMXLogging.UpdateActivityLog(920405, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objHTTPResponse.StatusCode), 3, 4)

            'all OK?
            If objHTTPResponse.StatusCode = HttpStatusCode.NoContent Then
                ' Only 204 No Content is logged as a success; other success codes pass without a
                ' log line. Error statuses make GetResponse throw a WebException, which ends the
                ' whole file post.
                m_clsMXLogging.UpdateActivityLog(920406, "Audio chunking post successful", 3, 4)
            End If

            'release the response object resources
            objHTTPResponse.Close()

            'clean up
            objHTTPResponse = Nothing

            'is this the last run
            If blnLastChunk Then

                'end the chunking thread
                Thread.Sleep(1000)

                ' The FinishedChunkingAudio guard means MarkChunkingDone runs at most once per
                ' instance here. Clearing ReadyForChunking lets
                ' RealTimeDictationCheckForPendingInstanceAndWrapUp treat the instance as no
                ' longer taking audio.
                If m_clsRealTimeDictationInstanceOne.InstanceActive And m_clsRealTimeDictationInstanceOne.IsMain Then
                    If m_clsRealTimeDictationInstanceOne.FinishedChunkingAudio = False Then
                        m_clsMXLogging.UpdateActivityLog(920402, "Audio chunking finished for instance one", 3, 4)
                        m_clsRealTimeDictationInstanceOne.FinishedChunkingAudio = True
                        m_clsRealTimeDictationInstanceOne.MarkChunkingDone()
                        m_clsRealTimeDictationInstanceOne.FinishedChunkingAudioClear = True
                        m_clsRealTimeDictationInstanceOne.ReadyForChunking = False
                    End If
                ElseIf m_clsRealTimeDictationInstanceTwo.InstanceActive And m_clsRealTimeDictationInstanceTwo.IsMain Then
                    ' This mirrors the instance-one completion for instance two when it is the
                    ' active main instance.
                    If m_clsRealTimeDictationInstanceTwo.FinishedChunkingAudio = False Then
                        m_clsMXLogging.UpdateActivityLog(920403, "Audio chunking finished for instance two", 3, 4)
                        m_clsRealTimeDictationInstanceTwo.FinishedChunkingAudio = True
                        m_clsRealTimeDictationInstanceTwo.MarkChunkingDone()
                        m_clsRealTimeDictationInstanceTwo.FinishedChunkingAudioClear = True
                        m_clsRealTimeDictationInstanceTwo.ReadyForChunking = False
                    End If
                End If
            End If

            'wait for a bit to not overrun the receiver
            Thread.Sleep(CInt(m_shtAudioSendRate))
        Loop
        'method exit
        m_clsMXLogging.UpdateActivityLog(920248, "Exit", 3, 4)
        ' Reached only after every chunk has been posted; any failure throws instead of returning
        ' False.
        RealTimeDictationChunkAudioFromFile = True
    End Function
#End Region


End Class
