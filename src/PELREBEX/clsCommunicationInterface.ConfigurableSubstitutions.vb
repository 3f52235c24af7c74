' Rewrites dictated text in two ways. ApplyConfigurableSubs runs the entries returned by
' m_clsSubstitutions.GetSubstitutions in three passes: literal phrase substitutions, longest
' phrase first, then regular expression substitutions, then, only on request, script substitutions
' whose WrittenForm is a small expression over match groups. Each pass works on the output of the
' one before. ProcessLetterEnumerations turns spoken list cues such as "letter next" or a leading
' "a." into A., B., C. items. It reads m_strLastDroppedTextContext to see what text came before,
' and it keeps its place in the alphabet in m_shtLetterEnumerationCounter between calls.
' ResetEnumerationCounter puts that counter and the related enumeration fields back to their
' starting values.
Imports PELREBEX.clsToolbox
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports System.Linq
Imports Microsoft.ClearScript.JavaScript
Imports Microsoft.ClearScript

Partial Public Class clsCommunicationInterface


#Region "Variables"
    'class reference to MXLogging

    'class reference to clsSubstitutions

    'Enumeration counter

#End Region

#Region "Functions"

#Region "Apply configurable substitutions"
    ''' <summary>
    ''' Applies the configured literal, regular expression and script substitutions to the text.
    ''' </summary>

    ''' <param name="v_strSubstitutedText">Text to be processed.</param>
    ''' <param name="v_blnUseRegEx">True to also apply the script substitutions.</param>

    Private Function ApplyConfigurableSubs(ByVal v_strSubstitutedText As String, ByVal v_blnUseRegEx As Boolean) As String

        ' The original text is kept in this variable, but every pass below reads and writes
        ' v_strSubstitutedText.
        Dim strOriginalText As String
        strOriginalText = v_strSubstitutedText

        ' Longest spoken forms go first, so a long phrase is replaced before a shorter phrase
        ' inside it can break it up.
        For Each objSubstitution In (From objSub In m_clsSubstitutions.GetSubstitutions Order By objSub.SpokenForm.Length Descending
                                    Where objSub.Type = "substitution")
            Dim astrWordArray() As String
            Dim strRegExString As String
            ' Runs of spaces give empty entries, which the loop skips. Each kept word is escaped
            ' and followed by exactly one \s, so the words must be separated by a single
            ' whitespace character in the text.
            astrWordArray = objSubstitution.SpokenForm.Split(" "c)
            strRegExString = ""
            For shtArrayPtr As Short = 0 To astrWordArray.Count - 1
                If astrWordArray(shtArrayPtr) <> "" Then
                    strRegExString += Regex.Escape(astrWordArray(shtArrayPtr)) + "\s"
                End If
            Next
            ' The trailing \s is cut off, so SpokenForm must hold at least one non-space word. For
            ' example, "new paragraph" becomes (\n|\r|\f|\s|\b)new\sparagraph(\s|\b). Group 1 is
            ' the leading delimiter and group 2 the trailing one; escaped words add no groups.
            strRegExString = "(\n|\r|\f|\s|\b)" + strRegExString.Substring(0, strRegExString.Length - 2) + "(\s|\b)"
            Dim objRegEx As Regex = New Regex(strRegExString, RegexOptions.IgnoreCase)
            ' The whitespace on either side is part of the match, so a space, or a line break, is
            ' put back around WrittenForm only where the match had one. \b consumes nothing.
            Dim intOffset As Integer = 0
            ' The matches are found once, in the text as it was before this entry. intOffset is
            ' the total length change so far, so m.Index + intOffset still points at the same
            ' occurrence after earlier replacements.
            For Each m As Match In Regex.Matches(v_strSubstitutedText, strRegExString, RegexOptions.IgnoreCase)
                Dim intLengthBefore As Integer = v_strSubstitutedText.Length
                If m.Value.ToString.StartsWith(" ") And m.Value.ToString.EndsWith(" ") Then
                    ' With count 1 and startat set, Replace rewrites only the first match at or
                    ' after this occurrence. Here both sides were spaces, so a space is written on
                    ' each side.
                    v_strSubstitutedText = objRegEx.Replace(v_strSubstitutedText, " " + objSubstitution.WrittenForm + " ", 1, m.Index + intOffset)
                ElseIf m.Value.ToString.EndsWith(" ") Then
                    ' ${1} puts back whatever led the match, such as a line break or nothing at a
                    ' \b boundary, and a space follows.
                    v_strSubstitutedText = objRegEx.Replace(v_strSubstitutedText, "${1}" + objSubstitution.WrittenForm + " ", 1, m.Index + intOffset)
                ElseIf m.Value.ToString.StartsWith(" ") Then
                    ' The leading space is rebuilt, and the trailing delimiter from the original
                    ' match is appended as it was.
                    v_strSubstitutedText = objRegEx.Replace(v_strSubstitutedText, " " + objSubstitution.WrittenForm + m.Groups(2).Value, 1, m.Index + intOffset)
                Else
                    v_strSubstitutedText = objRegEx.Replace(v_strSubstitutedText, "${1}" + objSubstitution.WrittenForm + m.Groups(2).Value, 1, m.Index + intOffset)
                End If
                ' For example, "new paragraph" (15 characters with both spaces) replaced by " NP "
                ' (4 characters) moves every later match 11 characters left.
                intOffset += v_strSubstitutedText.Length - intLengthBefore
                m_clsMXLogging.UpdateActivityLog(920221, "Match found. Applying literal substitution for SpokenForm:=" + objSubstitution.SpokenForm + "  WrittenForm:=" + objSubstitution.WrittenForm, 4)

            Next

        Next
        ' Regex entries are applied in the order GetSubstitutions gives them, with no length
        ' ordering.
        m_clsMXLogging.UpdateActivityLog(920474, "Processing RegEx substitutions", 3)
        Dim strPreviousSub = ""
        For Each objSubstitution In (From objSub In m_clsSubstitutions.GetSubstitutions
                                    Where objSub.Type = "substitution_regex")
            Try
                strPreviousSub = v_strSubstitutedText
                ' SpokenForm is the pattern and WrittenForm is the replacement, so $1-style
                ' references in WrittenForm work. All matches are replaced in one call.
                v_strSubstitutedText = Regex.Replace(v_strSubstitutedText, objSubstitution.SpokenForm, objSubstitution.WrittenForm, RegexOptions.IgnoreCase)
                ' The comparison only decides whether to log a match.
                If v_strSubstitutedText <> strPreviousSub Then
                    m_clsMXLogging.UpdateActivityLog(920471, "Match found. Applying RegEx substitution for SpokenForm:=" + objSubstitution.SpokenForm + "  WrittenForm:=" + objSubstitution.WrittenForm, 4)
                End If
            Catch ex As Exception
                ' A bad pattern fails on its own entry: the text keeps its value from before this
                ' entry, and the loop goes on to the next one.
                m_clsMXLogging.UpdateActivityLog(920472, "RegEx substitution failed. Possibly malformed regular expression: substitution for SpokenForm:=" + objSubstitution.SpokenForm + "  WrittenForm:=" + objSubstitution.WrittenForm, 3)
                m_clsMXLogging.UpdateActivityLog(920473, "Error occurred processing regular expression substitution. " + ex.Message.ToString, 1, ex)
            End Try
        Next
        'Now process RegEx Script substitutions, if we have been asked to
        If v_blnUseRegEx = True Then
            m_clsMXLogging.UpdateActivityLog(920475, "Processing RegEx Script substitutions", 3)
            ' Script entries are only reached when the caller passes v_blnUseRegEx = True.
            For Each objSubstitution In (From objSub In m_clsSubstitutions.GetSubstitutions
                                        Where objSub.Type = "substitution_script")
                Try
                    ' Matches come from the text as it was before this entry was applied. Each
                    ' match builds its own replacement and then replaces only its own occurrence
                    ' of the pattern.
                    Dim objScriptRegEx As Regex = New Regex(objSubstitution.SpokenForm, RegexOptions.IgnoreCase)
                    ' This offset does the same job as intOffset in the literal pass, keeping
                    ' later match positions aligned after earlier ones change the length.
                    Dim intScriptOffset As Integer = 0
                    For Each m As Match In Regex.Matches(v_strSubstitutedText, objSubstitution.SpokenForm, RegexOptions.IgnoreCase)
                        ' The replacement is rebuilt from WrittenForm for every match, because it
                        ' depends on that match's groups.
                        Dim strProcessed As String = objSubstitution.WrittenForm
                        strPreviousSub = v_strSubstitutedText
                        ' Plus signs and the single spaces around them are removed, then quotes,
                        ' so a concatenation such as "Dr. " + match.group(1).toUpperCase()
                        ' collapses to Dr. match.group(1).toUpperCase().
                        strProcessed = strProcessed.Replace(" + ", "").Replace(" +", "").Replace("+ ", "").Replace("+", "")
                        strProcessed = strProcessed.Replace("""", "")
                        ' The two characters \n become a real CRLF line break.
                        strProcessed = strProcessed.Replace("\n", vbCrLf)
                        ' If the processed text contains the word FUNCTION in any case, nothing is
                        ' replaced for this match.
                        If Not strProcessed.ToString.ToUpper.Contains("FUNCTION") Then
                            'substitute any match.group(n) references with the value from the capturing group
                            For shtGroupPtr As Short = 0 To m.Groups.Count - 1
                                ' The toUpperCase and toLowerCase forms must be replaced before
                                ' the bare match.group(n) form; otherwise the bare replacement
                                ' would leave ".toUpperCase()" behind. With group 1 = "smith", the
                                ' example above gives "Dr. SMITH".
                                strProcessed = strProcessed.Replace("match.group(" & shtGroupPtr & ").toUpperCase()", m.Groups(shtGroupPtr).Value.ToUpper)
                                strProcessed = strProcessed.Replace("match.group(" & shtGroupPtr & ").toLowerCase()", m.Groups(shtGroupPtr).Value.ToLower)
                                strProcessed = strProcessed.Replace("match.group(" & shtGroupPtr & ")", m.Groups(shtGroupPtr).Value)
                            Next
                            ' Only the occurrence at this match's adjusted position is replaced,
                            ' and strProcessed is still read as a .NET replacement pattern.
                            v_strSubstitutedText = objScriptRegEx.Replace(v_strSubstitutedText, strProcessed, 1, m.Index + intScriptOffset)
                            intScriptOffset += v_strSubstitutedText.Length - strPreviousSub.Length
                        End If
                        If v_strSubstitutedText <> strPreviousSub Then
                            m_clsMXLogging.UpdateActivityLog(920478, "Match found. Applying RegEx Script substitution for SpokenForm:=" + objSubstitution.SpokenForm + "  WrittenForm:=" + objSubstitution.WrittenForm, 4)
                        End If

                    Next
                Catch ex As Exception
                    ' If an error comes part way through, the replacements already made for this
                    ' entry's earlier matches stay in the text.
                    m_clsMXLogging.UpdateActivityLog(920476, "RegEx Script substitution failed. Possibly malformed regular expression: substitution for SpokenForm:=" + objSubstitution.SpokenForm + "  WrittenForm:=" + objSubstitution.WrittenForm, 3)
                    m_clsMXLogging.UpdateActivityLog(920477, "Error occurred processing regular expression script substitution. " + ex.Message.ToString, 1, ex)
                End Try
            Next
        End If


        ' The result has been through the literal and regex passes, and through the script pass
        ' too when it was requested.
        Return v_strSubstitutedText

    End Function

#End Region

#Region "Reset Enumeration counter"
    ''' <summary>
    ''' Resets the enumeration counter.
    ''' </summary>
    Public Function ResetEnumerationCounter() As Boolean
        Try
            ' m_shtLetterEnumerationCounter indexes the alphabet in ProcessLetterEnumerations, so
            ' 0 means the next "letter next" produces "A.".
            m_shtEnumerationCounter = 0
            m_shtLetterEnumerationCounter = 0
            ' The current cassette alpha is set to -1, not 0 like the other fields.
            m_shtCurrentCassetteAlpha = -1
            m_shtCurrentCassetteNumber = 0
            m_clsMXLogging.UpdateActivityLog(921057, "Enumeration counter reset by caller.", 3)
            ' True means every field was reset; False is returned only if an exception occurred.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

#Region "Enumerate letters"

    ''' <summary>
    ''' Enumerates Letters in a string.
    ''' </summary>
    ''' <param name="v_strTranscribedText">Text to be processed</param>
    Private Function ProcessLetterEnumerations(ByVal v_strTranscribedText As String) As EnumerationReturnValues
        Try
            m_clsMXLogging.UpdateActivityLog(921583, "Enter", 3)
            ' These capitals are indexed by m_shtLetterEnumerationCounter, from 0 for A to 25 for
            ' Z.
            Dim astrAlphabet() As String = {"A", "B", "C", "D", "E", "F", "G", "H", "I", "J", "K", "L", "M", "N", "O", "P", "Q", "R", "S", "T", "U", "V", "W", "X", "Y", "Z"}
            ' (?-i:A) keeps "A." case-sensitive even though the match runs with IgnoreCase, while
            ' "letter next" matches in any case.
            Dim strMatchLetterNextString As String = "(\n|\s|\b)((?-i:A)\.|letter next)"
            ' This matches a capital letter, a period and two whitespace characters followed by a
            ' letter. Group 3 holds the letter whose case is raised. The pattern is used without
            ' IgnoreCase.
            Dim strMatchAllLettersString As String = "(\n|\s|\b)([A-Z]\.\s)(\s[a-zA-Z])"
            ' This becomes the returned count of trailing context characters that the returned
            ' text rewrites: 2 for " a", 1 for "A", 6 for "letter" and 7 for "letter ".
            Dim shtNumberOfCharactersToBackspace As Short = 0
            If v_strTranscribedText.StartsWith("a.") Then
                ' Only the leading "a." is capitalized.
                v_strTranscribedText = "A." + v_strTranscribedText.Substring(2)
            End If
            ' A context ending in " a" or "A" followed by spoken "period" is read as the list item
            ' "A.". The first "period" is replaced in any case.
            If (m_strLastDroppedTextContext.EndsWith(" a") Or m_strLastDroppedTextContext.EndsWith("A")) And v_strTranscribedText.Trim.ToLower.StartsWith("period") Then
                v_strTranscribedText = Replace(v_strTranscribedText, "period", "A.", 1, 1, CompareMethod.Text)
                If m_strLastDroppedTextContext.EndsWith(" a") Then
                    shtNumberOfCharactersToBackspace = 2
                Else
                    shtNumberOfCharactersToBackspace = 1
                End If
                v_strTranscribedText = v_strTranscribedText.TrimStart(" "c)
                ' This capitalizes the first character after "A. ", for example "period see" gives
                ' "A. See". Text with nothing after "A. " is left as it is.
                If v_strTranscribedText.Length > 3 Then
                    v_strTranscribedText = v_strTranscribedText.Substring(0, 3) + CStr(Char.ToUpper(v_strTranscribedText(3))) + v_strTranscribedText.Substring(4)
                End If
                ' The counter is set to 1 so that the next "letter next" gives "B.".
                m_shtLetterEnumerationCounter = 1
            End If
            ' This case applies only when there is no prior context, and the "a period" check is
            ' case-sensitive.
            If m_strLastDroppedTextContext = "" And v_strTranscribedText.StartsWith("a period") Then
                v_strTranscribedText = Replace(v_strTranscribedText, "a period", "A.", 1, 1, CompareMethod.Binary)
                If v_strTranscribedText.Length > 3 Then
                    v_strTranscribedText = v_strTranscribedText.Substring(0, 3) + CStr(Char.ToUpper(v_strTranscribedText(3))) + v_strTranscribedText.Substring(4)
                End If
                m_shtLetterEnumerationCounter = 1
            End If
            Dim strTextToProcess As String
            strTextToProcess = v_strTranscribedText
            ' Each of these context endings means an "A." item has just been started, so the next
            ' letter must be B.
            If (m_strLastDroppedTextContext.EndsWith(vbLf + "a") And v_strTranscribedText.StartsWith(". ")) Or (m_strLastDroppedTextContext.EndsWith("A") And v_strTranscribedText.StartsWith(". ")) Or (m_strLastDroppedTextContext.EndsWith("A.") And v_strTranscribedText.StartsWith(" ")) Or m_strLastDroppedTextContext.EndsWith("A. ") Or m_strLastDroppedTextContext.EndsWith("A.  ") Then
                m_shtLetterEnumerationCounter = 1
            End If
            ' When "letter" ended the context and "next" begins this text, "letter" is put back in
            ' front so the pattern can see "letter next" in one piece. For example, " next item"
            ' becomes "letter next item".
            If m_strLastDroppedTextContext.ToLower.EndsWith("letter") And strTextToProcess.Trim.ToLower.StartsWith("next") Then
                If strTextToProcess.StartsWith(" ") Then
                    strTextToProcess = strTextToProcess.Insert(0, "letter")
                Else
                    strTextToProcess = strTextToProcess.Insert(0, "letter ")
                End If
                shtNumberOfCharactersToBackspace = 6
            ElseIf m_strLastDroppedTextContext.ToLower.EndsWith("letter ") And strTextToProcess.Trim.ToLower.StartsWith("next") Then
                If strTextToProcess.StartsWith(" ") Then
                    strTextToProcess = strTextToProcess.Insert(0, "letter")
                Else
                    strTextToProcess = strTextToProcess.Insert(0, "letter ")
                End If
                shtNumberOfCharactersToBackspace = 7
            End If
            ' Matches are taken from the text before any replacement. Each replacement changes the
            ' first remaining copy of the matched text, which is the current one because earlier
            ' ones are already rewritten.
            For Each m As Match In Regex.Matches(strTextToProcess + " ", strMatchLetterNextString, RegexOptions.IgnoreCase)
                Dim strMatch As String = m.Value.ToString
                ' A typed "A." restarts the list at B instead of consuming a letter.
                If strMatch = " A." Or strMatch = "A." Or strMatch = vbLf + "A." Then
                    m_shtLetterEnumerationCounter = 1
                Else
                    ' With the counter at 1, "letter next apples" becomes a line break followed by
                    ' "B. apples", and the counter moves to 2.
                    strMatch = strMatch.Replace("letter next", vbLf + astrAlphabet(m_shtLetterEnumerationCounter) + ". ")
                    strMatch = strMatch.Replace("Letter next", vbLf + astrAlphabet(m_shtLetterEnumerationCounter) + ". ")
                    strTextToProcess = Replace(strTextToProcess, m.Value.ToString, strMatch, 1, 1, CompareMethod.Binary)
                    m_shtLetterEnumerationCounter += 1
                    ' After Z (index 25) the counter wraps back to A (index 0).
                    If m_shtLetterEnumerationCounter > 25 Then
                        m_shtLetterEnumerationCounter = 0
                    End If
                End If
            Next
            'Capitalize the text that follows a lettered item, e.g. A. <lower case text>
            For Each m As Match In Regex.Matches(strTextToProcess + " ", strMatchAllLettersString)
                Dim strMatch As String = m.Value.ToString
                If m.Groups.Count > 2 Then
                    If m.Groups(3).ToString <> "" Then
                        ' The final character of the match is upper-cased, so "B.  apples" becomes
                        ' "B.  Apples".
                        strMatch = strMatch.Replace(strMatch.Substring(strMatch.Length - 1), strMatch.Substring(strMatch.Length - 1).ToUpper)
                    End If
                End If
                strTextToProcess = Replace(strTextToProcess, m.Value.ToString, strMatch, 1, 1, CompareMethod.Binary)
            Next
            'capitalize the text if the previous text ended with a lettered item on a new line
            For shtLeptr As Short = 0 To 25
                ' Only the first matching letter is handled, and empty text is left alone.
                If m_strLastDroppedTextContext.EndsWith(vbLf + astrAlphabet(shtLeptr) + ". ") Then
                    If Not String.IsNullOrEmpty(strTextToProcess) Then
                        If strTextToProcess.StartsWith(" ") Then
                            strTextToProcess = CStr(Char.ToUpper(strTextToProcess.Chars(1))) + strTextToProcess.Substring(2)
                        Else
                            strTextToProcess = CStr(Char.ToUpper(strTextToProcess.Chars(0))) + strTextToProcess.Substring(1)
                        End If
                        Exit For
                    End If
                End If
            Next
            'ensure two spaces after A. B. C.
            For shtLptr As Short = 0 To astrAlphabet.Count - 1
                ' This runs for any capital letter followed by ". ", not only list items. Three
                ' spaces made from an existing double space are collapsed back to two, so "B.  x"
                ' stays "B.  x".
                strTextToProcess = strTextToProcess.Replace(astrAlphabet(shtLptr) + ". ", astrAlphabet(shtLptr) + ".  ")
                strTextToProcess = strTextToProcess.Replace(".   ", ".  ")
            Next
            'handle spacing for lettering on new line
            If m_strLastDroppedTextContext = "A." Or m_strLastDroppedTextContext.EndsWith(vbLf + "A.") Or m_strLastDroppedTextContext.EndsWith(" A.") Then
                strTextToProcess = strTextToProcess.Insert(0, " ")
            End If
            ' When the context already ends in "A. ", at most one leading space is added.
            If m_strLastDroppedTextContext = "A. " Or m_strLastDroppedTextContext.EndsWith(vbLf + "A. ") Or m_strLastDroppedTextContext.EndsWith(" A. ") Then
                If Not strTextToProcess.StartsWith(" ") Then
                    strTextToProcess = strTextToProcess.Insert(0, " ")
                End If
            End If
            ' When the new text starts with "." right after a bare A or a, a space is inserted
            ' after the period, so ". see" becomes ".  see".
            If v_strTranscribedText.StartsWith(".") And (m_strLastDroppedTextContext = "A" Or m_strLastDroppedTextContext.EndsWith(vbLf + "A") Or m_strLastDroppedTextContext.EndsWith(" A") Or m_strLastDroppedTextContext = "a" Or m_strLastDroppedTextContext.EndsWith(vbLf + "a") Or m_strLastDroppedTextContext.EndsWith(" a")) Then
                strTextToProcess = strTextToProcess.Insert(1, " ")
            End If
            'failsafe repair of letters
            For shtLeptr As Short = 0 To astrAlphabet.Count - 1
                ' Text that follows a lettered item with two spaces always starts with a capital.
                ' Empty text throws here and ends in the catch block.
                If m_strLastDroppedTextContext.EndsWith(astrAlphabet(shtLeptr) + ".  ") Then
                    strTextToProcess = strTextToProcess.Substring(0, 1).ToUpper + strTextToProcess.Substring(1, strTextToProcess.Length - 1)
                End If
            Next

            'compose the return
            Dim objReturnValue As New clsCommunicationInterface.EnumerationReturnValues
            ' strText holds the rewritten text, and shtCharactersToBackSpace holds how much of the
            ' context it replaces.
            objReturnValue.strText = strTextToProcess
            objReturnValue.shtCharactersToBackSpace = shtNumberOfCharactersToBackspace
            m_clsMXLogging.UpdateActivityLog(921584, "Exit", 3)
            Return objReturnValue
        Catch ex As Exception
            ' On any error the call is logged, and a new EnumerationReturnValues is returned with
            ' its fields at their default values.
            m_clsMXLogging.UpdateActivityLog(921585, "Error occurred processing letter enumerations. " + ex.Message.ToString, 1, ex)
            m_clsMXLogging.UpdateActivityLog(921586, "Exit", 3)
            Return New EnumerationReturnValues
        End Try
    End Function
#End Region

#End Region

End Class
