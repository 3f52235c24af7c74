' Turns one piece of dictated text into the text to insert, plus a count of already-inserted
' characters to backspace over. It runs user-defined VBScript formatting scripts through
' ClearScript in two phases, the first before and the second after the built-in enumeration and
' line-break rewriting, and then applies fixed regex clean-ups for spacing, capitals, paragraphs
' and punctuation. Scripts share one formatting object, m_clsFormattingScript, whose CurrentText,
' LastDroppedText, CharactersToBackSpace and FinalFlag are set before each phase and read back
' after it. The running contexts m_strLastDroppedTextContext and
' m_strLastDroppedTextContextSmallNumber carry earlier output across calls. Both contexts steer
' the decisions and are extended at the end of each call.
Imports MXLOGGING
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Microsoft.ClearScript
Imports Microsoft.ClearScript.Windows


Partial Public Class clsCommunicationInterface

    ''' <summary>
    ''' Returns the rewritten text with the largest backspace count requested by any stage, or
    ''' Nothing if an unexpected error occurs. v_blnFinalText and v_blnIsCommand both set the
    ''' scripts' FinalFlag. Commands skip the enumeration stage and do not extend the dropped-text
    ''' context.
    ''' </summary>
    Private Function ApplySubstitutions(v_strTranscribedText As String, v_blnFinalText As Boolean,
                         Optional ByVal v_blnApplyConfiguredSubs As Boolean = False,
                         Optional ByVal v_blnIsCommand As Boolean = False) As SubstitutionReturnValues

        Dim objSubstutionReturnValues As New SubstitutionReturnValues
        Dim objCurrentEnumerationReturnValues As EnumerationReturnValues
        Dim objNewEnumerationReturnValues As EnumerationReturnValues


        m_clsMXLogging.UpdateActivityLog(904741, "Enter: " + v_strTranscribedText, 4, 4)

        Try

            Dim objpreClearFormattingScripts As New List(Of clsFormattingScripts)
            Dim objpostClearFormattingScripts As New List(Of clsFormattingScripts)

            '***********PRE-PROCESS CLEAR FORMATTING SCRIPT SUBSTITUTIONS AND SCRIPTS*************

            Try


                ' Only substitutions of type "substitution_script" that are tagged "fn-" count as
                ' formatting scripts. The tag may be in the description or at the start of the
                ' script as a "//fn-" or "'fn-" comment, matched without regard to case. Every
                ' other substitution is ignored here.
                For Each subst In m_clsSubstitutions.GetSubstitutions

                    If subst.Type = "substitution_script" And (subst.Description.ToLower().StartsWith("fn-") Or subst.WrittenForm.ToLower().StartsWith("//fn-") Or subst.WrittenForm.ToLower().StartsWith("'fn-")) Then

                        Dim strClearScript As String = subst.WrittenForm

                        ' A leading "//" is rewritten to the VBScript comment mark "'" so the tag
                        ' line parses as VBScript. Only the all-lower and all-upper spellings of
                        ' "fn-" are rewritten.
                        If strClearScript.ToLower().StartsWith("//fn-") Then
                            strClearScript = strClearScript.Replace("//fn-", "'fn-")
                            strClearScript = strClearScript.Replace("//FN-", "'FN-")
                        End If

                        ' A script goes to the pre-processing list only if it contains the setting
                        ' "formatting.processbeforeembedded=true" without an apostrophe directly
                        ' before it. A commented-out copy anywhere in the script sends it to the
                        ' post-processing list instead.
                        If strClearScript.Trim.ToLower.Contains("formatting.processbeforeembedded=true") And Not strClearScript.Trim.ToLower.Contains("'formatting.processbeforeembedded=true") Then
                            'Add script to pre-processing list

                            Dim objFormattingScript As New clsFormattingScripts

                            objFormattingScript.ScriptName = subst.SpokenForm
                            objFormattingScript.ScriptSourceCode = strClearScript

                            If strClearScript.Trim.ToLower.Contains("formatting.processorder=") And Not strClearScript.Trim.ToLower.Contains("'formatting.processorder=") Then

                                ' The order value is the text between the first and second "=" on
                                ' the first line that mentions the setting. For example,
                                ' "Formatting.ProcessOrder=3" gives 3.
                                Dim astrScriptLines() As String = strClearScript.Split(vbLf)

                                For i16 As Int16 = 0 To astrScriptLines.Count - 1

                                    If astrScriptLines(i16).Trim.ToLower.Contains("formatting.processorder=") Then

                                        Dim astrLineComponents() As String = astrScriptLines(i16).Split("=")
                                        Try
                                            ' If the line has no "=" or the value cannot be
                                            ' assigned, the catch sends the script to the end with
                                            ' 99.
                                            objFormattingScript.ProcessOrder = astrLineComponents(1)
                                        Catch ex As Exception
                                            'error occurred setting processing order. Set to 99 (last)
                                            objFormattingScript.ProcessOrder = 99
                                        End Try
                                        Exit For
                                    End If

                                Next i16
                            Else
                                objFormattingScript.ProcessOrder = 99
                            End If

                            objpreClearFormattingScripts.Add(objFormattingScript)

                        Else

                            ' This is the same order parsing as the pre-processing branch, but the
                            ' script is added to the post-processing list.
                            Dim objFormattingScript As New clsFormattingScripts

                            objFormattingScript.ScriptName = subst.SpokenForm
                            objFormattingScript.ScriptSourceCode = strClearScript

                            If strClearScript.Trim.ToLower.Contains("formatting.processorder=") And Not strClearScript.Trim.ToLower.Contains("'formatting.processorder=") Then

                                Dim astrScriptLines() As String = strClearScript.Split(vbLf)

                                For i16 As Int16 = 0 To astrScriptLines.Count - 1

                                    If astrScriptLines(i16).Trim.ToLower.Contains("formatting.processorder=") Then

                                        Dim astrLineComponents() As String = astrScriptLines(i16).Split("=")
                                        Try
                                            objFormattingScript.ProcessOrder = astrLineComponents(1)
                                        Catch ex As Exception
                                            'error occurred setting processing order. Set to 99 (last)
                                            objFormattingScript.ProcessOrder = 99
                                        End Try
                                        Exit For
                                    End If

                                Next i16
                            Else
                                objFormattingScript.ProcessOrder = 99
                            End If

                            objpostClearFormattingScripts.Add(objFormattingScript)

                        End If

                    End If

                Next

            Catch ex As Exception
                ' An error here stops collecting the remaining substitutions, but the scripts
                ' already gathered still run below.
                m_clsMXLogging.UpdateActivityLog(921698, "Error occurred preprocessing ClearScript Formatting Script. " & ex.Message.ToString, 1, ex, 4)
            End Try


            'Order scripts by processing order
            objpreClearFormattingScripts = objpreClearFormattingScripts.OrderBy(Function(z) z.ProcessOrder).ToList()
            ' LINQ OrderBy is stable, so scripts with equal order values, including all those
            ' defaulted to 99, keep the order in which GetSubstitutions returned them.
            objpostClearFormattingScripts = objpostClearFormattingScripts.OrderBy(Function(z) z.ProcessOrder).ToList()


            ' Empty text does not return here. It goes on through both script phases so the
            ' small-number script can still act on the final flag.
            If v_strTranscribedText = "" Then
                m_clsMXLogging.UpdateActivityLog(921202, "Skipping substitution and enumeration processing. No text to process", 4, 4)
                objSubstutionReturnValues.strText = ""
            ElseIf v_strTranscribedText = vbLf Then
                ' A lone line feed is turned into the spoken words "new line" so it goes through
                ' the same handling as dictated text.
                v_strTranscribedText = "new line"
            Else

                ' A lone CRLF or CR is passed through at once, with no scripts run and no
                ' backspace count set. It is still appended to the dropped-text context so later
                ' calls see the line break.
                If v_strTranscribedText = vbCrLf Then
                    m_clsMXLogging.UpdateActivityLog(921204, "Skipping substitution and enumeration processing. Text contains only vbCrLf", 4, 4)
                    m_strLastDroppedTextContext += vbCrLf
                    objSubstutionReturnValues.strText = vbCrLf
                    Return objSubstutionReturnValues
                End If

                If v_strTranscribedText = vbCr Then
                    m_clsMXLogging.UpdateActivityLog(921205, "Skipping substitution and enumeration processing. Text contains only vbCr", 4, 4)
                    m_strLastDroppedTextContext += vbCr
                    objSubstutionReturnValues.strText = vbCr
                    Return objSubstutionReturnValues
                End If

                ' This is the two-character literal backslash-n, not a line feed.
                If v_strTranscribedText = "\n" Then
                    v_strTranscribedText = "new line"
                End If

            End If

            m_clsMXLogging.UpdateActivityLog(920083, "Enter", 3, 4)
            m_clsMXLogging.UpdateActivityLog(920220, "Processing literal substitutions", 3, 4)

            Dim strLiteralSubstutionText As String

            strLiteralSubstutionText = v_strTranscribedText

            For Each objMatch As Match In Regex.Matches(strLiteralSubstutionText, "\b(new\\n)", RegexOptions.IgnoreCase)
                ' This pattern matches the typed text "new\n" (backslash and n). Each match
                ' replaces its first remaining occurrence with a real line feed.
                strLiteralSubstutionText = Replace(strLiteralSubstutionText, objMatch.Groups(0).Value, vbLf, 1, 1, CompareMethod.Binary)
            Next


            ' Here the "\n" is a real line feed, so "new" directly followed by a line break
            ' collapses to a single line feed.
            For Each objMatch As Match In Regex.Matches(strLiteralSubstutionText, "\b(new\n)", RegexOptions.IgnoreCase)
                strLiteralSubstutionText = Replace(strLiteralSubstutionText, objMatch.Groups(0).Value, vbLf, 1, 1, CompareMethod.Binary)
            Next

            'Run formatting ClearScript Scripts (pre - processsing)
            m_objClearScript = New VBScriptEngine
            ' With GlobalMembers the formatting object's members are script globals. Scripts
            ' therefore read and write CurrentText, CharactersToBackSpace and the other members
            ' directly. A fresh engine is built for each phase and disposed after it.
            m_objClearScript.AddHostObject("Formatting", Microsoft.ClearScript.HostItemFlags.GlobalMembers, m_clsFormattingScript)
            m_objClearScript.HostWindow = m_clsHostWindow

            'Set text in Formatting Object
            m_clsFormattingScript.CurrentText = strLiteralSubstutionText
            m_clsFormattingScript.LastDroppedText = m_strLastDroppedTextContext
            ' The pre-processing phase starts from zero backspaces. Any count a script sets
            ' becomes the baseline for the enumeration stage.
            m_clsFormattingScript.CharactersToBackSpace = 0

            ' Both commands and final text are treated as final by the scripts.
            If v_blnIsCommand Or v_blnFinalText Then
                m_clsFormattingScript.FinalFlag = True
            Else
                m_clsFormattingScript.FinalFlag = False
            End If

            'Run each script
            For Each objFormattingScript In objpreClearFormattingScripts

                Try

                    ' Pre-processing scripts are skipped for empty text, except the one carrying
                    ' the case-sensitive "'FN-Small_Number_Formatting" marker. A failing script is
                    ' logged and the next one still runs.
                    If strLiteralSubstutionText <> "" Then
                        m_objClearScript.ExecuteCommand(objFormattingScript.ScriptSourceCode)
                    ElseIf strLiteralSubstutionText = "" And objFormattingScript.ScriptSourceCode.Contains("'FN-Small_Number_Formatting") Then
                        'We can run the small numbers script even if there isn't any text
                        m_objClearScript.ExecuteCommand(objFormattingScript.ScriptSourceCode)
                    End If

                Catch ex As Exception
                    m_clsMXLogging.UpdateActivityLog(921696, "Error occurred executing ClearScript Formatting Script. " & ex.Message.ToString, 1, ex, 4)
                End Try

            Next

            'Resolve current text from object
            m_objClearScript.Dispose()
            m_objClearScript = Nothing

            ' A script may leave CurrentText as Nothing, and that is read back as empty text.
            If Not m_clsFormattingScript.CurrentText Is Nothing Then
                objCurrentEnumerationReturnValues.strText = m_clsFormattingScript.CurrentText
            Else
                objCurrentEnumerationReturnValues.strText = ""
            End If

            strLiteralSubstutionText = objCurrentEnumerationReturnValues.strText

            objCurrentEnumerationReturnValues.shtCharactersToBackSpace = m_clsFormattingScript.CharactersToBackSpace


            Dim intScriptCharactersToBackspace As Int16 = 0

            ' Commands skip the joining of split phrases and all enumeration processing, and keep
            ' only the script's backspace count.
            If Not v_blnIsCommand Then


                ' A command word split across two dictation chunks is re-joined. For example,
                ' previous output "go to next" plus new text "field" becomes "next field" with 5
                ' backspaces, which erase " next" already on screen. The count is 4 when there is
                ' no space before "next".
                If m_strLastDroppedTextContext.ToLower.EndsWith("next") And strLiteralSubstutionText.Trim.ToLower.StartsWith("field") Then
                    strLiteralSubstutionText = Replace(strLiteralSubstutionText, "field", "next field", 1, 1, CompareMethod.Text)

                    If m_strLastDroppedTextContext.ToLower.EndsWith(" next") Then
                        objCurrentEnumerationReturnValues.shtCharactersToBackSpace += 5
                    Else
                        objCurrentEnumerationReturnValues.shtCharactersToBackSpace += 4
                    End If

                End If

                ' "complete dictation" is re-joined the same way. The 9 backspaces cover "
                ' complete" and the 8 cover "complete".
                If m_strLastDroppedTextContext.ToLower.EndsWith("complete") And strLiteralSubstutionText.Trim.ToLower.StartsWith("dictation") Then
                    strLiteralSubstutionText = Replace(strLiteralSubstutionText, "dictation", "complete dictation", 1, 1, CompareMethod.Text)

                    If m_strLastDroppedTextContext.ToLower.EndsWith(" complete") Then
                        objCurrentEnumerationReturnValues.shtCharactersToBackSpace += 9
                    Else
                        objCurrentEnumerationReturnValues.shtCharactersToBackSpace += 8
                    End If

                End If


                ' The three stages are chained, each working on the previous stage's output. Each
                ' stage reports its own backspace count, and the counts are combined below.
                objNewEnumerationReturnValues = ProcessEnumerations(strLiteralSubstutionText)
                strLiteralSubstutionText = objNewEnumerationReturnValues.strText
                Dim objLetterNewEnumerationReturnValues As EnumerationReturnValues = ProcessLetterEnumerations(strLiteralSubstutionText)
                strLiteralSubstutionText = objLetterNewEnumerationReturnValues.strText

                'Process Pathology Cassette Command
                Dim objPathologyCassetteReturnValues As EnumerationReturnValues = ProcessPathologyCassette(strLiteralSubstutionText)
                strLiteralSubstutionText = objPathologyCassetteReturnValues.strText

                'Replace a new line dictated directly before a letter with a new line and the capitalized letter
                For Each objMatch As Match In Regex.Matches(strLiteralSubstutionText, "(\s|\b)(new line)(\s|\b)([a-z])", RegexOptions.IgnoreCase)
                    strLiteralSubstutionText = Replace(strLiteralSubstutionText, objMatch.Groups(0).Value, vbLf + objMatch.Groups(4).Value.ToUpper, 1, 1, CompareMethod.Binary)
                Next

                'Replace a new line dictated directly before any other sort of character with a new line
                'and then the character without a space between the new line and the character
                For Each objMatch As Match In Regex.Matches(strLiteralSubstutionText, "(\s|\b)(new line)(\s|\b)(.)", RegexOptions.IgnoreCase)
                    strLiteralSubstutionText = Replace(strLiteralSubstutionText, objMatch.Groups(0).Value, vbLf + objMatch.Groups(4).Value.ToUpper, 1, 1, CompareMethod.Binary)
                Next

                ' The backspace counts are not added together. The largest one requested by any
                ' stage wins, for example max(2, 0, 5, 3) = 5.
                If objLetterNewEnumerationReturnValues.shtCharactersToBackSpace > objNewEnumerationReturnValues.shtCharactersToBackSpace Then
                    objNewEnumerationReturnValues.shtCharactersToBackSpace = objLetterNewEnumerationReturnValues.shtCharactersToBackSpace
                End If

                If objPathologyCassetteReturnValues.shtCharactersToBackSpace > objNewEnumerationReturnValues.shtCharactersToBackSpace Then
                    objNewEnumerationReturnValues.shtCharactersToBackSpace = objPathologyCassetteReturnValues.shtCharactersToBackSpace
                End If

                If objCurrentEnumerationReturnValues.shtCharactersToBackSpace > objNewEnumerationReturnValues.shtCharactersToBackSpace Then
                    objNewEnumerationReturnValues.shtCharactersToBackSpace = objCurrentEnumerationReturnValues.shtCharactersToBackSpace
                End If

                intScriptCharactersToBackspace = objNewEnumerationReturnValues.shtCharactersToBackSpace

                m_clsMXLogging.UpdateActivityLog(921581, "Characters To Backspace, After Enumerations:=" & CStr(objNewEnumerationReturnValues.shtCharactersToBackSpace), 3, 4)
            Else
                intScriptCharactersToBackspace = objCurrentEnumerationReturnValues.shtCharactersToBackSpace
            End If


            'Run formatting ClearScript Scripts (post - processsing)
            m_objClearScript = New VBScriptEngine
            m_objClearScript.AddHostObject("Formatting", Microsoft.ClearScript.HostItemFlags.GlobalMembers, m_clsFormattingScript)
            m_objClearScript.HostWindow = m_clsHostWindow

            'Set text in Formatting Object
            m_clsFormattingScript.CurrentText = strLiteralSubstutionText
            m_clsFormattingScript.LastDroppedText = m_strLastDroppedTextContext
            ' Post-processing scripts start from the combined backspace count and may raise it.
            ' Only a larger value is kept afterwards.
            m_clsFormattingScript.CharactersToBackSpace = intScriptCharactersToBackspace

            If v_blnIsCommand Or v_blnFinalText Then
                m_clsFormattingScript.FinalFlag = True
            Else
                m_clsFormattingScript.FinalFlag = False
            End If

            ' This records whether a small-number script was configured for post-processing, and
            ' so decides whether time handling runs later.
            Dim blnRanSmallScriptNumber As Boolean = False

            'Run each script
            For Each objFormattingScript In objpostClearFormattingScripts

                Try
                    If objFormattingScript.ScriptSourceCode.Contains("'FN-Small_Number_Formatting") Then

                        blnRanSmallScriptNumber = True
                        ' The small-number script gets its own dropped-text history. It runs on
                        ' empty text only when the chunk is final.
                        m_clsFormattingScript.LastDroppedText = Me.m_strLastDroppedTextContextSmallNumber

                        If strLiteralSubstutionText = "" And m_clsFormattingScript.FinalFlag Then
                            m_objClearScript.ExecuteCommand(objFormattingScript.ScriptSourceCode)
                        ElseIf strLiteralSubstutionText <> "" Then
                            m_objClearScript.ExecuteCommand(objFormattingScript.ScriptSourceCode)
                        End If

                    ElseIf strLiteralSubstutionText <> "" Then
                        ' Other scripts run only on non-empty text. They need the main context
                        ' restored, because a preceding small-number script has replaced
                        ' LastDroppedText.
                        m_clsFormattingScript.LastDroppedText = m_strLastDroppedTextContext
                        m_objClearScript.ExecuteCommand(objFormattingScript.ScriptSourceCode)
                    End If

                Catch ex As Exception
                    m_clsMXLogging.UpdateActivityLog(921697, "Error occurred executing ClearScript Formatting Script. " & ex.Message.ToString, 1, ex, 4)
                End Try

            Next

            'Resolve current text from object
            m_objClearScript.Dispose()
            m_objClearScript = Nothing

            If Not m_clsFormattingScript.CurrentText Is Nothing Then
                objCurrentEnumerationReturnValues.strText = m_clsFormattingScript.CurrentText
            Else
                objCurrentEnumerationReturnValues.strText = ""
            End If

            strLiteralSubstutionText = objCurrentEnumerationReturnValues.strText

            objCurrentEnumerationReturnValues.shtCharactersToBackSpace = m_clsFormattingScript.CharactersToBackSpace

            ' A script that lowers the count cannot undo backspaces requested earlier, because
            ' only a larger value replaces the current one.
            If objCurrentEnumerationReturnValues.shtCharactersToBackSpace > intScriptCharactersToBackspace Then
                intScriptCharactersToBackspace = objCurrentEnumerationReturnValues.shtCharactersToBackSpace
            End If

            m_clsMXLogging.UpdateActivityLog(921582, "Characters To Backspace, After Script Processing:=" & CStr(intScriptCharactersToBackspace), 3, 4)


            ' Configured substitutions are applied only when the caller asks, and after all
            ' scripts have run.
            If v_blnApplyConfiguredSubs Then
                strLiteralSubstutionText = ApplyConfigurableSubs(strLiteralSubstutionText, True)
            End If

            If blnRanSmallScriptNumber Then
                strLiteralSubstutionText = ProcessTimesForSmallNumberScript(strLiteralSubstutionText)
            End If

            strLiteralSubstutionText = CheckAndCapitalizeSubstitutions(strLiteralSubstutionText)

            ' A line feed followed by whitespace and a word character loses the whitespace and
            ' gets the character upper-cased. For example, a line feed plus " a" becomes a line
            ' feed plus "A". When the whitespace is itself a line feed, the double break is kept.
            For Each objMatch As Match In Regex.Matches(strLiteralSubstutionText, "(\n)(\s)(\w)", RegexOptions.IgnoreCase)
                If objMatch.Groups(0).Value.Contains(vbLf & vbLf) Then
                    strLiteralSubstutionText = System.Text.RegularExpressions.Regex.Replace(strLiteralSubstutionText, objMatch.Groups(0).Value, vbLf & vbLf & objMatch.Groups(3).Value.ToUpper)
                Else
                    strLiteralSubstutionText = System.Text.RegularExpressions.Regex.Replace(strLiteralSubstutionText, objMatch.Groups(0).Value, vbLf & objMatch.Groups(3).Value.ToUpper)
                End If

            Next

            If m_blnSubstituteDoubleSpacesWithSingle = True Then
                ' This is a single pass, so a run of three spaces becomes two, not one.
                strLiteralSubstutionText = strLiteralSubstutionText.Replace("  ", " ")

                ' A leading space is dropped when the previous output already ends in a space.
                ' This happens only when nothing is to be backspaced, because backspacing would
                ' remove that trailing space.
                If m_strLastDroppedTextContext.EndsWith(" ") And strLiteralSubstutionText.StartsWith(" ") Then
                    If intScriptCharactersToBackspace = 0 Then
                        strLiteralSubstutionText = Replace(strLiteralSubstutionText, " ", "", 1, 1, CompareMethod.Binary)
                    End If
                End If

            End If

            If m_blnSubstituteDoubleSpacesWithSingle = False Then

                ' Labels such as "A1: " or "B2. " are padded to two spaces after the mark. One
                ' space gains a second, three lose one, and exactly two are left alone.
                For Each objMatch As Match In Regex.Matches(strLiteralSubstutionText, "([A-Z][0-9]:\s+)|([A-Z][0-9]\.\s+)", RegexOptions.IgnoreCase)

                    If objMatch.Value.ToString.EndsWith("   ") Then
                        strLiteralSubstutionText = Replace(strLiteralSubstutionText, objMatch.Value.ToString, objMatch.Value.ToString.Substring(0, objMatch.Value.ToString.Length - 1), 1, 1, CompareMethod.Binary)
                    ElseIf Not objMatch.Value.ToString.EndsWith("  ") Then
                        strLiteralSubstutionText = Replace(strLiteralSubstutionText, objMatch.Value.ToString, objMatch.Value.ToString & " ", 1, 1, CompareMethod.Binary)
                    End If

                Next

                For Each objMatch As Match In Regex.Matches(m_strLastDroppedTextContext, "([A-Z][0-9]:\s+)|([A-Z][0-9]\.\s+)", RegexOptions.IgnoreCase)

                    ' If the previous output ended with such a padded label, the new text's
                    ' leading spaces are dropped so the two-space gap is not widened. Its first
                    ' character is also capitalized as the start of the entry.
                    If m_strLastDroppedTextContext.EndsWith(objMatch.Value.ToString) Then
                        If objMatch.Value.ToString.EndsWith("  ") Then
                            If strLiteralSubstutionText.StartsWith(" ") Then

                                strLiteralSubstutionText = strLiteralSubstutionText.TrimStart(" ")

                                If strLiteralSubstutionText <> "" Then
                                    strLiteralSubstutionText = strLiteralSubstutionText.Substring(0, 1).ToUpper & strLiteralSubstutionText.Substring(1, strLiteralSubstutionText.Length - 1)
                                End If
                            End If
                        End If

                    End If

                Next


            End If


            ' These are fixed, case-sensitive corrections that map similar-sounding phrases to
            ' "insert tab".
            strLiteralSubstutionText = strLiteralSubstutionText.Replace("answered tab", "insert tab")
            strLiteralSubstutionText = strLiteralSubstutionText.Replace("inserted tab", "insert tab")
            strLiteralSubstutionText = strLiteralSubstutionText.Replace("answer tab", "insert tab")
            'Replace a paragraph dictated directly before a letter with two new lines and the capitalized letter

            Dim strRegularExpression As String
            strRegularExpression = ""

            ' Dictated "paragraph" becomes two CRLF pairs. The first pass also capitalizes a
            ' following letter, and the second pass handles whatever is left, such as "paragraph"
            ' at the end of the text.
            If m_blnConvertParagraphToNewParagraph = True Then
                strRegularExpression = "(\s|\b)(paragraph)(\s|\b)([a-z])"

                For Each objMatch As Match In Regex.Matches(strLiteralSubstutionText, strRegularExpression, RegexOptions.IgnoreCase)
                    strLiteralSubstutionText = Replace(strLiteralSubstutionText, objMatch.Groups(0).Value, vbCrLf + vbCrLf + objMatch.Groups(4).Value.ToUpper, 1, 1, CompareMethod.Binary)
                Next

                'Replace any other paragraph with two new lines
                strRegularExpression = "(\s|\b)(paragraph)(\s|\b)"

                For Each objMatch As Match In Regex.Matches(strLiteralSubstutionText, strRegularExpression, RegexOptions.IgnoreCase)
                    strLiteralSubstutionText = Replace(strLiteralSubstutionText, objMatch.Groups(0).Value, vbCrLf + vbCrLf, 1, 1, CompareMethod.Binary)
                Next

            End If

            ' A letter after a colon and spaces is capitalized with the spaces kept. For example,
            ' "note: the" becomes "note: The".
            strRegularExpression = "([A-Z]\:\s{1,})([a-z])"

            For Each objMatch As Match In Regex.Matches(strLiteralSubstutionText, strRegularExpression, RegexOptions.IgnoreCase)
                strLiteralSubstutionText = Replace(strLiteralSubstutionText, objMatch.Groups(0).Value, objMatch.Groups(1).Value + objMatch.Groups(2).Value.ToUpper, 1, 1)
            Next

            ' For a colon followed by a line-break character and whitespace, the spaces are
            ' removed from the kept prefix before the letter is capitalized.
            strRegularExpression = "([A-Z]\:[\r|\f|\n]\s)([a-z])"

            For Each objMatch As Match In Regex.Matches(strLiteralSubstutionText, strRegularExpression, RegexOptions.IgnoreCase)
                strLiteralSubstutionText = Replace(strLiteralSubstutionText, objMatch.Groups(0).Value, objMatch.Groups(1).Value.Replace(" ", "") + objMatch.Groups(2).Value.ToUpper, 1, 1)
            Next

            ' The return value is not used, so any effect of this call on the text comes through
            ' its arguments.
            ProcessLiteralPunctuation(strLiteralSubstutionText, intScriptCharactersToBackspace)

            ' This starts as the final text and is handed to the small-number step. What that step
            ' leaves in it extends the small-number context, not the main context.
            Dim strSmallNumberLastDroppedText As String = strLiteralSubstutionText

            ProcessLiteralSmallNumbers(strLiteralSubstutionText, intScriptCharactersToBackspace, strSmallNumberLastDroppedText)


            m_clsMXLogging.UpdateActivityLog(920222, "Exit: " + strLiteralSubstutionText, 4, 4)

            ' Commands never extend the main context, so a later "field" or "dictation" is not
            ' joined to a spoken command.
            If Not v_blnIsCommand Then
                m_strLastDroppedTextContext += strLiteralSubstutionText
            End If

            If Not v_blnIsCommand Then
                m_strLastDroppedTextContextSmallNumber += strSmallNumberLastDroppedText
            Else
                ' For a command the small-number context gains only a single space, which
                ' separates the chunks before and after the command.
                m_strLastDroppedTextContextSmallNumber += " "
            End If


            objSubstutionReturnValues.strText = strLiteralSubstutionText
            objSubstutionReturnValues.shtCharactersToBackSpace = intScriptCharactersToBackspace

            Return objSubstutionReturnValues

        Catch ex As Exception
            ' The engine is disposed if an error interrupted either script phase. Callers receive
            ' Nothing and must allow for it.
            If Not m_objClearScript Is Nothing Then
                m_objClearScript.Dispose()
                m_objClearScript = Nothing
            End If
            m_clsMXLogging.UpdateActivityLog(920223, "Error occurred applying substitutions. " + ex.Message.ToString(), 1, ex, 4)
            m_clsMXLogging.UpdateActivityLog(920387, "Exit", 3, 4)
            Return Nothing
        End Try

    End Function

End Class
