' Turns the cumulative transcript that a dictation server returns on each poll into increments,
' and starts a real-time dictation session. FastRealTimeDictationPullIncrementalTranscript
' compares each new transcript with the text already dropped, using the last dropped words as
' regex anchors to find where new text begins. It returns either newly dropped text or preliminary
' trailing words. Its state lives in shared fields: the concatenated dropped text, the array of
' last dropped words and a no-change poll counter. The dropped-text field must hold a string,
' empty before the first drop. StartRealTimeDictationThreaded resets shutdown flags, prepares two
' dictation instances and then starts the chunking, polling and state-update threads.
Imports System.Threading
Imports MXLOGGING
Imports System.Text.RegularExpressions


Partial Public Class clsCommunicationInterface
    'Private Property m_clsRealTimeDictationInstanceOne As clsRealTimeDictation
    'Private Property m_clsRealTimeDictationInstanceTwo As clsRealTimeDictation

    Private Function FastRealTimeDictationPullIncrementalTranscript(ByVal v_strTranscribedText As String, ByVal v_blnFinalText As Boolean) As TranscribedText
        ' Each call gets the server's full transcript so far, not a delta. The method decides
        ' whether to commit ("drop") new words or only report them as preliminary text. The
        ' returned structure carries the dropped text in strDroppedText and the tentative words in
        ' strPreliminaryText.
        Dim strAppendedText As String = ""
        Dim udtTranscribedText As New TranscribedText
        Dim blnFinalText As Boolean = Nothing
        Dim blnMustDropText As Boolean = Nothing
        ' Stays -1 until a regex match is found. The search loop compares with a strict
        ' greater-than, so a match at index 0 still counts.
        Dim intActiveTextIndex As Integer = -1
        ' This is the number of new words since the last drop. It can be negative if the server's
        ' text has fewer words than were dropped, and then only the preliminary path below runs.
        Dim bytIncomingTextWordCount As Int16 = 0
        Try
            Dim strIncomingWords As String()
            Dim strLastWordsDroppedPartitions As String()
            m_clsMXLogging.UpdateActivityLog(920792, "DEBUG - Text received from nVoq server:=" & v_strTranscribedText, LoggingLevel.Debug, clsLogging.MODULE.NQCOMM)
            ' This counts polls since the last drop. Once it passes the threshold, any pending
            ' words are forced out even if the window is not full.
            m_bytFastRealTimeTextPollingNoTextChangeCurrent += 1
            blnFinalText = v_blnFinalText
            If m_bytFastRealTimeTextPollingNoTextChangeCurrent > m_bytFastRealTimeTextPollingNoTextChangeThreshold Or blnFinalText Then
                blnMustDropText = True
                m_clsMXLogging.UpdateActivityLog(920190, "Must drop remaining text. Polling Finished:=" & CStr(blnFinalText), LoggingLevel.Warning, clsLogging.MODULE.NQCOMM)
            End If
            ' Splitting on a single space means repeated spaces produce empty entries that still
            ' count as words.
            strIncomingWords = v_strTranscribedText.Split(" ")
            strLastWordsDroppedPartitions = m_strFastDictationTextFromServerDuringLastDrop.Split(" ")
            ' Splitting an empty string gives one empty element. That case means nothing has been
            ' dropped yet, so every incoming word is new.
            If strLastWordsDroppedPartitions.Count = 1 AndAlso strLastWordsDroppedPartitions(0) = "" Then
                bytIncomingTextWordCount = strIncomingWords.Count
            Else
                bytIncomingTextWordCount = strIncomingWords.Count - strLastWordsDroppedPartitions.Count
            End If
            m_clsMXLogging.UpdateActivityLog(920219, "Available Words To Process:=" & CStr(bytIncomingTextWordCount), LoggingLevel.Warning, clsLogging.MODULE.NQCOMM)
            ' In VB, And binds tighter than Or. The test reads (must drop and at least one new
            ' word) or (new words reach the window size).
            If blnMustDropText And bytIncomingTextWordCount > 0 Or bytIncomingTextWordCount >= m_bytFastDictationTranscriptPollingWordWindowSize Then
                ' A drop restarts the no-change count, so a forced drop needs a fresh run of polls
                ' past the threshold.
                m_bytFastRealTimeTextPollingNoTextChangeCurrent = 0
                If m_strFastDictationTextFromServerDuringLastDrop = "" Then
                    ' First drop: the whole transcript is committed. Its words become the anchors
                    ' for the next call. For example, "the patient is" with a window of 3 stores
                    ' ["the","patient","is"] and drops all three words.
                    ReDim m_strFastDictationLastWordsDropped(bytIncomingTextWordCount - 1)
                    strAppendedText = v_strTranscribedText
                    For i As Int16 = 0 To bytIncomingTextWordCount - 1
                        m_strFastDictationLastWordsDropped(i) = strIncomingWords(strIncomingWords.Count - (bytIncomingTextWordCount - i))
                    Next
                    m_strFastDictationTextFromServerDuringLastDrop = strAppendedText
                    m_clsMXLogging.UpdateActivityLog(920270, "First text received meeting window size, dropping text", LoggingLevel.Warning, clsLogging.MODULE.NQCOMM)
                    m_clsMXLogging.UpdateActivityLog(920793, "DEBUG - First Text Dropped:=" & strAppendedText, LoggingLevel.Debug, clsLogging.MODULE.NQCOMM)
                Else
                    ' The anchor size is the smaller of the stored word count and the configured
                    ' window. Patterns exist only for sizes 1 to 4.
                    Dim bytCurrentWindowSize As Int16 = 0
                    If m_strFastDictationLastWordsDropped.Count < m_bytFastDictationTranscriptPollingWordWindowSize Then
                        bytCurrentWindowSize = m_strFastDictationLastWordsDropped.Count
                    Else
                        bytCurrentWindowSize = m_bytFastDictationTranscriptPollingWordWindowSize
                    End If
                    m_clsMXLogging.UpdateActivityLog(920271, "Word count for regex matching:=" & CStr(bytCurrentWindowSize), LoggingLevel.Warning, clsLogging.MODULE.NQCOMM)
                    ' For a window of k words, 2^k patterns are built. They run from all anchors
                    ' literal, through every mix of literal words and \w+ wildcards, to all
                    ' wildcards. Earlier entries are tried first, so exact anchor matches win over
                    ' looser ones.
                    Dim strRegExPatterns(0) As String
                    If bytCurrentWindowSize = 1 Then
                        ReDim strRegExPatterns(1)
                        strRegExPatterns(0) = "((" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 1)) & ")\b)"
                        strRegExPatterns(1) = "((\w+)\b)"
                    ElseIf bytCurrentWindowSize = 2 Then
                        ReDim strRegExPatterns(3)
                        strRegExPatterns(0) = "((" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 2)) & ")\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 1)) & ")\b)"
                        strRegExPatterns(1) = "((" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 2)) & ")\s+(\w+)\b)"
                        strRegExPatterns(2) = "((\w+)\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 1)) & ")\b)"
                        strRegExPatterns(3) = "((\w+)\s+(\w+)\b)"
                    ElseIf bytCurrentWindowSize = 3 Then
                        ReDim strRegExPatterns(7)
                        strRegExPatterns(0) = "((" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 3)) & ")\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 2)) & ")\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 1)) & ")\b)"
                        strRegExPatterns(1) = "((" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 3)) & ")\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 2)) & ")\s+(\w+)\b)"
                        strRegExPatterns(2) = "((" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 3)) & ")\s+(\w+)\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 1)) & ")\b)"
                        strRegExPatterns(3) = "((\w+)\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 2)) & ")\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 1)) & ")\b)"
                        strRegExPatterns(4) = "((\w+)\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 2)) & ")\s+(\w+)\b)"
                        strRegExPatterns(5) = "((" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 3)) & ")\s+(\w+)\s+(\w+)\b)"
                        strRegExPatterns(6) = "((\w+)\s+(\w+)\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 1)) & ")\b)"
                        strRegExPatterns(7) = "((\w+)\s+(\w+)\s+(\w+)\b)"
                    ElseIf bytCurrentWindowSize = 4 Then
                        ReDim strRegExPatterns(15)
                        strRegExPatterns(0) = "((" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 4)) & ")\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 3)) & ")\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 2)) & ")\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 1)) & ")\b)"
                        strRegExPatterns(1) = "((" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 4)) & ")\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 3)) & ")\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 2)) & ")\s+(\w+)\b)"
                        strRegExPatterns(2) = "((" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 4)) & ")\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 3)) & ")\s+(\w+)\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 1)) & ")\b)"
                        strRegExPatterns(3) = "((" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 4)) & ")\s+(\w+)\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 2)) & ")\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 1)) & ")\b)"
                        strRegExPatterns(4) = "((\w+)\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 3)) & ")\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 2)) & ")\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 1)) & ")\b)"
                        strRegExPatterns(5) = "((\w+)\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 3)) & ")\s+(\w+)\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 1)) & ")\b)"
                        strRegExPatterns(6) = "((" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 4)) & ")\s+(\w+)\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 2)) & ")\s+(\w+)\b)"
                        strRegExPatterns(7) = "((\w+)\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 3)) & ")\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 2)) & ")\s+(\w+)\b)"
                        strRegExPatterns(8) = "((" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 4)) & ")\s+(\w+)\s+(\w+)\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 1)) & ")\b)"
                        strRegExPatterns(9) = "((" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 4)) & ")\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 3)) & ")\s+(\w+)\s+(\w+)\b)"
                        strRegExPatterns(10) = "((\w+)\s+(\w+)\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 2)) & ")\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 1)) & ")\b)"
                        strRegExPatterns(11) = "((\w+)\s+(\w+)\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 2)) & ")\s+(\w+)\b)"
                        strRegExPatterns(12) = "((\w+)\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 3)) & ")\s+(\w+)\s+(\w+)\b)"
                        strRegExPatterns(13) = "((" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 4)) & ")\s+(\w+)\s+(\w+)\s+(\w+)\b)"
                        strRegExPatterns(14) = "((\w+)\s+(\w+)\s+(\w+)\s+(" & Regex.Escape(m_strFastDictationLastWordsDropped(m_strFastDictationLastWordsDropped.Count - 1)) & ")\b)"
                        strRegExPatterns(15) = "((\w+)\s+(\w+)\s+(\w+)\s+(\w+)\b)"
                    End If
                    Dim bytMatchLength As Integer = 0
                    Dim strLongestMatch As String = ""
                    Dim strLongestPattern As String = ""
                    ' Patterns are tried in order, and the first one with any match ends the
                    ' search. Among that pattern's matches, the one at the highest index is kept,
                    ' because Matches returns them left to right. This anchors on the latest
                    ' occurrence of the last dropped words.
                    For i As Int16 = 0 To strRegExPatterns.Count - 1
                        For Each objMatch As Match In Regex.Matches(v_strTranscribedText, strRegExPatterns(i), RegexOptions.IgnoreCase)
                            If objMatch.Index > intActiveTextIndex Then
                                intActiveTextIndex = objMatch.Index
                                bytMatchLength = objMatch.Length
                                strLongestMatch = objMatch.Value
                                strLongestPattern = strRegExPatterns(i)
                            End If
                        Next
                        ' Stopping here keeps a looser pattern from replacing the match found by a
                        ' more specific one.
                        If intActiveTextIndex > -1 Then
                            m_clsMXLogging.UpdateActivityLog(920272, "RegEx match found using pattern:=" & strRegExPatterns(i), LoggingLevel.Warning, clsLogging.MODULE.NQCOMM)
                            Exit For
                        End If
                    Next
                    ' New text exists only if a match was found and does not run to the end of the
                    ' transcript. Example: dropped "the patient is", incoming "the patient is
                    ' doing well today". Pattern 0 matches at 0 with length 14, so the remainder
                    ' is " doing well today".
                    If intActiveTextIndex > -1 And intActiveTextIndex + bytMatchLength <> v_strTranscribedText.Length Then
                        Dim strUniqueMatchedText As String
                        strUniqueMatchedText = v_strTranscribedText.Substring(intActiveTextIndex + bytMatchLength)
                        ' A space is added only when the dropped text does not already end with
                        ' one and the remainder starts with an ASCII letter (A-Z or a-z). A
                        ' remainder that starts with whitespace or punctuation is appended
                        ' unchanged.
                        If Not m_strFastDictationTextFromServerDuringLastDrop.EndsWith(" ") Then
                            If Asc(strUniqueMatchedText.Substring(0, 1)) >= 65 And Asc(strUniqueMatchedText.Substring(0, 1)) <= 90 Or Asc(strUniqueMatchedText.Substring(0, 1)) >= 97 And Asc(strUniqueMatchedText.Substring(0, 1)) <= 122 Then
                                strAppendedText = " " & strUniqueMatchedText
                            Else
                                strAppendedText = strUniqueMatchedText
                            End If
                        Else
                            strAppendedText = strUniqueMatchedText
                        End If
                        ' If the dropped text ends with one of : ; . ? ! , and the new text starts
                        ' with one of them too, the first character of the new text is removed.
                        ' For example, "Hello," followed by ", world" becomes "Hello, world".
                        If (m_strFastDictationTextFromServerDuringLastDrop.EndsWith(":") Or m_strFastDictationTextFromServerDuringLastDrop.EndsWith(";") Or m_strFastDictationTextFromServerDuringLastDrop.EndsWith(".") Or m_strFastDictationTextFromServerDuringLastDrop.EndsWith("?") Or m_strFastDictationTextFromServerDuringLastDrop.EndsWith("!") Or m_strFastDictationTextFromServerDuringLastDrop.EndsWith(",")) And (strAppendedText.StartsWith(":") Or strAppendedText.StartsWith(";") Or strAppendedText.StartsWith(".") Or strAppendedText.StartsWith("?") Or strAppendedText.StartsWith("!") Or strAppendedText.StartsWith(",")) Then
                            strAppendedText = strAppendedText.Substring(1)
                        End If
                        ' The new words replace the anchor array for the next call. If the
                        ' appended text is empty after trimming, the anchors and the dropped text
                        ' are left unchanged.
                        Dim strLastWordsDropped As String() = strAppendedText.Trim.Split(" ")
                        If strLastWordsDropped.Length = 1 AndAlso strLastWordsDropped(0) = "" Then
                        Else
                            ReDim m_strFastDictationLastWordsDropped(strLastWordsDropped.Count - 1)
                            Array.Copy(strLastWordsDropped, 0, m_strFastDictationLastWordsDropped, 0, strLastWordsDropped.Length)
                            m_strFastDictationTextFromServerDuringLastDrop = m_strFastDictationTextFromServerDuringLastDrop & strAppendedText
                        End If
                        m_clsMXLogging.UpdateActivityLog(920794, "DEBUG - Continued Text Dropped:=" & strAppendedText, LoggingLevel.Debug, clsLogging.MODULE.NQCOMM)
                    Else
                        ' No match, or the match reaches the end of the text, means nothing new is
                        ' committed. The anchors are reset to every word of the current
                        ' transcript, but the dropped text itself is not changed.
                        udtTranscribedText.strDroppedText = ""
                        Dim strLastWordsDropped As String() = v_strTranscribedText.Trim.Split(" ")
                        ReDim m_strFastDictationLastWordsDropped(strLastWordsDropped.Count - 1)
                        Array.Copy(strLastWordsDropped, 0, m_strFastDictationLastWordsDropped, 0, strLastWordsDropped.Length)
                        m_clsMXLogging.UpdateActivityLog(920273, "RegEx match not found, setting last words dropped to last window size", LoggingLevel.Warning, clsLogging.MODULE.NQCOMM)
                    End If
                End If
            Else
                m_clsMXLogging.UpdateActivityLog(920284, "Window size not met, building preliminary text", LoggingLevel.Warning, clsLogging.MODULE.NQCOMM)
                Try
                    ' The new words are the incoming count minus the dropped count. One is added
                    ' back when nothing has been dropped, because the empty split counted one
                    ' element. Example: dropped "the patient is" (3) and incoming "the patient is
                    ' doing" (4) gives 1 word starting at index 3, so the preliminary text is
                    ' "doing ".
                    Dim bytAppendedLengthCalc As Int16 = strIncomingWords.Count - strLastWordsDroppedPartitions.Count
                    If strLastWordsDroppedPartitions.Count = 1 AndAlso strLastWordsDroppedPartitions(0) = "" Then
                        bytAppendedLengthCalc += 1
                    End If
                    Dim bytStartingReplaceWordIndex As Int16 = strIncomingWords.Count - bytAppendedLengthCalc
                    ' Each preliminary word is followed by a space. A negative count skips the
                    ' loop and leaves the preliminary text empty.
                    For i As Int16 = 0 To bytAppendedLengthCalc - 1
                        udtTranscribedText.strPreliminaryText = udtTranscribedText.strPreliminaryText & strIncomingWords(bytStartingReplaceWordIndex + i) & " "
                    Next
                Catch ex As Exception
                    ' A failure here clears only the preliminary text. The drop state above is not
                    ' affected.
                    udtTranscribedText.strPreliminaryText = ""
                    m_clsMXLogging.UpdateActivityLog(920283, "Error occurred while processing preliminary text. " & ex.Message.ToString, LoggingLevel.Exception, ex, clsLogging.MODULE.NQCOMM)
                End Try
            End If
            ' The completion flag follows the final-text input, including on calls where nothing
            ' was dropped.
            m_blnFastRealTimeDictationTranscriptionCompleted = blnFinalText
            ' This holds the full transcript on a first drop and only the new remainder on later
            ' drops. It is empty when nothing was dropped.
            udtTranscribedText.strDroppedText = strAppendedText
        Catch ex As Exception
            'do nothing
        End Try
        ' If an exception reaches the outer Catch, the structure is returned as far as it was
        ' filled, without logging.
        Return udtTranscribedText
    End Function
    ''' <summary>
    ''' Returns True once all three worker threads are started. It returns False if an account issue
    ''' was already flagged or any step throws.
    ''' </summary>
    Private Function StartRealTimeDictationThreaded() As Boolean
        Try
            m_clsMXLogging.UpdateActivityLog(920191, "Enter", LoggingLevel.Verbose, clsLogging.MODULE.NQCOMM)
            ' Nothing is reset or started in this case, so the state of any earlier session is
            ' left as it was.
            If m_blnAccountIssueDetected = True Then
                Return False
            End If
            Dim blnFastRealTimeDictationEnabled As Boolean = False
            blnFastRealTimeDictationEnabled = True
            ' Only the context and position fields are reset here. The fast-drop fields used by
            ' the transcript method above keep their values.
            m_strLastDroppedTextContext = ""
            m_lngRealTimeDictationLastTextPosition = 0
            m_clsMXLogging.UpdateActivityLog(920392, "Reseting flags", LoggingLevel.Verbose, clsLogging.MODULE.NQCOMM)
            'reset flags just in case they are left set by a previous session
            m_blnShutDownRealTimeDictationChunkingThread = False
            m_blnShutDownRealTimeDictationTextPollingThread = False
            m_blnShutDownRealTimeDictationStateUpdateThread = False
            m_clsMXLogging.UpdateActivityLog(920393, "Setting instance one state variables", LoggingLevel.Verbose, clsLogging.MODULE.NQCOMM)
            ' The job is created on instance one before its state flags are set. Instance one then
            ' becomes the main, active instance that is ready for audio chunking.
            m_clsRealTimeDictationInstanceOne.CreateJob(m_strTopic, m_strJobID, m_strUserID, m_strPassword, m_strDictationDemographics, blnFastRealTimeDictationEnabled, m_strBearerToken)
            m_clsRealTimeDictationInstanceOne.FinishedChunkingAudio = False
            m_clsRealTimeDictationInstanceOne.FinishedPollingText = False
            m_clsRealTimeDictationInstanceOne.FinishedChunkingAudioClear = False
            m_clsRealTimeDictationInstanceOne.IsMain = True
            m_clsRealTimeDictationInstanceOne.InstanceActive = True
            m_clsRealTimeDictationInstanceOne.ReadyForChunking = True

            m_clsMXLogging.UpdateActivityLog(920394, "Setting instance two state variables", LoggingLevel.Verbose, clsLogging.MODULE.NQCOMM)
            ' Instance two gets cleared completion flags but stays inactive and not ready. It is
            ' prepared as a non-main standby, and no job is created for it here.
            m_clsRealTimeDictationInstanceTwo.FinishedChunkingAudio = False
            m_clsRealTimeDictationInstanceTwo.FinishedPollingText = False
            m_clsRealTimeDictationInstanceTwo.FinishedChunkingAudioClear = False
            m_clsRealTimeDictationInstanceTwo.IsMain = False
            m_clsRealTimeDictationInstanceTwo.InstanceActive = False
            m_clsRealTimeDictationInstanceTwo.ReadyForChunking = False
            m_clsMXLogging.UpdateActivityLog(920195, "Chunking Thread Starting", LoggingLevel.Verbose, clsLogging.MODULE.NQCOMM)
            ' Both instances are fully configured before any thread starts, so the threads see
            ' consistent state from their first pass.
            m_thrRealTimeDictationChunkingThread = New Thread(AddressOf RealTimeDictationAudioChunkingAndPostingThreaded)
            m_thrRealTimeDictationChunkingThread.Start()
            m_clsMXLogging.UpdateActivityLog(920196, "Text Polling Thread Starting", LoggingLevel.Verbose, clsLogging.MODULE.NQCOMM)
            m_thrRealTimeDictationTextPollingThread = New Thread(AddressOf RealTimeDictationTextPollingThreaded)
            m_thrRealTimeDictationTextPollingThread.Start()
            m_clsMXLogging.UpdateActivityLog(920197, "State Update Thread Starting", LoggingLevel.Verbose, clsLogging.MODULE.NQCOMM)
            ' The state-update thread runs through a lambda, while the other two threads are given
            ' the method address directly.
            m_thrRealTimeDictationStateUpdateThread = New Thread(Sub() RealTimeDictationStateUpdateThreaded())
            m_thrRealTimeDictationStateUpdateThread.Start()
            m_clsMXLogging.UpdateActivityLog(920192, "Exit", LoggingLevel.Verbose, clsLogging.MODULE.NQCOMM)
            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920193, "Error occurred while starting real time dictation threads. " & ex.Message.ToString, LoggingLevel.Exception, ex, clsLogging.MODULE.NQCOMM)
            ' Before returning False, the failure is reported to listeners through the error
            ' event.
            RaiseEvent RealTimeDictationOnError(False, ex, False)
            m_clsMXLogging.UpdateActivityLog(920194, "Exit", LoggingLevel.Verbose, clsLogging.MODULE.NQCOMM)
            Return False
        End Try
    End Function
End Class
