' Receives transcribed text from the fast-dictation component, splits it into segments and
' re-raises RealTimeDictationTranscribedTextReceived once per segment, after optional local
' substitutions and handling of embedded commands. Each event clears m_lstTranscribedTextSegments
' before SegmentTranscribedText fills it, so only the current event's segments are raised. Two
' Static flags carry state from one segment to the next, and across events. A final event sets
' m_blnWebsocketDictationCompleted. The three properties read and write polling settings straight
' to their fields, with no validation.
Partial Public Class clsCommunicationInterface

    ''' <summary>
    ''' Segments are processed in order. Each one goes through the word fix-up, the embedded-command
    ''' match and one of three formatting branches before it is raised. With no segments, a single
    ''' event is raised from the raw input instead.
    ''' </summary>
    Private Sub FastDictationOnTranscribedTextReceived(v_strTranscribedText As String, v_strPreviewText As String, v_blnFinalText As Boolean, v_strDictationID As String, v_shtCharactersToBackSpace As Short) Handles m_clsFastDictation.FastDictationTranscribedTextReceivedInternal

        Dim strSegment As String
        Dim strLastDroppedTextContext As String
        Dim strPreviewText As String
        ' Set when a segment mentions the next or previous field. The segment after it, even one
        ' arriving in a later event, has a leading whole word "know" rewritten to "no".
        Static blnWordExpectedNext As Boolean = False

        Dim TranscribeEventArgs As TranscribedText
        ' Set after a " {{" block or a command that requires a reset, so the next ordinary segment
        ' has its leading spaces removed.
        Static blnLastLiveTextContainedEmbeddedCommand As Boolean = False

        m_clsMXLogging.UpdateActivityLog(921638, "Enter: TranscribedText:=" & v_strTranscribedText, 5, 4)
        m_lstTranscribedTextSegments.Clear()
        If v_strTranscribedText <> "" Then
            ' Text containing "{{" is kept whole as a single segment. Empty text leaves the list
            ' empty, which leads to the fallback after the loop.
            If Not v_strTranscribedText.Contains("{{") Then
                SegmentTranscribedText(v_strTranscribedText)
            Else
                m_lstTranscribedTextSegments.Add(v_strTranscribedText)
            End If
        End If
        For Each strSegment In m_lstTranscribedTextSegments
            m_clsMXLogging.UpdateActivityLog(921710, "SEGMENT:=" & strSegment, 5, 4)
        Next
        strLastDroppedTextContext = ""
        For intIndexS = 0 To m_lstTranscribedTextSegments.Count - 1
            v_strTranscribedText = m_lstTranscribedTextSegments(intIndexS)
            ' The flag is read before it is set further down, so a field-navigation phrase affects
            ' only the following segment, never its own.
            If blnWordExpectedNext Then
                Dim strLeading As String = v_strTranscribedText.TrimStart()
                ' This is a whole-word test: "know," matches, but "knowledge" does not, because
                ' the character at index 4 is a letter.
                If strLeading.ToLower.StartsWith("know") AndAlso (strLeading.Length = 4 OrElse Not Char.IsLetterOrDigit(strLeading(4))) Then
                    ' Only the leading whole word is changed, keeping its initial casing. For
                    ' example, "know thanks" becomes "no thanks".
                    v_strTranscribedText = v_strTranscribedText.Substring(0, v_strTranscribedText.Length - strLeading.Length) & If(Char.IsUpper(strLeading(0)), "No", "no") & strLeading.Substring(4)
                End If
                blnWordExpectedNext = False
            End If
            If v_strTranscribedText.ToLower.Contains("next field") Or v_strTranscribedText.ToLower.Contains("next-field") Or v_strTranscribedText.ToLower.Contains("previous field") Or v_strTranscribedText.ToLower.Contains("previous-field") Then
                blnWordExpectedNext = True
            End If
            m_clsMXLogging.UpdateActivityLog(921709, "Processing Segmented TranscribedText:=" & v_strTranscribedText, 5, 4)
            Dim blnFoundEmbeddedCommand As Boolean = False
            Dim blnEmbeddedCommandSetsLiveTextReset As Boolean = False
            Dim intEmbeddedCommandsIndex As Integer = 0
            Dim args As SubstitutionReturnValues
            Dim strSubstitutedText As String
            For Each strCommand As String In m_strEmbeddedCommands
                ' The match ignores case and the segment's surrounding spaces, but not the
                ' command's own spaces. The running index reads the matching entry of
                ' m_blnEmbeddedCommandsRequiresReset.
                If v_strTranscribedText.ToUpper.Trim = strCommand.ToUpper Then
                    blnFoundEmbeddedCommand = True
                    blnEmbeddedCommandSetsLiveTextReset = m_blnEmbeddedCommandsRequiresReset(intEmbeddedCommandsIndex)
                    Exit For
                End If
                intEmbeddedCommandsIndex += 1
            Next
            If blnLastLiveTextContainedEmbeddedCommand And Not blnFoundEmbeddedCommand Then
                ' Leading spaces are kept when the segment is itself a " {{" block.
                If Not v_strTranscribedText.StartsWith(" {{") Then v_strTranscribedText = v_strTranscribedText.TrimStart(" "c)
                blnLastLiveTextContainedEmbeddedCommand = False
            End If
            TranscribeEventArgs.strDroppedText = v_strTranscribedText
            TranscribeEventArgs.strPreliminaryText = v_strPreviewText
            If TranscribeEventArgs.strDroppedText.StartsWith(" {{") Or blnEmbeddedCommandSetsLiveTextReset Then
                blnLastLiveTextContainedEmbeddedCommand = True
            End If
            ' With local formatting on, plain text goes through ApplySubstitutions, while a
            ' command or " {{" text is handled in the next branch. With it off, the text passes
            ' through unchanged with the incoming backspace count.
            If m_blnPerformLocalFormatting And Not blnFoundEmbeddedCommand AndAlso Not TranscribeEventArgs.strDroppedText.StartsWith(" {{") Then
                args = ApplySubstitutions(TranscribeEventArgs.strDroppedText, v_blnFinalText, False, False)
                strSubstitutedText = args.strText
            ElseIf m_blnPerformLocalFormatting And (blnFoundEmbeddedCommand Or TranscribeEventArgs.strDroppedText.StartsWith(" {{")) Then
                Dim blnStrLastDroppedTextContextReset As Boolean = False
                If m_strLastDroppedTextContext = "" Then
                    blnStrLastDroppedTextContextReset = True
                    m_strLastDroppedTextContext = strLastDroppedTextContext
                End If
                ' Called with empty text and a True last argument. The result is raised below as
                ' its own non-final event, before the command text itself is delivered.
                args = ApplySubstitutions("", v_blnFinalText, False, True)
                strSubstitutedText = TranscribeEventArgs.strDroppedText ' Just deliver any embedded command text...
                ' For example, a context ending " all" followed by "caps on" gives "all caps on".
                ' Four extra backspaces then erase " all" from the context; without the leading
                ' space, three are enough.
                If m_strLastDroppedTextContext.ToLower.EndsWith("all") And strSubstitutedText.Trim.ToLower.StartsWith("caps on") Then
                    strSubstitutedText = Replace(strSubstitutedText, "caps on", "all caps on", 1, 1, CompareMethod.Text)
                    If m_strLastDroppedTextContext.ToLower.EndsWith(" all") Then
                        args.shtCharactersToBackSpace += 4 ' Special case - decrement our text to accommodate the extra letters of "ALL" in the backspace count
                    Else
                        args.shtCharactersToBackSpace += 3
                    End If
                End If
                ' For example, a context ending "all caps" followed by "on" gives "all caps on".
                ' Nine extra backspaces erase " all caps", or eight without the leading space. The
                ' letter check stops words such as "one" from matching.
                If m_strLastDroppedTextContext.ToLower.EndsWith("all caps") And strSubstitutedText.Trim.ToLower.StartsWith("on") AndAlso (strSubstitutedText.Trim.Length = 2 OrElse Not Char.IsLetterOrDigit(strSubstitutedText.Trim.Chars(2))) Then
                    strSubstitutedText = Replace(strSubstitutedText, "on", "all caps on", 1, 1, CompareMethod.Text)
                    If m_strLastDroppedTextContext.ToLower.EndsWith(" all caps") Then
                        args.shtCharactersToBackSpace += 9
                    Else
                        args.shtCharactersToBackSpace += 8
                    End If
                End If
                RaiseEvent RealTimeDictationTranscribedTextReceived(args.strText, "", False, args.shtCharactersToBackSpace, v_strDictationID, False, False)
                System.Threading.Thread.Sleep(100)
                ' The backspace count was already delivered at the event above, so it is zeroed to
                ' stop the command segment's event from erasing text a second time.
                args.shtCharactersToBackSpace = 0
                ' The context is put back to empty only when it was empty on entry.
                If blnStrLastDroppedTextContextReset Then
                    m_strLastDroppedTextContext = ""
                    strLastDroppedTextContext = ""
                End If
            Else
                args = New SubstitutionReturnValues
                args.shtCharactersToBackSpace = v_shtCharactersToBackSpace
                args.strText = TranscribeEventArgs.strDroppedText
                strSubstitutedText = args.strText
            End If
            strPreviewText = ""
            ' A null preview is passed on as an empty string.
            If TranscribeEventArgs.strPreliminaryText Is Nothing Then
                strPreviewText = ""
            Else
                strPreviewText = TranscribeEventArgs.strPreliminaryText
            End If
            ' Only the last segment of a final event is raised as final. Earlier segments in the
            ' same event go out as non-final.
            If v_blnFinalText And intIndexS = m_lstTranscribedTextSegments.Count - 1 Then
                RaiseEvent RealTimeDictationTranscribedTextReceived(strSubstitutedText, strPreviewText, True, args.shtCharactersToBackSpace, v_strDictationID, True, False)
            Else
                RaiseEvent RealTimeDictationTranscribedTextReceived(strSubstitutedText, strPreviewText, False, args.shtCharactersToBackSpace, v_strDictationID, False, False)
            End If
        Next
        If m_lstTranscribedTextSegments.Count = 0 Then
            ' A final event with no segments still runs ApplySubstitutions on the raw input, so
            ' substituted text and a backspace count are delivered.
            If v_blnFinalText Then 'Need to return the final substituted text even if no change in live text Then (Could this be a "spurious"final text Then?)
                Dim args As SubstitutionReturnValues
                args = New SubstitutionReturnValues
                args = ApplySubstitutions(v_strTranscribedText, v_blnFinalText, False, False)
                RaiseEvent RealTimeDictationTranscribedTextReceived(args.strText, v_strPreviewText, v_blnFinalText, args.shtCharactersToBackSpace, v_strDictationID, v_blnFinalText, False)
            Else
                ' A non-final event with no segments raises only the preview, after configurable
                ' substitutions, with empty text and zero backspaces.
                v_strPreviewText = ApplyConfigurableSubs(v_strPreviewText, False)
                RaiseEvent RealTimeDictationTranscribedTextReceived(String.Empty, v_strPreviewText, v_blnFinalText, 0, v_strDictationID, v_blnFinalText, False)
            End If
        End If
        ' Clearing the command flag here stops the next dictation from starting with trimmed
        ' leading spaces.
        If v_blnFinalText Then
            m_blnWebsocketDictationCompleted = True
            blnLastLiveTextContainedEmbeddedCommand = False
        End If
    End Sub

    ''' <summary>
    ''' Stored and returned unchanged, with no range check.
    ''' </summary>
    Public Property FastRealTimeDictationTextPollingWaitIntervalMilliseconds As Integer
        Get
            Return m_intFastRealTimeDictationTextPollingWaitIntervalMilliseconds
        End Get
        Set(ByVal value As Integer)
            m_intFastRealTimeDictationTextPollingWaitIntervalMilliseconds = value
        End Set
    End Property

    ''' <summary>
    ''' The value is a Byte, so it is limited to 0–255, and it is stored unchanged.
    ''' </summary>
    Public Property FastRealTimeTextPollingWindowSize As Byte
        Get
            Return m_bytFastDictationTranscriptPollingWordWindowSize
        End Get
        Set(ByVal value As Byte)
            m_bytFastDictationTranscriptPollingWordWindowSize = value
        End Set
    End Property

    ''' <summary>
    ''' This is also a Byte, limited to 0–255, and it is stored without validation.
    ''' </summary>
    Public Property FastRealTimeTextPollingNoTextChangeThreshold As Byte
        Get
            Return m_bytFastRealTimeTextPollingNoTextChangeThreshold
        End Get
        Set(ByVal value As Byte)
            m_bytFastRealTimeTextPollingNoTextChangeThreshold = value
        End Set
    End Property

End Class
