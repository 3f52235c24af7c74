' Rewrites transcribed text in two ways. Spelled-out hours before "a.m." or "p.m." become digits.
' Phrases from the substitution list get their first letter capitalized when they begin a sentence
' or a line. ProcessTimesForSmallNumberScript is a fixed chain of literal replacements.
' CheckAndCapitalizeSubstitutions builds a regex for each written form, and decides on
' capitalization from the text before each match, or from m_strLastDroppedTextContext when the
' match opens the text. Both methods log entry and exit through m_clsMXLogging, and on an
' exception they log it and return their input unchanged.
Option Strict Off
Option Explicit On

Imports PELREBEX.clsCommunicationInterface.clsTypeDefinitions
Imports System.Text.RegularExpressions

Partial Public Class clsCommunicationInterface
    ''' <summary>
    ''' Converts each spelled-out hour from one to twelve that is followed by " a.m." or " p.m."
    ''' into digits, so "seven p.m." becomes "7 p.m.". String.Replace is ordinal and case-sensitive,
    ''' so only the all-lowercase and initial-capital spellings are converted; "SEVEN p.m.", "seven
    ''' pm" and "seven P.M." pass through unchanged. No word boundary is checked, so the hour word
    ''' is also matched at the end of a longer word.
    ''' </summary>
    Private Function ProcessTimesForSmallNumberScript(ByVal v_strText As String) As String
        m_clsMXLogging.UpdateActivityLog(922409, "Enter", 3, 4)
        ' In Visual Basic a Nothing string compares equal to "", so Nothing input also returns ""
        ' here without reaching the replacements.
        If v_strText = "" Then
            m_clsMXLogging.UpdateActivityLog(922408, "Exit - Nothing To Process", 4, 4)
            Return ""
        End If
        Try
            Dim strReplacedText As String = v_strText
            ' Each pair covers one meridiem in two spellings. The order of the pairs does not
            ' change the result, because no hour word followed by " a.m." or " p.m." occurs inside
            ' another such phrase.
            strReplacedText = strReplacedText.Replace("one a.m.", "1 a.m.")
            strReplacedText = strReplacedText.Replace("One a.m.", "1 a.m.")
            strReplacedText = strReplacedText.Replace("one p.m.", "1 p.m.")
            strReplacedText = strReplacedText.Replace("One p.m.", "1 p.m.")
            strReplacedText = strReplacedText.Replace("two a.m.", "2 a.m.")
            strReplacedText = strReplacedText.Replace("Two a.m.", "2 a.m.")
            strReplacedText = strReplacedText.Replace("two p.m.", "2 p.m.")
            strReplacedText = strReplacedText.Replace("Two p.m.", "2 p.m.")
            strReplacedText = strReplacedText.Replace("three a.m.", "3 a.m.")
            strReplacedText = strReplacedText.Replace("Three a.m.", "3 a.m.")
            strReplacedText = strReplacedText.Replace("three p.m.", "3 p.m.")
            strReplacedText = strReplacedText.Replace("Three p.m.", "3 p.m.")
            strReplacedText = strReplacedText.Replace("four a.m.", "4 a.m.")
            strReplacedText = strReplacedText.Replace("Four a.m.", "4 a.m.")
            strReplacedText = strReplacedText.Replace("four p.m.", "4 p.m.")
            strReplacedText = strReplacedText.Replace("Four p.m.", "4 p.m.")
            strReplacedText = strReplacedText.Replace("five a.m.", "5 a.m.")
            strReplacedText = strReplacedText.Replace("Five a.m.", "5 a.m.")
            strReplacedText = strReplacedText.Replace("five p.m.", "5 p.m.")
            strReplacedText = strReplacedText.Replace("Five p.m.", "5 p.m.")
            strReplacedText = strReplacedText.Replace("six a.m.", "6 a.m.")
            strReplacedText = strReplacedText.Replace("Six a.m.", "6 a.m.")
            strReplacedText = strReplacedText.Replace("six p.m.", "6 p.m.")
            strReplacedText = strReplacedText.Replace("Six p.m.", "6 p.m.")
            strReplacedText = strReplacedText.Replace("seven a.m.", "7 a.m.")
            strReplacedText = strReplacedText.Replace("Seven a.m.", "7 a.m.")
            strReplacedText = strReplacedText.Replace("seven p.m.", "7 p.m.")
            strReplacedText = strReplacedText.Replace("Seven p.m.", "7 p.m.")
            strReplacedText = strReplacedText.Replace("eight a.m.", "8 a.m.")
            strReplacedText = strReplacedText.Replace("Eight a.m.", "8 a.m.")
            strReplacedText = strReplacedText.Replace("eight p.m.", "8 p.m.")
            strReplacedText = strReplacedText.Replace("Eight p.m.", "8 p.m.")
            strReplacedText = strReplacedText.Replace("nine a.m.", "9 a.m.")
            strReplacedText = strReplacedText.Replace("Nine a.m.", "9 a.m.")
            strReplacedText = strReplacedText.Replace("nine p.m.", "9 p.m.")
            strReplacedText = strReplacedText.Replace("Nine p.m.", "9 p.m.")
            strReplacedText = strReplacedText.Replace("ten a.m.", "10 a.m.")
            strReplacedText = strReplacedText.Replace("Ten a.m.", "10 a.m.")
            strReplacedText = strReplacedText.Replace("ten p.m.", "10 p.m.")
            strReplacedText = strReplacedText.Replace("Ten p.m.", "10 p.m.")
            strReplacedText = strReplacedText.Replace("eleven a.m.", "11 a.m.")
            strReplacedText = strReplacedText.Replace("Eleven a.m.", "11 a.m.")
            strReplacedText = strReplacedText.Replace("eleven p.m.", "11 p.m.")
            strReplacedText = strReplacedText.Replace("Eleven p.m.", "11 p.m.")
            strReplacedText = strReplacedText.Replace("twelve a.m.", "12 a.m.")
            strReplacedText = strReplacedText.Replace("Twelve a.m.", "12 a.m.")
            strReplacedText = strReplacedText.Replace("twelve p.m.", "12 p.m.")
            strReplacedText = strReplacedText.Replace("Twelve p.m.", "12 p.m.")
            m_clsMXLogging.UpdateActivityLog(922410, "Exit", 3, 4)
            Return strReplacedText
        Catch objException As Exception
            ' On failure the input is returned as it came in, not a partly replaced copy.
            m_clsMXLogging.UpdateActivityLog(922411, "Error occurred while processing small number formatting time. " & objException.Message.ToString, 1, objException, 4)
            m_clsMXLogging.UpdateActivityLog(922412, "Exit", 3, 4)
            Return v_strText
        End Try
    End Function
    ''' <summary>
    ''' Finds every place where a written form from the substitution list occurs, matching without
    ''' regard to case. It raises the first letter when the match follows a period or a line break,
    ''' or when it opens the text and m_strLastDroppedTextContext ends that way. Only the first
    ''' letter of the match changes, so the written form's own casing is never applied. Written
    ''' forms starting with a backslash are handled differently: they are replaced literally by the
    ''' same text with its backslashes removed.
    ''' </summary>
    Private Function CheckAndCapitalizeSubstitutions(ByVal v_strTranscribedText As String) As String
        Dim strOrignalTranscribedText As String
        ' Kept so the catch block can return the text exactly as received, because
        ' v_strTranscribedText is reassigned as each substitution is applied.
        strOrignalTranscribedText = v_strTranscribedText
        Try
            m_clsMXLogging.UpdateActivityLog(922254, "Enter: " & v_strTranscribedText, 4, 4)

            ' order substitutions by length - longest first
            Dim lstSubstitutions As List(Of clsSubstitutions.clsSubstitution) = m_clsSubstitutions.GetSubstitutions()
            ' Sorting happens before filtering, and because the sort is stable, written forms of
            ' equal length keep their list order.
            Dim oOrderedSubs As IEnumerable(Of clsSubstitutions.clsSubstitution) = lstSubstitutions.OrderByDescending(Function(x) x.WrittenForm.Length)
            ' Only entries whose Type equals "substitution" are used; with the default binary
            ' compare this test is case-sensitive.
            Dim oSubstitutions As IEnumerable(Of clsSubstitutions.clsSubstitution) = oOrderedSubs.Where(Function(x) x.Type = "substitution")

            For Each oSubstitution As clsSubstitutions.clsSubstitution In oSubstitutions
                Dim arrSubWrittenFormWords As String() = oSubstitution.WrittenForm.Split(" "c)
                Dim strRegexPattern As String = ""

                ' Each word is escaped and followed by \s, so "blood pressure" gives
                ' "blood\spressure\s". Empty pieces from repeated spaces are dropped, so the text
                ' needs exactly one whitespace character between the words.
                For intLoopCount As Int16 = 0 To arrSubWrittenFormWords.Count - 1
                    If arrSubWrittenFormWords(intLoopCount) <> "" Then
                        strRegexPattern = strRegexPattern & Regex.Escape(arrSubWrittenFormWords(intLoopCount)) & "\s"
                    End If
                Next

                ' The backslash form is replaced with Strings.Replace, which is case-sensitive
                ' here and ignores word boundaries.
                If oSubstitution.WrittenForm.StartsWith("\") And v_strTranscribedText <> "" Then
                    ' replace anyway since this is a special one and shouldn't care about just beginning of a word or not
                    v_strTranscribedText = Replace(v_strTranscribedText, oSubstitution.WrittenForm, oSubstitution.WrittenForm.Replace("\", ""))
                Else
                    ' Dropping the trailing \s turns "blood\spressure\s" into
                    ' "(\n|\r|\f|\s|\b)blood\spressure(\s|\b)". The match then takes the one
                    ' whitespace character before the phrase when there is one, and otherwise
                    ' starts at a word boundary. A written form that is empty or only spaces
                    ' leaves the pattern empty, so Substring throws and the catch returns the
                    ' original text.
                    strRegexPattern = "(\n|\r|\f|\s|\b)" & strRegexPattern.Substring(0, strRegexPattern.Length - 2) & "(\s|\b)"

                    ' rx has the same pattern as the Matches call below and is used only to write
                    ' each adjusted match back.
                    Dim rx As Regex = New Regex(strRegexPattern, RegexOptions.IgnoreCase)

                    Dim strMatch As String = ""
                    Dim bMatch As Boolean = False

                    ' The matches are taken from the text as it stood before this loop, while the
                    ' replacements go into v_strTranscribedText. Changing case keeps the length,
                    ' so later match indexes still line up. bMatch is not cleared between matches,
                    ' so once one match of a substitution is capitalized, every later match of it
                    ' is written back too.
                    For Each objMatch As Match In Regex.Matches(v_strTranscribedText, strRegexPattern, RegexOptions.IgnoreCase)

                        ' check here before the replace if it needs changed to upper or not, just like a normal word would
                        strMatch = objMatch.Value
                        ' A match that begins with a backslash, alone or after a space or line
                        ' break, loses its first backslash, keeps the space, and skips the
                        ' capitalization rules below.
                        If strMatch.StartsWith(" \") Or strMatch.StartsWith("\") Or strMatch.StartsWith(vbLf & "\") Or strMatch.StartsWith(vbCrLf & "\") Or strMatch.StartsWith(vbCr & "\") Then
                            If strMatch.StartsWith(" \") Then
                                strMatch = Replace(strMatch, " \", " ", 1, 1)
                            Else
                                strMatch = Replace(strMatch, "\", "", 1, 1) ' this allows somehing like 'put the backslash at the beginning of your replacement word to force it to be ignored and left as is
                            End If
                        Else

                            ' Index 0 is left to the stored-context check further down, since this
                            ' text has no character before the match.
                            If objMatch.Index > 0 Then
                                Dim bAfterAbbreviation As Boolean = False
                                If v_strTranscribedText.Substring(0, objMatch.Index).Length > 3 Then
                                    ' The four characters before the match are tested for a
                                    ' dotted abbreviation such as "p.m." so that its period is
                                    ' not read as a sentence end. For example, in "at 3 p.m.
                                    ' blood pressure" the match " blood pressure" starts at
                                    ' the space, the four characters before it are "p.m.", and
                                    ' nothing is capitalized. The length test above needs an
                                    ' index of at least 4, so matches nearer the start skip
                                    ' this check.
                                    If Regex.IsMatch(v_strTranscribedText.Substring(objMatch.Index - 4, 4), "[a-zA-Z]\.[a-zA-Z]\.") Then
                                        bAfterAbbreviation = True
                                    End If
                                End If
                                If bAfterAbbreviation = False Then
                                    ' is first thing in the string or does it start with a space or a dot followed by a space
                                    If (v_strTranscribedText.Substring(objMatch.Index - 1, 1).EndsWith(".") Or v_strTranscribedText.Substring(objMatch.Index - 1, 1).EndsWith(vbLf) Or v_strTranscribedText.Substring(objMatch.Index - 1, 1).EndsWith(vbCrLf)) Or strMatch.StartsWith(vbLf) Or strMatch.StartsWith(vbCrLf) Or strMatch.StartsWith(vbCr) Then
                                        ' When the match begins with whitespace, the first two
                                        ' characters are upper-cased so the letter after the space
                                        ' is raised: " blood pressure" becomes " Blood pressure".
                                        If strMatch.StartsWith(" ") Or strMatch.StartsWith(vbCrLf) Or strMatch.StartsWith(vbLf) Or strMatch.StartsWith(vbCr) Then
                                            ' starts with a space so upper 2nd character
                                            If strMatch.Length > 2 Then
                                                strMatch = strMatch.Substring(0, 2).ToUpper & strMatch.Substring(2, strMatch.Length - 2)
                                            ElseIf strMatch.Length > 0 Then
                                                strMatch = strMatch.Substring(0, 2).ToUpper
                                            End If
                                            bMatch = True
                                        Else
                                            ' Here the match began at a zero-width word boundary,
                                            ' such as "blood pressure" directly after "stable."
                                            ' with no space, so the first character is the letter
                                            ' itself.
                                            If strMatch.Length > 1 Then
                                                ' doesn't start with a space so upper first character
                                                strMatch = strMatch.Substring(0, 1).ToUpper & strMatch.Substring(1, strMatch.Length - 1)
                                            ElseIf strMatch.Length > 0 Then
                                                strMatch = strMatch.Substring(0, 1).ToUpper
                                            End If
                                            bMatch = True
                                        End If
                                    End If
                                End If
                            End If

                            ' At the very start of the text the decision uses
                            ' m_strLastDroppedTextContext instead. Its last four characters are
                            ' tested for a dotted abbreviation and its last character for a period
                            ' or line break, with the same capitalization rules as above. When it
                            ' is empty, a match at index 0 is never capitalized.
                            If objMatch.Index = 0 And m_strLastDroppedTextContext.Length > 0 Then
                                ' are first thing of this dropped text, so look to last dropped text context?
                                Dim bAfterAbbreviation As Boolean = False
                                If m_strLastDroppedTextContext.Length > 3 Then
                                    If Regex.IsMatch(m_strLastDroppedTextContext.Substring(m_strLastDroppedTextContext.Length - 4, 4), "[a-zA-Z]\.[a-zA-Z]\.") Then
                                        bAfterAbbreviation = True
                                    End If
                                End If
                                If bAfterAbbreviation = False Then
                                    ' vbCrLf is two characters, so for a context ending in CR LF
                                    ' it is the vbLf test that succeeds.
                                    If (m_strLastDroppedTextContext.EndsWith(".") Or m_strLastDroppedTextContext.EndsWith(vbLf) Or m_strLastDroppedTextContext.EndsWith(vbCrLf)) Or strMatch.StartsWith(vbLf) Or strMatch.StartsWith(vbCrLf) Or strMatch.StartsWith(vbCr) Then
                                        If strMatch.StartsWith(" ") Or strMatch.StartsWith(vbCrLf) Or strMatch.StartsWith(vbLf) Or strMatch.StartsWith(vbCr) Then
                                            ' starts with a space so upper 2nd character
                                            If strMatch.Length > 2 Then
                                                strMatch = strMatch.Substring(0, 2).ToUpper & strMatch.Substring(2, strMatch.Length - 2)
                                            ElseIf strMatch.Length > 0 Then
                                                strMatch = strMatch.Substring(0, 2).ToUpper
                                            End If
                                            bMatch = True
                                        Else
                                            If strMatch.Length > 1 Then
                                                ' doesn't start with a space so upper first character
                                                strMatch = strMatch.Substring(0, 1).ToUpper & strMatch.Substring(1, strMatch.Length - 1)
                                            ElseIf strMatch.Length > 0 Then
                                                strMatch = strMatch.Substring(0, 1).ToUpper
                                            End If
                                            bMatch = True
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        If bMatch = True Then
                            ' The count of 1 and start position of objMatch.Index rewrite only the
                            ' first match found from that point, which is the current match.
                            ' strMatch is swapped in together with its leading whitespace
                            ' character.
                            v_strTranscribedText = rx.Replace(v_strTranscribedText, strMatch, 1, objMatch.Index)
                        End If
                    Next
                End If
            Next

            m_clsMXLogging.UpdateActivityLog(922253, "Exit: " & v_strTranscribedText, 4, 4)

            Return v_strTranscribedText
        Catch objException As Exception
            Call m_clsMXLogging.UpdateActivityLog(922252, "Error occurred checking and applying capitalization to substitutions. " & objException.Message.ToString(), 1, objException, 4)
            m_clsMXLogging.UpdateActivityLog(922251, "Exit", 4, 4)
            ' Any exception discards every substitution made so far in this call.
            Return strOrignalTranscribedText
        End Try
    End Function
End Class
