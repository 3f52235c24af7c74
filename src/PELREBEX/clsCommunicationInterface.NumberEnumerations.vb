' Rewrites one piece of incoming transcribed text so that list markers written as words or signs
' ("number three", "#3", "next number", "new line", "new paragraph") become numbered lines such as
' "3.  ", judging each case by m_strLastDroppedTextContext, the text already before the insertion
' point. Two copies of the text are carried side by side: strDroppedTextWithSeparator, which has a
' trailing space and becomes the result, and v_strTranscribedText, which the regular expressions
' are matched against. Class state is read and written throughout: m_shtEnumerationCounter holds
' the most recent list number and is raised by "next number", while
' m_blnAutoNumberedListAfterPeriod and SubstituteDoubleSpacesWithSingle select variants. The steps
' run in a fixed order. First "#" signs and homophones are normalised and phrases split across two
' calls are rejoined. Then markers in mid-text get a "new line" prefix, the main pattern writes
' the numbers, and spacing, capitals and line breaks are tidied.
Imports System.Text.RegularExpressions

Partial Public Class clsCommunicationInterface

    ''' <summary>
    ''' Returns an EnumerationReturnValues whose strText is the rewritten text and whose
    ''' shtCharactersToBackSpace is how many characters at the end of m_strLastDroppedTextContext
    ''' that text repeats. When a phrase arrives split over two calls, the tail of the context is
    ''' prepended and its length reported; e.g. context ending "number" with text " next" gives
    ''' "number next ..." and 6. Blank input yields an empty text with 0, and any exception yields
    ''' Nothing.
    ''' </summary>
    Private Function ProcessEnumerations(ByVal v_strTranscribedText As String) As EnumerationReturnValues

        ' Every step sits inside one Try, so an exception anywhere is logged and the caller
        ' receives Nothing rather than a result object.
        Try

            m_clsMXLogging.UpdateActivityLog(921053, "Enter", LogLevel.Detailed, 4)

            'Initialize local variables.
            Dim strNumbers() As String = {"1", "2", "3", "4", "5", "6", "7", "8", "9", "10", "11", "12", "13", "14", "15", "16", "17", "18", "19", "20"}
            ' The two arrays are parallel: index i holds the digits and the English word for i+1,
            ' so a match on either form maps back to one index, and the counter is later set to
            ' that index plus one.
            Dim strEnglishWords() As String = {"one", "two", "three", "four", "five", "six", "seven", "eight", "nine", "ten", "eleven", "twelve", "thirteen", "fourteen", "fifteen", "sixteen", "seventeen", "eighteen", "nineteen", "twenty"}
            ' Kept as received for the final line-break check, which needs to know whether the
            ' caller's own text began with a break or "new line".
            Dim strOriginalText As String = v_strTranscribedText
            ' Stays 0 unless a branch below re-sends part of the context; each such branch sets it
            ' to the length of the tail it repeats.
            Dim shtCharactersToBackSpace As Int16 = 0
            Dim strNumbersFromLastDroppedText As String = ""
            Dim strEnglishWordsFromLastDroppedText As String = ""

            Dim shtCounter As Int16
            ' Built from 20 down to 1 with a trailing bar, giving "20|19|...|1|", so in the
            ' alternation the two-digit numbers are tried before their one-digit prefixes and the
            ' word list can be appended straight after the last bar.
            For shtCounter = strNumbers.Count - 1 To 0 Step -1

                strNumbersFromLastDroppedText += strNumbers(shtCounter) + "|"

            Next

            For shtCounter = 0 To strEnglishWords.Count - 1

                strEnglishWordsFromLastDroppedText += strEnglishWords(shtCounter) + "|"

            Next

            ' Only the word list loses its final bar, so the combined alternation reads
            ' "20|...|1|one|...|twenty" with no empty branch; strPeriodEndingAllowances later
            ' starts with its own bar for the same reason.
            strEnglishWordsFromLastDroppedText = strEnglishWordsFromLastDroppedText.Substring(0, strEnglishWordsFromLastDroppedText.Length - 1)

            'First regular expression (always used).
            Dim strSimpleReplacement As String = "(((\n|\r|new\sline\s|new\sparagraph\s|paragraph\s))((number|#)\s*(" + strNumbersFromLastDroppedText + strEnglishWordsFromLastDroppedText + ")(\.\s|\s|\.)(\s[a-zA-Z]?)?))|((next\snumber|number\snext)\s?[a-m-o-zA-M-O-Z]?)"

            ' The pattern above has ten groups. Group 3 is the line command or break, 5 is
            ' "number" or "#", 6 is the number token, 7 is the separator after it and 8 an
            ' optional space and letter; the second alternative, groups 9 and 10, catches "next
            ' number" or "number next". The working copy gets a trailing space so a number at the
            ' very end still has the separator that group 7 requires.
            Dim strDroppedTextWithSeparator As String = v_strTranscribedText + " "

            ' CompareMethod.Text makes the match case-insensitive, so any casing of "new line"
            ' becomes lowercase in both copies, which the later exact StartsWith and Replace tests
            ' for "new line" depend on.
            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "New line", "new line", , , CompareMethod.Text)

            v_strTranscribedText = Replace(v_strTranscribedText, "New line", "new line", , , CompareMethod.Text)

            ' Guards the String method calls that follow, which would throw on Nothing.
            If v_strTranscribedText Is Nothing Then
                v_strTranscribedText = ""
            End If

            ' A leading "1. " at the start of a document or of a line is turned into a "#1" marker
            ' so the "#" handling below treats it as the start of a list; e.g. "1. Milk" becomes
            ' "#1 Milk " in the working copy.
            If m_strLastDroppedTextContext = "" Or m_strLastDroppedTextContext.EndsWith(vbLf) Or m_strLastDroppedTextContext.EndsWith(vbCr) Or m_strLastDroppedTextContext.EndsWith(vbCrLf) Or strDroppedTextWithSeparator.StartsWith(vbLf) Then

                If strDroppedTextWithSeparator.StartsWith(vbLf + "1. ") Or strDroppedTextWithSeparator.StartsWith("1. ") Then

                    strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "1.", "#1", , 1)
                    v_strTranscribedText = Replace(v_strTranscribedText, "1.", "#1", , 1)

                    ' Only that leading "1." is replaced, so "11." or "21." later in the text stays.
                    ' A doubled mark "##1" is collapsed.
                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Replace("##1", "#1")
                    v_strTranscribedText = v_strTranscribedText.Replace("##1", "#1")

                End If

            End If

            ' Handles a "1" that arrived in the previous call, now followed by ". ". Trace: ".
            ' eggs " gets "#1" inserted, giving "#1. eggs ", and the next replace turns it into
            ' "1. eggs ". The backspace of 1 covers the lone "1" already in the context, and the
            ' counter is set to 1.
            If m_strLastDroppedTextContext = "1" And strDroppedTextWithSeparator.StartsWith(". ") Then

                shtCharactersToBackSpace = 1
                strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "#1")
                v_strTranscribedText = v_strTranscribedText.Insert(0, "#1")
                strDroppedTextWithSeparator = strDroppedTextWithSeparator.Replace("#1.", "1.")
                v_strTranscribedText = v_strTranscribedText.Replace("#1.", "1.")
                m_shtEnumerationCounter = 1

            End If

            'When client strips away the "#", assume now it is Line Separator since it sounds like a Number
            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, vbCr + "# ", vbCr & "number ", , 1, CompareMethod.Text)
            ' Only the first "# " after a carriage return or line feed is rewritten (count 1); any
            ' others fall to the regular expressions that follow.
            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, vbLf + "# ", vbLf & "number ", , 1, CompareMethod.Text)

            ' Matches two line feeds and a "#" not followed by a letter, so "\n\n#3" becomes
            ' "\n\nnumber 3" while a tag such as "\n\n#notes" is left alone.
            Dim strNewParagraphSeparator As String = "(\n\n#(?![A-Za-z]))"

            Dim rgNewParagraphSeparator As New Regex(strNewParagraphSeparator)

            strDroppedTextWithSeparator = rgNewParagraphSeparator.Replace(strDroppedTextWithSeparator, vbLf & vbLf & "number ")

            ' Same rule after a single line feed; a "\n\n#" already rewritten above no longer
            ' holds a "#", so it is not changed twice.
            Dim strNewLineSeparator As String = "(\n#(?![A-Za-z]))"

            Dim rgNewLineSeparator As New Regex(strNewLineSeparator)

            strDroppedTextWithSeparator = rgNewLineSeparator.Replace(strDroppedTextWithSeparator, vbLf & "number ")

            Dim blnKeepHashSign As Boolean

            ' At the very start of a document a leading "#" becomes "number" unless a letter or
            ' another "#" follows it: "# 3 eggs" and "#3 eggs" both become "number 3 eggs", while
            ' "#tag" and "##" keep the sign. After the "# " replace the text starts with "number",
            ' whose second character is a letter, so the second replace does not run as well.
            If m_strLastDroppedTextContext = "" And strDroppedTextWithSeparator.StartsWith("#") Then

                strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "# ", "number ", , 1, CompareMethod.Text)
                blnKeepHashSign = False

                If strDroppedTextWithSeparator.Length > 1 Then

                    ' Asc ranges 65-90 and 97-122 are the ASCII capital and lowercase letters.
                    If Asc(strDroppedTextWithSeparator.Substring(1, 1)) >= 65 And Asc(strDroppedTextWithSeparator.Substring(1, 1)) <= 90 Or Asc(strDroppedTextWithSeparator.Substring(1, 1)) >= 97 And Asc(strDroppedTextWithSeparator.Substring(1, 1)) <= 122 Or strDroppedTextWithSeparator.Substring(1, 1) = "#" Then

                        blnKeepHashSign = True

                    End If

                End If

                If blnKeepHashSign = False Then

                    strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "#", "number ", , 1, CompareMethod.Text)

                End If

            End If

            ' With no preceding context, a leading "number too", "number to" or "number for" has
            ' its homophone swapped for a digit. "too" is tested first because "number too" also
            ' starts with "number to", and replacing "to" first would leave "2o".
            If m_strLastDroppedTextContext = "" Then

                If strDroppedTextWithSeparator.ToLower.StartsWith("number too") Then

                    strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "too", "2", , 1, CompareMethod.Text)
                    v_strTranscribedText = Replace(v_strTranscribedText, "too", "2", , 1, CompareMethod.Text)

                ElseIf strDroppedTextWithSeparator.ToLower.StartsWith("number to") Then

                    strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "to", "2", , 1, CompareMethod.Text)
                    v_strTranscribedText = Replace(v_strTranscribedText, "to", "2", , 1, CompareMethod.Text)

                ElseIf strDroppedTextWithSeparator.ToLower.StartsWith("number for") Then

                    strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "for", "4", , 1, CompareMethod.Text)
                    v_strTranscribedText = Replace(v_strTranscribedText, "for", "4", , 1, CompareMethod.Text)

                End If

            End If

            If m_strLastDroppedTextContext = "" Then

                ' At document start a leading "know" becomes "no", with a separate branch so the
                ' capital form keeps its capital; the \b stops a longer word that begins with
                ' those letters from matching.
                If Regex.IsMatch(strDroppedTextWithSeparator, "^know\b") Then

                    strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "know", "no", , 1, CompareMethod.Text)
                    v_strTranscribedText = Replace(v_strTranscribedText, "know", "no", , 1, CompareMethod.Text)

                ElseIf Regex.IsMatch(strDroppedTextWithSeparator, "^Know\b") Then

                    strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "Know", "No", , 1, CompareMethod.Text)
                    v_strTranscribedText = Replace(v_strTranscribedText, "Know", "No", , 1, CompareMethod.Text)

                End If

            End If

            ' When the context ends with "next", a leading "#" or " #" followed by a digit is
            ' spelled out as "number ", so the pair "next" + "number" can be recognised by the
            ' rejoin branches below; e.g. " #4 apples" becomes " number 4 apples". Binary
            ' comparison matches only the literal sign.
            If m_strLastDroppedTextContext.Trim.ToLower.EndsWith("next") Then

                If v_strTranscribedText.StartsWith(" #") Then

                    If v_strTranscribedText.Length > 2 Then

                        If IsNumericNonLanguageSpecific(v_strTranscribedText.Substring(2, 1)) Then

                            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "#", "number ", , 1, CompareMethod.Binary)
                            v_strTranscribedText = Replace(v_strTranscribedText, "#", "number ", , 1, CompareMethod.Binary)

                        End If

                    End If

                ElseIf v_strTranscribedText.StartsWith("#") Then

                    If v_strTranscribedText.Length > 1 Then

                        If IsNumericNonLanguageSpecific(v_strTranscribedText.Substring(1, 1)) Then

                            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "#", "number ", , 1, CompareMethod.Binary)
                            v_strTranscribedText = Replace(v_strTranscribedText, "#", "number ", , 1, CompareMethod.Binary)

                        End If

                    End If

                End If

            End If

            ' A context ending "next #" followed now by a number means the marker's sign came in
            ' the previous call. "next number " is prepended, e.g. "3 rolls" becomes "next number
            ' 3 rolls ", and the backspace of 6 covers the six characters "next #".
            If m_strLastDroppedTextContext.Trim.ToLower.EndsWith("next #") Then

                If v_strTranscribedText.Length > 1 Then

                    If IsNumericNonLanguageSpecific(v_strTranscribedText.Substring(0, 1)) Then

                        shtCharactersToBackSpace = 6
                        v_strTranscribedText = v_strTranscribedText.Insert(0, "next number ")
                        strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "next number ")

                    End If

                End If
            End If

            'Replace ending "next number." "number next." "next number period" "number next period" "next number period". etc.
            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "next number.", "next number", , , CompareMethod.Text)
            ' Because the comparison ignores case, any casing of these phrases is replaced by the
            ' lowercase form, which the later exact-case checks for "next number" expect.
            v_strTranscribedText = Replace(v_strTranscribedText, "next number.", "next number", , , CompareMethod.Text)

            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "number next.", "number next", , , CompareMethod.Text)
            v_strTranscribedText = Replace(v_strTranscribedText, "number next.", "number next", , , CompareMethod.Text)

            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "next number period", "next number", , , CompareMethod.Text)
            v_strTranscribedText = Replace(v_strTranscribedText, "next number period", "next number", , , CompareMethod.Text)

            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "number next period", "number next", , , CompareMethod.Text)
            v_strTranscribedText = Replace(v_strTranscribedText, "number next period", "number next", , , CompareMethod.Text)

            'Replace instances of "next" or "number" with "." (i.e. number. next. next number. etc. )
            If m_strLastDroppedTextContext.ToLower.EndsWith("number") And strDroppedTextWithSeparator.Trim.ToLower.StartsWith("next.") Then

                ' Count 1 removes only the period after the leading "next"; e.g. context "...
                ' number" with text "next. Bread" gives "next Bread".
                strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "next.", "next", , 1, CompareMethod.Text)
                v_strTranscribedText = Replace(v_strTranscribedText, "next.", "next", , 1, CompareMethod.Text)

            End If

            If m_strLastDroppedTextContext.ToLower.EndsWith("next") And strDroppedTextWithSeparator.Trim.ToLower.StartsWith("number.") Then

                strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "number.", "number", , 1, CompareMethod.Text)
                v_strTranscribedText = Replace(v_strTranscribedText, "number.", "number", , 1, CompareMethod.Text)

            End If

            'Replace instances of "next" or "number" with "period"
            If m_strLastDroppedTextContext.ToLower.EndsWith("number") And strDroppedTextWithSeparator.Trim.ToLower.StartsWith("next period") Then

                strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "next period", "next", , 1, CompareMethod.Text)
                v_strTranscribedText = Replace(v_strTranscribedText, "next period", "next", , 1, CompareMethod.Text)

            End If

            If m_strLastDroppedTextContext.ToLower.EndsWith("next") And strDroppedTextWithSeparator.Trim.ToLower.StartsWith("number period") Then

                strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "number period", "number", , 1, CompareMethod.Text)
                v_strTranscribedText = Replace(v_strTranscribedText, "number period", "number", , 1, CompareMethod.Text)

            End If

            ' A period arriving right after a written marker such as "7. " or "7.  " is removed so
            ' the marker is not followed by a second period; a working copy that is only "." is
            ' emptied outright.
            For shtCount As Int16 = 1 To 20

                If (m_strLastDroppedTextContext.EndsWith(shtCount.ToString & ". ") Or m_strLastDroppedTextContext.EndsWith(shtCount.ToString & ".  ")) And strDroppedTextWithSeparator.StartsWith(".") Then

                    If strDroppedTextWithSeparator = "." Then

                        strDroppedTextWithSeparator = ""

                    Else

                        strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, ".", "", , 1, CompareMethod.Text)
                        v_strTranscribedText = Replace(v_strTranscribedText, ".", "", , 1, CompareMethod.Text)

                    End If

                End If

            Next

            Dim shtCounter2 As Int16

            ' When the context ends with a line feed and "#", and the new text starts with a
            ' number from 1 to 20 and a period, the backspace of 1 covers that "#" so the digits
            ' stand alone at the start of the line; every match gives the same count, so the loop
            ' stops at the first.
            If m_strLastDroppedTextContext.EndsWith(vbLf & "#") Then

                'Remove the number sign so it doesn't change into "number"
                For shtCounter2 = 1 To 20

                    If strDroppedTextWithSeparator.StartsWith(shtCounter2 & ".") Then

                        shtCharactersToBackSpace = 1
                        Exit For

                    End If

                Next

            End If

            ' A "#N." marker at the start loses its "#" in both copies and sets the counter to N.
            ' "#12." does not satisfy the test for 1 because its third character is "2", so only
            ' the exact number fires.
            For shtCount As Int16 = 1 To 20

                'Remove any "#" signs that don't get removed in the main regular expression.
                If strDroppedTextWithSeparator.StartsWith("#" & shtCount & ".") Then

                    strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "#", "", , 1, CompareMethod.Text)
                    v_strTranscribedText = Replace(v_strTranscribedText, "#", "", , 1, CompareMethod.Text)
                    m_shtEnumerationCounter = shtCount

                End If

            Next

            ' Likewise the word "period", with or without a leading space, is dropped right after
            ' a written marker; e.g. context "2. " with text " period" leaves only a space, which
            ' the blank-text check below turns into an empty result.
            For shtCount As Int16 = 1 To 20

                If (m_strLastDroppedTextContext.EndsWith(shtCount.ToString & ". ") Or m_strLastDroppedTextContext.EndsWith(shtCount.ToString & ".  ")) And (strDroppedTextWithSeparator.StartsWith("period") Or strDroppedTextWithSeparator.StartsWith(" period")) Then

                    If strDroppedTextWithSeparator.StartsWith(" ") Then

                        strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, " period", "", , 1, CompareMethod.Text)
                        v_strTranscribedText = Replace(v_strTranscribedText, " period", "", , 1, CompareMethod.Text)

                    Else

                        strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "period", "", , 1, CompareMethod.Text)
                        v_strTranscribedText = Replace(v_strTranscribedText, "period", "", , 1, CompareMethod.Text)

                    End If

                End If

            Next

            'If there is nothing dropped into the para, do not replace the previous numbers.
            If strDroppedTextWithSeparator.Trim = "" And strDroppedTextWithSeparator.Contains(vbLf) = False Then

                ' An empty text with 0 to back-space leaves the document as it is.
                Dim objRet As New EnumerationReturnValues

                objRet.strText = ""

                objRet.shtCharactersToBackSpace = 0

                Return objRet

            End If

            'Prevent a situation like pressing period and then saying "period" would result in "number"
            If m_strLastDroppedTextContext.Trim.EndsWith(".") And (strDroppedTextWithSeparator.ToLower = "period" Or strDroppedTextWithSeparator = ".") Then

                Dim objRet As New EnumerationReturnValues

                objRet.strText = ""

                objRet.shtCharactersToBackSpace = 0

                Return objRet

            End If

            ' The chain below rejoins a command split across two calls. When the context ends with
            ' the first word and the new text starts with the second, the first word is prepended
            ' and the count is set to the length of the tail it repeats: "next" 4, "next " 5,
            ' "number" 6, "number " 7. Only one branch runs. A branch inserts without a space when
            ' the text already starts with one.
            If m_strLastDroppedTextContext.ToLower.EndsWith("next") And strDroppedTextWithSeparator.Trim.ToLower.StartsWith("number") Then

                If strDroppedTextWithSeparator.StartsWith(" ") Then

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "next")
                    v_strTranscribedText = v_strTranscribedText.Insert(0, "next")

                Else

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "next ")
                    v_strTranscribedText = v_strTranscribedText.Insert(0, "next ")

                End If

                shtCharactersToBackSpace = 4

            ElseIf m_strLastDroppedTextContext.ToLower.EndsWith("number") And strDroppedTextWithSeparator.Trim.ToLower.StartsWith("next") Then

                If strDroppedTextWithSeparator.StartsWith(" ") Then

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "number")
                    v_strTranscribedText = v_strTranscribedText.Insert(0, "number")

                Else

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "number ")
                    v_strTranscribedText = v_strTranscribedText.Insert(0, "number ")

                End If

                shtCharactersToBackSpace = 6

            ElseIf m_strLastDroppedTextContext.ToLower.EndsWith("next ") And strDroppedTextWithSeparator.Trim.ToLower.StartsWith("number") Then

                If strDroppedTextWithSeparator.StartsWith(" ") Then

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "next")
                    v_strTranscribedText = v_strTranscribedText.Insert(0, "next")

                Else

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "next ")
                    v_strTranscribedText = v_strTranscribedText.Insert(0, "next ")

                End If

                shtCharactersToBackSpace = 5

            ElseIf m_strLastDroppedTextContext.ToLower.EndsWith("number ") And strDroppedTextWithSeparator.Trim.ToLower.StartsWith("next") Then

                If strDroppedTextWithSeparator.StartsWith(" ") Then

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "number")
                    v_strTranscribedText = v_strTranscribedText.Insert(0, "number")

                Else

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "number ")
                    v_strTranscribedText = v_strTranscribedText.Insert(0, "number ")

                End If

                shtCharactersToBackSpace = 7

            ElseIf m_strLastDroppedTextContext.ToLower.EndsWith("new ") And (strDroppedTextWithSeparator.Trim.ToLower.StartsWith("line ") Or strDroppedTextWithSeparator.Trim.ToLower = "line") Then

                If strDroppedTextWithSeparator.StartsWith(" ") Then

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "new")
                    v_strTranscribedText = v_strTranscribedText.Insert(0, "new")

                Else

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "new ")
                    v_strTranscribedText = v_strTranscribedText.Insert(0, "new ")

                End If

                shtCharactersToBackSpace = 4

            ElseIf m_strLastDroppedTextContext.ToLower.EndsWith("new") And (strDroppedTextWithSeparator.Trim.ToLower.StartsWith("line ") Or strDroppedTextWithSeparator.Trim.ToLower = "line") Then

                If strDroppedTextWithSeparator.StartsWith(" ") Then

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "new")
                    v_strTranscribedText = v_strTranscribedText.Insert(0, "new")

                Else

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "new ")
                    v_strTranscribedText = v_strTranscribedText.Insert(0, "new ")

                End If

                shtCharactersToBackSpace = 3

            ElseIf m_strLastDroppedTextContext.ToLower.EndsWith("next ") And (strDroppedTextWithSeparator.Trim.ToLower.StartsWith("line ") Or strDroppedTextWithSeparator.Trim.ToLower = "line") Then

                If strDroppedTextWithSeparator.StartsWith(" ") Then

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "new")
                    v_strTranscribedText = v_strTranscribedText.Insert(0, "new")

                Else

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "new ")
                    v_strTranscribedText = v_strTranscribedText.Insert(0, "new ")

                End If

                shtCharactersToBackSpace = 5

            ElseIf m_strLastDroppedTextContext.ToLower.EndsWith("next") And (strDroppedTextWithSeparator.Trim.ToLower.StartsWith("line ") Or strDroppedTextWithSeparator.Trim.ToLower = "line") Then

                If strDroppedTextWithSeparator.StartsWith(" ") Then

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "new")
                    v_strTranscribedText = v_strTranscribedText.Insert(0, "new")

                Else

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "new ")
                    v_strTranscribedText = v_strTranscribedText.Insert(0, "new ")

                End If

                shtCharactersToBackSpace = 4

            ElseIf m_strLastDroppedTextContext.ToLower.EndsWith("new") And (strDroppedTextWithSeparator.Trim.ToLower.StartsWith("new line ") Or strDroppedTextWithSeparator.Trim.ToLower = "new line") Then

                shtCharactersToBackSpace = 3

            ElseIf m_strLastDroppedTextContext.ToLower.EndsWith("next") And (strDroppedTextWithSeparator.Trim.ToLower.StartsWith("new line ") Or strDroppedTextWithSeparator.Trim.ToLower = "new line") Then

                shtCharactersToBackSpace = 4

            ElseIf m_strLastDroppedTextContext.ToLower.EndsWith(". #") Or m_strLastDroppedTextContext.ToLower.EndsWith("! #") Or m_strLastDroppedTextContext.ToLower.EndsWith("? #") Or m_strLastDroppedTextContext.ToLower.EndsWith(": #") Or m_strLastDroppedTextContext.ToLower.EndsWith(vbLf & "#") Or m_strLastDroppedTextContext.ToLower.EndsWith(vbCr & "#") Then

                If strDroppedTextWithSeparator.StartsWith(" ") Then

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "number")
                    v_strTranscribedText = v_strTranscribedText.Insert(0, "number")

                Else

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "number ")
                    v_strTranscribedText = v_strTranscribedText.Insert(0, "number ")

                End If

                shtCharactersToBackSpace = 1

            ElseIf m_strLastDroppedTextContext.ToLower.EndsWith(". # ") Or m_strLastDroppedTextContext.ToLower.EndsWith("! # ") Or m_strLastDroppedTextContext.ToLower.EndsWith("? # ") Or m_strLastDroppedTextContext.ToLower.EndsWith(": # ") Or m_strLastDroppedTextContext.ToLower.EndsWith(vbLf & "# ") Or m_strLastDroppedTextContext.ToLower.EndsWith(vbCr & "# ") Then

                If strDroppedTextWithSeparator.StartsWith(" ") Then

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "number")
                    v_strTranscribedText = v_strTranscribedText.Insert(0, "number")

                Else

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "number ")
                    v_strTranscribedText = v_strTranscribedText.Insert(0, "number ")

                End If

                shtCharactersToBackSpace = 2

            ElseIf m_strLastDroppedTextContext.ToLower.EndsWith(". number") Or m_strLastDroppedTextContext.ToLower.EndsWith("! number") Or m_strLastDroppedTextContext.ToLower.EndsWith("? number") Or m_strLastDroppedTextContext.ToLower.EndsWith(": number") Or m_strLastDroppedTextContext.ToLower.EndsWith(vbLf & "number") Or m_strLastDroppedTextContext.ToLower.EndsWith(vbCr & "number") Then

                If strDroppedTextWithSeparator.StartsWith(" ") Then

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "number")
                    v_strTranscribedText = v_strTranscribedText.Insert(0, "number")

                Else

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "number ")
                    v_strTranscribedText = v_strTranscribedText.Insert(0, "number ")

                End If

                If m_strLastDroppedTextContext.ToLower.EndsWith(vbLf & "number ") Or m_strLastDroppedTextContext.ToLower.EndsWith(vbLf & "number") Then

                    shtCharactersToBackSpace = 7

                Else

                    shtCharactersToBackSpace = 6

                End If

            ElseIf m_strLastDroppedTextContext.ToLower.EndsWith(". number ") Or m_strLastDroppedTextContext.ToLower.EndsWith("! number ") Or m_strLastDroppedTextContext.ToLower.EndsWith("? number ") Or m_strLastDroppedTextContext.ToLower.EndsWith(": number ") Or m_strLastDroppedTextContext.ToLower.EndsWith(vbLf & "number ") Or m_strLastDroppedTextContext.ToLower.EndsWith(vbCr & "number ") Then

                If strDroppedTextWithSeparator.StartsWith(" ") Then

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "number")
                    v_strTranscribedText = v_strTranscribedText.Insert(0, "number")

                Else

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "number ")
                    v_strTranscribedText = v_strTranscribedText.Insert(0, "number ")

                End If

                ' 8 covers "number " plus the line feed before it; 7 covers "number " alone.
                If m_strLastDroppedTextContext.ToLower.EndsWith(vbLf & "number ") Or m_strLastDroppedTextContext.ToLower.EndsWith(vbLf & "number") Then

                    shtCharactersToBackSpace = 8

                Else

                    shtCharactersToBackSpace = 7

                End If

            End If

            ' A context that is only the word "number" is re-sent with the new text unless the
            ' text already starts with "number", which also keeps this from doubling a prefix the
            ' chain above added.
            If m_strLastDroppedTextContext.ToLower.Trim = "number" And Not strDroppedTextWithSeparator.StartsWith("number") Then

                strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, "number ")
                v_strTranscribedText = v_strTranscribedText.Insert(0, "number ")

                shtCharactersToBackSpace = 6

            End If

            ' Homophones of two and four after a line or paragraph command are written as words so
            ' the number-word alternation can match them. Each "too" line comes before its "to"
            ' line, since "number too" also contains "number to" and would otherwise become
            ' "number twoo". A raw line feed or carriage return before "number" is rewritten into
            ' the text command "new line", which the main pattern accepts as a line command.
            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "new line number too", "new line number two", , 1, CompareMethod.Text)
            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "new line number to", "new line number two", , 1, CompareMethod.Text)
            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "new line number for", "new line number four", , 1, CompareMethod.Text)

            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, vbLf & vbLf & "number too", "new line number two", , 1, CompareMethod.Text)
            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, vbLf & vbLf & "number to", "new line number two", , 1, CompareMethod.Text)
            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, vbLf & vbLf & "number for", "new line number four", , 1, CompareMethod.Text)

            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, vbLf & vbLf & "Number too", "new line number two", , 1, CompareMethod.Text)
            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, vbLf & vbLf & "Number to", "new line number two", , 1, CompareMethod.Text)
            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, vbLf & vbLf & "Number for", "new line number four", , 1, CompareMethod.Text)

            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, vbLf & "number too", "new line number two", , 1, CompareMethod.Text)
            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, vbLf & "number to", "new line number two", , 1, CompareMethod.Text)
            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, vbLf & "number for", "new line number four", , 1, CompareMethod.Text)

            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, vbLf & "Number too", "new line number two", , 1, CompareMethod.Text)
            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, vbLf & "Number to", "new line number two", , 1, CompareMethod.Text)
            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, vbLf & "Number for", "new line number four", , 1, CompareMethod.Text)

            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "new paragraph number too", "new paragraph number two", , 1, CompareMethod.Text)
            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "new paragraph number to", "new paragraph number two", , 1, CompareMethod.Text)
            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "new paragraph number for", "new paragraph number four", , 1, CompareMethod.Text)

            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "paragraph number too", "paragraph number two", , 1, CompareMethod.Text)
            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "paragraph number to", "paragraph number two", , 1, CompareMethod.Text)
            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "paragraph number for", "paragraph number four", , 1, CompareMethod.Text)

            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, vbCr & "number too", "new line number two", , 1, CompareMethod.Text)
            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, vbCr & "number to", "new line number two", , 1, CompareMethod.Text)
            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, vbCr & "number for", "new line number four", , 1, CompareMethod.Text)

            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, vbCr & "Number too", "new line number two", , 1, CompareMethod.Text)
            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, vbCr & "Number to", "new line number two", , 1, CompareMethod.Text)
            strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, vbCr & "Number for", "new line number four", , 1, CompareMethod.Text)

            ' The "#" conversions applied earlier to the working copy are now repeated on
            ' v_strTranscribedText, which the patterns below are matched against, so the patterns
            ' see the same markers.
            v_strTranscribedText = Replace(v_strTranscribedText, vbCr & "# ", vbCr & "number ", , 1, CompareMethod.Text)
            v_strTranscribedText = Replace(v_strTranscribedText, vbLf & "# ", vbLf & "number ", , 1, CompareMethod.Text)

            v_strTranscribedText = rgNewParagraphSeparator.Replace(v_strTranscribedText, vbLf & vbLf & "number ")

            v_strTranscribedText = rgNewLineSeparator.Replace(v_strTranscribedText, vbLf & "number ")

            ' Mirrors the start-of-document "#" rule above for this copy.
            If m_strLastDroppedTextContext = "" And v_strTranscribedText.StartsWith("#") Then

                v_strTranscribedText = Replace(v_strTranscribedText, "# ", "number ", , 1, CompareMethod.Text)
                blnKeepHashSign = False

                If v_strTranscribedText.Length > 1 Then

                    If Asc(v_strTranscribedText.Substring(1, 1)) >= 65 And Asc(v_strTranscribedText.Substring(1, 1)) <= 90 Or Asc(v_strTranscribedText.Substring(1, 1)) >= 97 And Asc(v_strTranscribedText.Substring(1, 1)) <= 122 Or v_strTranscribedText.Substring(1, 1) = "#" Then

                        blnKeepHashSign = True

                    End If

                End If

                If blnKeepHashSign = False Then

                    v_strTranscribedText = Replace(v_strTranscribedText, "#", "number ", , 1, CompareMethod.Text)

                End If

            End If

            ' Mirrors the homophone rewrites above for this copy; count 1 again limits each to the
            ' first occurrence.
            v_strTranscribedText = Replace(v_strTranscribedText, "new line number too", "new line number two", , 1, CompareMethod.Text)
            v_strTranscribedText = Replace(v_strTranscribedText, "new line number to", "new line number two", , 1, CompareMethod.Text)
            v_strTranscribedText = Replace(v_strTranscribedText, "new line number for", "new line number four", , 1, CompareMethod.Text)

            v_strTranscribedText = Replace(v_strTranscribedText, vbLf & vbLf & "number too", "new line number two", , 1, CompareMethod.Text)
            v_strTranscribedText = Replace(v_strTranscribedText, vbLf & vbLf & "number to", "new line number two", , 1, CompareMethod.Text)
            v_strTranscribedText = Replace(v_strTranscribedText, vbLf & vbLf & "number for", "new line number four", , 1, CompareMethod.Text)

            v_strTranscribedText = Replace(v_strTranscribedText, vbLf & vbLf & "Number too", "new line number two", , 1, CompareMethod.Text)
            v_strTranscribedText = Replace(v_strTranscribedText, vbLf & vbLf & "Number to", "new line number two", , 1, CompareMethod.Text)
            v_strTranscribedText = Replace(v_strTranscribedText, vbLf & vbLf & "Number for", "new line number four", , 1, CompareMethod.Text)

            v_strTranscribedText = Replace(v_strTranscribedText, vbLf & "number too", "new line number two", , 1, CompareMethod.Text)
            v_strTranscribedText = Replace(v_strTranscribedText, vbLf & "number to", "new line number two", , 1, CompareMethod.Text)
            v_strTranscribedText = Replace(v_strTranscribedText, vbLf & "number for", "new line number four", , 1, CompareMethod.Text)

            v_strTranscribedText = Replace(v_strTranscribedText, vbLf & "Number too", "new line number two", , 1, CompareMethod.Text)
            v_strTranscribedText = Replace(v_strTranscribedText, vbLf & "Number to", "new line number two", , 1, CompareMethod.Text)
            v_strTranscribedText = Replace(v_strTranscribedText, vbLf & "Number for", "new line number four", , 1, CompareMethod.Text)

            v_strTranscribedText = Replace(v_strTranscribedText, "new paragraph number too", "new paragraph number two", , 1, CompareMethod.Text)
            v_strTranscribedText = Replace(v_strTranscribedText, "new paragraph number to", "new paragraph number two", , 1, CompareMethod.Text)
            v_strTranscribedText = Replace(v_strTranscribedText, "new paragraph number for", "new paragraph number four", , 1, CompareMethod.Text)

            v_strTranscribedText = Replace(v_strTranscribedText, "paragraph number too", "paragraph number two", , 1, CompareMethod.Text)
            v_strTranscribedText = Replace(v_strTranscribedText, "paragraph number to", "paragraph number two", , 1, CompareMethod.Text)
            v_strTranscribedText = Replace(v_strTranscribedText, "paragraph number for", "paragraph number four", , 1, CompareMethod.Text)

            v_strTranscribedText = Replace(v_strTranscribedText, vbCr & "number too", "new line number two", , 1, CompareMethod.Text)
            v_strTranscribedText = Replace(v_strTranscribedText, vbCr & "number to", "new line number two", , 1, CompareMethod.Text)
            v_strTranscribedText = Replace(v_strTranscribedText, vbCr & "number for", "new line number four", , 1, CompareMethod.Text)

            v_strTranscribedText = Replace(v_strTranscribedText, vbCr & "Number too", "new line number two", , 1, CompareMethod.Text)
            v_strTranscribedText = Replace(v_strTranscribedText, vbCr & "Number to", "new line number two", , 1, CompareMethod.Text)
            v_strTranscribedText = Replace(v_strTranscribedText, vbCr & "Number for", "new line number four", , 1, CompareMethod.Text)

            Dim blnIsNewParagraph As Boolean = False
            Dim strEnteredHashMark As String = ""
            ' Appended to the number alternation so "number to", "number too" and "number for"
            ' also count as markers in mid-text; its leading bar joins it to the word list, which
            ' had its last bar removed.
            Dim strPeriodEndingAllowances As String = "|to|too|for"

            Dim strEnumeration As String

            ' This pattern finds "number" or "#" with a number token that is not preceded by a
            ' line break or one of the listed line commands, that is, a marker in the middle of
            ' the text. With m_blnAutoNumberedListAfterPeriod set it also accepts ". ", "? ", "! "
            ' or ": " before the marker, and that punctuation becomes part of the match.
            If m_blnAutoNumberedListAfterPeriod = True Then

                strEnumeration = "((((?<!\n|\r|new\sline\s|new\sparagraph\s|paragraph\s|tylenol\s)))((\.\s(number|#)|\?\s(number|#)|\!\s(number|#)|\:\s(number|#)|(number|#))\s*(" + strNumbersFromLastDroppedText + strEnglishWordsFromLastDroppedText + strPeriodEndingAllowances + ")(\.\s|\s|\.)(\s[a-zA-Z]?)?))"

            Else

                strEnumeration = "((((?<!\n|\r|new\sline\s|new\sparagraph\s|paragraph\s|tylenol\s)))(((number|#))\s*(" + strNumbersFromLastDroppedText + strEnglishWordsFromLastDroppedText + strPeriodEndingAllowances + ")(\.\s|\s|\.)(\s[a-zA-Z]?)?))"

            End If

            ' The matches come from the string as it was when the loop began; edits inside the
            ' loop reassign the variables and do not change the match list.
            For Each CurrentMatch As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(v_strTranscribedText + " ", strEnumeration, Text.RegularExpressions.RegexOptions.IgnoreCase)

                strEnteredHashMark = CurrentMatch.Value.ToString

                ' Unless the marker holds "#", any "N." inside it becomes "N" in both copies, e.g.
                ' "number 3. " becomes "number 3 "; strT keeps the previous form so the copies can
                ' be found and updated.
                For shtCount As Int16 = 1 To 20

                    Dim strT As String = ""

                    strT = strEnteredHashMark

                    If strEnteredHashMark.Contains("#") = False Then

                        strEnteredHashMark = Replace(strEnteredHashMark, shtCount.ToString & ".", shtCount.ToString, , 1, CompareMethod.Text)
                        strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, strT, strEnteredHashMark, , 1, CompareMethod.Text)
                        v_strTranscribedText = Replace(v_strTranscribedText, strT, strEnteredHashMark, , 1, CompareMethod.Text)

                    End If

                Next

                ' The marker starts a new list line when the text or marker begins with "#" or
                ' "number" and the context ends a sentence, ends in "number" or "#" after a line
                ' break or punctuation, or is just "number". It also does when the marker itself
                ' begins with punctuation and a space, which only the auto-numbering pattern
                ' allows, or with a capital "Number ".
                If (v_strTranscribedText.Trim.StartsWith("#") Or strEnteredHashMark.ToLower.StartsWith("number ")) And (m_strLastDroppedTextContext.Trim.EndsWith(vbLf & "number") Or m_strLastDroppedTextContext.Trim(New Char() {" "c}).EndsWith(vbLf & "Number") Or m_strLastDroppedTextContext.Trim.EndsWith(".") Or m_strLastDroppedTextContext.Trim.EndsWith(". Number") Or m_strLastDroppedTextContext.Trim.EndsWith(". #") Or m_strLastDroppedTextContext.Trim(New Char() {" "c}).EndsWith(vbLf & "#") Or m_strLastDroppedTextContext.Trim.EndsWith("!") Or m_strLastDroppedTextContext.Trim.EndsWith("! Number") Or m_strLastDroppedTextContext.Trim.EndsWith("! #") Or m_strLastDroppedTextContext.Trim.EndsWith("?") Or m_strLastDroppedTextContext.Trim.EndsWith("? Number") Or m_strLastDroppedTextContext.Trim.EndsWith("? #") Or m_strLastDroppedTextContext.Trim.EndsWith(":") Or m_strLastDroppedTextContext.Trim.EndsWith(": Number") Or m_strLastDroppedTextContext.Trim.EndsWith(": #") Or m_strLastDroppedTextContext.Trim = "number") Or (strEnteredHashMark.StartsWith(". ") Or strEnteredHashMark.StartsWith("! ") Or strEnteredHashMark.StartsWith("? ") Or strEnteredHashMark.StartsWith(": ") Or strEnteredHashMark.StartsWith("Number ")) Or (strEnteredHashMark.ToLower.StartsWith("number ") And m_strLastDroppedTextContext.Trim.EndsWith("number")) Then

                    ' With auto-numbering after a period turned off, a marker following sentence
                    ' punctuation is left as written, unless the text begins with a line feed.
                    If m_blnAutoNumberedListAfterPeriod = False And Not v_strTranscribedText.StartsWith(vbLf) And (m_strLastDroppedTextContext.Trim.EndsWith(".") Or m_strLastDroppedTextContext.Trim.EndsWith(". Number") Or m_strLastDroppedTextContext.Trim.EndsWith(". #") Or m_strLastDroppedTextContext.Trim.EndsWith("!") Or m_strLastDroppedTextContext.Trim.EndsWith("! Number") Or m_strLastDroppedTextContext.Trim.EndsWith("! #") Or m_strLastDroppedTextContext.Trim.EndsWith("?") Or m_strLastDroppedTextContext.Trim.EndsWith("? Number") Or m_strLastDroppedTextContext.Trim.EndsWith("? #") Or m_strLastDroppedTextContext.Trim.EndsWith(":") Or m_strLastDroppedTextContext.Trim.EndsWith(": Number") Or m_strLastDroppedTextContext.Trim.EndsWith(": #")) Then


                    Else

                        ' The punctuation captured by the auto-numbering pattern is cut from the
                        ' marker, so only "number ..." gets the "new line" prefix and the
                        ' punctuation stays where it is.
                        If strEnteredHashMark.StartsWith(". ") Then strEnteredHashMark = Replace(strEnteredHashMark, ". ", "", 1, 1, CompareMethod.Binary)
                        If strEnteredHashMark.StartsWith("? ") Then strEnteredHashMark = Replace(strEnteredHashMark, "? ", "", 1, 1, CompareMethod.Binary)
                        If strEnteredHashMark.StartsWith("! ") Then strEnteredHashMark = Replace(strEnteredHashMark, "! ", "", 1, 1, CompareMethod.Binary)
                        If strEnteredHashMark.StartsWith(": ") Then strEnteredHashMark = Replace(strEnteredHashMark, ": ", "", 1, 1, CompareMethod.Binary)

                        ' blnIsNewParagraph records that the marker begins the text (and the
                        ' context does not end with " Number" or " #") or follows a line break; in
                        ' the main loop below the flag usually leads to the line command being
                        ' removed rather than turned into a break.
                        If v_strTranscribedText.StartsWith(strEnteredHashMark) And (m_strLastDroppedTextContext.Trim.EndsWith(" Number") = False And m_strLastDroppedTextContext.Trim.EndsWith(" #") = False) Then

                            blnIsNewParagraph = True

                        End If

                        If m_strLastDroppedTextContext.Trim(New Char() {" "c}).EndsWith(vbLf & "Number") Or m_strLastDroppedTextContext.Trim(New Char() {" "c}).EndsWith(vbLf & "#") Then blnIsNewParagraph = True

                        ' "new line " is put before the marker and homophones become digits, "too"
                        ' before "to" so "too" gives "2" and not "2o"; e.g. "number too " becomes
                        ' "new line number 2 ". The transcribed copy uses the trimmed marker.
                        strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, strEnteredHashMark, "new line " + strEnteredHashMark.Replace("for", "4").Replace("too", "2").Replace("to", "2"))
                        v_strTranscribedText = Replace(v_strTranscribedText, strEnteredHashMark.Trim, "new line " + strEnteredHashMark.Trim.Replace("for", "4").Replace("too", "2").Replace("to", "2"))

                    End If

                End If

            Next

            Dim rgSimpleReplacement As New Regex(strSimpleReplacement, RegexOptions.IgnoreCase)

            Dim blnIsNewPara As Boolean = False

            ' At the start of a document "new paragraph " is prepended to both copies so the main
            ' pattern, which needs a line command before a marker, can match a list begun on the
            ' first line; blnIsNewPara lets the tidy-up below take the prefix or a leading break
            ' back off.
            If m_strLastDroppedTextContext = "" Then

                If v_strTranscribedText.StartsWith("new line") = False And v_strTranscribedText.StartsWith("new paragraph") = False And v_strTranscribedText.StartsWith("paragraph") = False And v_strTranscribedText.StartsWith(vbLf) = False Then

                    v_strTranscribedText = "new paragraph " + v_strTranscribedText

                    strDroppedTextWithSeparator = "new paragraph " + strDroppedTextWithSeparator
                    blnIsNewPara = True

                End If

            End If

            ' A "#" directly after "next" and before digits is spelled out, e.g. "next #5" becomes
            ' "next number 5".
            Dim strNextHash As String = "(next\s)(#[0-9]+)"

            For Each CurrentMatch As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(strDroppedTextWithSeparator, strNextHash, RegexOptions.IgnoreCase)

                strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, CurrentMatch.Value.ToString, CurrentMatch.Value.ToString.Replace("#", "number "), , 1, CompareMethod.Binary)
                v_strTranscribedText = Replace(v_strTranscribedText, CurrentMatch.Value.ToString, CurrentMatch.Value.ToString.Replace("#", "number "), , 1, CompareMethod.Binary)

            Next

            ' After a line break a leading "#N" becomes "N. " and the counter is set to N (index
            ' plus one); e.g. "#12 eggs " becomes "12.  eggs ".
            If m_strLastDroppedTextContext.EndsWith(vbCr) Or m_strLastDroppedTextContext.EndsWith(vbLf) Or m_strLastDroppedTextContext.EndsWith(vbCrLf) Then

                ' Longest numbers first, so "#12" is read as 12 and not as 1 followed by 2.
                For shtCount = strNumbers.Count - 1 To 0 Step -1

                    If strDroppedTextWithSeparator.StartsWith("#" & strNumbers(shtCount)) Then

                        strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "#" & strNumbers(shtCount), strNumbers(shtCount) & ". ", , 1, CompareMethod.Binary)
                        v_strTranscribedText = Replace(v_strTranscribedText, "#" & strNumbers(shtCount), strNumbers(shtCount) & ". ", , 1, CompareMethod.Binary)
                        m_shtEnumerationCounter = shtCount + 1

                    End If

                Next

            End If

            ' If the context ends with a marker "N." on its own line, the new text is capitalised
            ' and the counter set to N. With no space after the period two spaces are added, e.g.
            ' context "\n3." with text "eggs " gives "  Eggs "; after "N. " or "N.  " the text is
            ' only capitalised. The blank check comes first so Substring never runs on an empty
            ' string.
            For shtCounter2 = 0 To strNumbers.Count - 1

                If strDroppedTextWithSeparator.TrimStart.Length = 0 Then

                    Exit For

                End If

                ' When the three characters starting six from the end read as a number and the
                ' character five from the end is not a line break, the value is skipped; the test
                ' does not use the loop value, so when it holds, no N is handled at all.
                If m_strLastDroppedTextContext.Length >= 7 Then

                    If IsNumericNonLanguageSpecific(m_strLastDroppedTextContext.Substring(m_strLastDroppedTextContext.Length - 6, 3)) Then

                        If m_strLastDroppedTextContext.Substring(m_strLastDroppedTextContext.Length - 5, 1) <> vbCrLf And m_strLastDroppedTextContext.Substring(m_strLastDroppedTextContext.Length - 5, 1) <> vbCr And m_strLastDroppedTextContext.Substring(m_strLastDroppedTextContext.Length - 5, 1) <> vbLf Then

                            Continue For

                        End If

                    End If

                End If

                If m_strLastDroppedTextContext.EndsWith(vbLf & strNumbers(shtCounter2) & ".") Or m_strLastDroppedTextContext.EndsWith(vbCr & strNumbers(shtCounter2) & ".") Or m_strLastDroppedTextContext.EndsWith(vbCrLf & strNumbers(shtCounter2) & ".") Or m_strLastDroppedTextContext = strNumbers(shtCounter2) & "." Then

                    strDroppedTextWithSeparator = "  " & strDroppedTextWithSeparator.TrimStart.Substring(0, 1).ToUpper() & strDroppedTextWithSeparator.TrimStart.Substring(1, strDroppedTextWithSeparator.TrimStart.Length - 1)

                    v_strTranscribedText = "  " & v_strTranscribedText.TrimStart.Substring(0, 1).ToUpper() & v_strTranscribedText.TrimStart.Substring(1, v_strTranscribedText.TrimStart.Length - 1)

                    m_shtEnumerationCounter = shtCounter2 + 1

                ElseIf m_strLastDroppedTextContext.EndsWith(vbLf & strNumbers(shtCounter2) & ". ") Or m_strLastDroppedTextContext.EndsWith(vbCr & strNumbers(shtCounter2) & ". ") Or m_strLastDroppedTextContext.EndsWith(vbCrLf & strNumbers(shtCounter2) & ". ") Or m_strLastDroppedTextContext = strNumbers(shtCounter2) & ". " Then

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.TrimStart.Substring(0, 1).ToUpper() & strDroppedTextWithSeparator.TrimStart.Substring(1, strDroppedTextWithSeparator.TrimStart.Length - 1)

                    v_strTranscribedText = v_strTranscribedText.TrimStart.Substring(0, 1).ToUpper() & v_strTranscribedText.TrimStart.Substring(1, v_strTranscribedText.TrimStart.Length - 1)

                    m_shtEnumerationCounter = shtCounter2 + 1

                ElseIf m_strLastDroppedTextContext.EndsWith(vbLf & strNumbers(shtCounter2) & ".  ") Or m_strLastDroppedTextContext.EndsWith(vbCr & strNumbers(shtCounter2) & ".  ") Or m_strLastDroppedTextContext.EndsWith(vbCrLf & strNumbers(shtCounter2) & ".  ") Or m_strLastDroppedTextContext = strNumbers(shtCounter2) & ".  " Then

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.TrimStart.Substring(0, 1).ToUpper() & strDroppedTextWithSeparator.TrimStart.Substring(1, strDroppedTextWithSeparator.TrimStart.Length - 1)

                    v_strTranscribedText = v_strTranscribedText.TrimStart.Substring(0, 1).ToUpper() & v_strTranscribedText.TrimStart.Substring(1, v_strTranscribedText.TrimStart.Length - 1)

                    m_shtEnumerationCounter = shtCounter2 + 1

                End If

            Next

            ' The main pass runs the first pattern over the transcribed copy and writes each
            ' rewritten match into the working copy. shtNumberOfMatches is raised before it is
            ' tested, so the "> 0" tests below hold for every match.
            Dim shtNumberOfMatches As Int16 = 0

            For Each CurrentMatch As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(v_strTranscribedText + " ", strSimpleReplacement, RegexOptions.IgnoreCase)

                Dim strCurrentMatch As String = CurrentMatch.Value.ToString

                shtNumberOfMatches += 1

                ' As in the earlier loop, "N." inside the match becomes "N" in both copies; this
                ' is why the final write-back looks for the match text with its periods removed.
                For shtCount As Int16 = 1 To 20

                    Dim strT As String = strCurrentMatch

                    strCurrentMatch = Replace(strCurrentMatch, shtCount.ToString & ".", shtCount.ToString, , 1, CompareMethod.Text)
                    strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, strT, strCurrentMatch, , 1, CompareMethod.Text)
                    v_strTranscribedText = Replace(v_strTranscribedText, strT, strCurrentMatch, , 1, CompareMethod.Text)

                Next

                ' While the text is not a new paragraph and the context does not end on a line
                ' break, the line command becomes a real break: a paragraph command gives a
                ' carriage return and "new line" gives CR+LF.
                If blnIsNewParagraph = False And m_strLastDroppedTextContext.EndsWith(vbLf) = False And m_strLastDroppedTextContext.EndsWith(vbCr) = False And m_strLastDroppedTextContext.EndsWith(vbCrLf) = False Then

                    strCurrentMatch = strCurrentMatch.Replace("new paragraph ", vbCr) 'Replace the "new paragraph" with the line break.

                    strCurrentMatch = strCurrentMatch.Replace("new line ", vbCrLf) 'Replace the "new line" with the line break.

                    strCurrentMatch = strCurrentMatch.Replace("paragraph ", vbCr) 'Replace the "paragraph" with the line break.

                    strCurrentMatch = strCurrentMatch.Replace("New paragraph ", vbCr) 'Replace the "New paragraph" with the line break.

                    strCurrentMatch = strCurrentMatch.Replace("New line ", vbCrLf) 'Replace the "New line" with the line break.

                    strCurrentMatch = strCurrentMatch.Replace("Paragraph ", vbCr) 'Replace the "Paragraph" with the line break.

                Else

                    ' When the context already ends on a break, the command is still converted
                    ' unless blnIsNewParagraph is set. In that case it is converted only if the
                    ' context ends with "number" and characters are being back-spaced; otherwise
                    ' it is removed and the flag cleared, so later matches are converted again.
                    If shtNumberOfMatches > 0 And Not blnIsNewParagraph Then

                        strCurrentMatch = strCurrentMatch.Replace("new paragraph ", vbCr) 'Replace the "new paragraph" with the line break.

                        strCurrentMatch = strCurrentMatch.Replace("new line ", vbCrLf) 'Replace the "new line" with the line break.

                        strCurrentMatch = strCurrentMatch.Replace("paragraph ", vbCr) 'Replace the "paragraph" with the line break.

                    ElseIf shtNumberOfMatches > 0 And m_strLastDroppedTextContext.ToLower.EndsWith("number") And shtCharactersToBackSpace > 0 Then

                        strCurrentMatch = strCurrentMatch.Replace("new paragraph ", vbCr) 'Replace the "new paragraph" with the line break.

                        strCurrentMatch = strCurrentMatch.Replace("new line ", vbCrLf) 'Replace the "new line" with the line break.

                        strCurrentMatch = strCurrentMatch.Replace("paragraph ", vbCr) 'Replace the "paragraph" with the line break.

                    Else

                        strCurrentMatch = strCurrentMatch.Replace("new paragraph ", "")

                        strCurrentMatch = strCurrentMatch.Replace("new line ", "")

                        strCurrentMatch = strCurrentMatch.Replace("paragraph ", "")

                        blnIsNewParagraph = False

                    End If

                End If

                ' The words "number" and "Number" and any "#" are dropped from the match, except
                ' in the "next number" phrases, which group 10 handles below.
                If strCurrentMatch.StartsWith("next number") = False And strCurrentMatch.StartsWith("number next") = False And strCurrentMatch.StartsWith("Next number") = False And strCurrentMatch.StartsWith("Number next") = False Then

                    strCurrentMatch = strCurrentMatch.Replace("number", "") 'Replace the "number" word with a null string.

                    strCurrentMatch = strCurrentMatch.Replace("Number", "") 'Replace the "Number" word with a null string.

                End If

                strCurrentMatch = strCurrentMatch.Replace("#", "")

                ' The pattern has ten groups, so this test always holds; group 6 is the number
                ' token and becomes "N.  ". Trace for "\rnumber 3 ": removing "number" leaves "\r
                ' 3 ", "3" becomes "3.  " giving "\r 3.   ", the space before the digit goes,
                ' giving "\r3.   ", and the triple space is cut to "\r3.  "; the counter becomes
                ' 3.
                If CurrentMatch.Groups().Count > 5 Then

                    For shtCount As Int16 = 0 To strNumbers.Count - 1

                        If strNumbers(shtCount) = CurrentMatch.Groups(6).ToString Then

                            strCurrentMatch = strCurrentMatch.Replace(strNumbers(shtCount), strNumbers(shtCount) & ".  ")
                            strCurrentMatch = strCurrentMatch.Replace(" " & strNumbers(shtCount), strNumbers(shtCount))
                            strCurrentMatch = strCurrentMatch.Replace(strNumbers(shtCount) & ".   ", strNumbers(shtCount) & ".  ")
                            m_shtEnumerationCounter = shtCount + 1
                            Exit For

                        ElseIf strEnglishWords(shtCount) = CurrentMatch.Groups(6).ToString Then

                            strCurrentMatch = strCurrentMatch.Replace(strEnglishWords(shtCount), strNumbers(shtCount) & ".  ")
                            strCurrentMatch = strCurrentMatch.Replace(" " & strNumbers(shtCount), strNumbers(shtCount))
                            strCurrentMatch = strCurrentMatch.Replace(strNumbers(shtCount) & ".   ", strNumbers(shtCount) & ".  ")
                            m_shtEnumerationCounter = shtCount + 1
                            Exit For

                        End If

                    Next

                End If

                ' Group 7 is the separator after the number and is non-empty whenever the first
                ' alternative matched; every occurrence of the match's last character is then
                ' replaced by its capital.
                If CurrentMatch.Groups.Count > 7 Then

                    If CurrentMatch.Groups(7).ToString <> "" Then

                        strCurrentMatch = strCurrentMatch.Replace(strCurrentMatch.Substring(strCurrentMatch.Length - 1), strCurrentMatch.Substring(strCurrentMatch.Length - 1).ToUpper())

                    End If

                End If

                ' For "next number" or "number next" the counter is raised and the phrase becomes
                ' CR+LF, the new number and two spaces. With the counter at 2, the group text
                ' "next number b" becomes CR+LF "3.   b", which the spacing pass below reduces to
                ' "3.  B".
                If CurrentMatch.Groups.Count > 10 Then

                    If CurrentMatch.Groups(10).ToString = "next number" Or CurrentMatch.Groups(10).ToString = "number next" Or CurrentMatch.Groups(10).ToString = "Next number" Or CurrentMatch.Groups(10).ToString = "Number next" Then

                        m_shtEnumerationCounter += 1

                        strCurrentMatch = CurrentMatch.Groups(9).ToString
                        strCurrentMatch = strCurrentMatch.Replace("next number", vbCrLf & CStr(m_shtEnumerationCounter) & ".  ")
                        strCurrentMatch = strCurrentMatch.Replace("number next", vbCrLf & CStr(m_shtEnumerationCounter) & ".  ")

                        strCurrentMatch = strCurrentMatch.Replace("Next number", vbCrLf & CStr(m_shtEnumerationCounter) & ".  ")
                        strCurrentMatch = strCurrentMatch.Replace("Number next", vbCrLf & CStr(m_shtEnumerationCounter) & ".  ")

                    End If

                End If

                ' The working copy is updated at the first place holding the match text with its
                ' periods removed, matching the periods already stripped from it above; binary
                ' comparison makes the search exact.
                strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, CurrentMatch.Value.ToString.Replace(".", ""), strCurrentMatch, , 1, CompareMethod.Binary)

            Next

            ' Second pattern: a list number, a period, two or three spaces and one character. The
            ' spacing is cut to two and the character capitalised, e.g. "3.   b" becomes "3.  B".
            strSimpleReplacement = "(" + strNumbersFromLastDroppedText + ")(\.\s\s\s|\.\s\s).{1}"

            For Each CurrentMatch As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(strDroppedTextWithSeparator, strSimpleReplacement, RegexOptions.IgnoreCase)

                Dim strCurrentMatch As String = CurrentMatch.Value.ToString

                If strCurrentMatch.Contains(".   ") Then

                    strCurrentMatch = strCurrentMatch.Replace(".   ", ".  ")

                End If

                strCurrentMatch = strCurrentMatch.Replace(strCurrentMatch.Substring(strCurrentMatch.Length - 1), strCurrentMatch.Substring(strCurrentMatch.Length - 1).ToUpper())

                strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, CurrentMatch.Value.ToString, strCurrentMatch, , 1, CompareMethod.Binary)

            Next

            ' The "new paragraph " prefix added at document start is removed if no match consumed
            ' it. If a match turned it into a carriage return and the list starts at 1, that break
            ' is removed too, so "number one apples" at document start returns "1.  Apples".
            If strDroppedTextWithSeparator.StartsWith("new paragraph") Then strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, "new paragraph ", "", , 1, CompareMethod.Binary)

            If blnIsNewPara = True And strDroppedTextWithSeparator.StartsWith(vbCr & "1.  ") Then strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, vbCr, "", , 1, CompareMethod.Binary)

            ' The separator space added at the start is dropped unless the text ends with a marker
            ' "N.  ", whose spacing must stay; the character four from the end is the marker's
            ' last digit, e.g. "12.  " has "2" there, followed by ".  ".
            If (strDroppedTextWithSeparator.Length >= 4 AndAlso IsNumericNonLanguageSpecific(strDroppedTextWithSeparator.Substring(strDroppedTextWithSeparator.Length - 4, 1))) And strDroppedTextWithSeparator.EndsWith(".  ") Then

            Else

                strDroppedTextWithSeparator = strDroppedTextWithSeparator.Substring(0, strDroppedTextWithSeparator.Length - 1)

            End If

            ' Three spaces between a marker and a following digit become two, e.g. "2.   5 eggs"
            ' gives "2.  5 eggs".
            Dim strExtraSpaces As String = "([0-9]{1,2}\.)(   )([0-9]+)"

            For Each CurrentMatch As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(strDroppedTextWithSeparator, strExtraSpaces, RegexOptions.IgnoreCase)

                strDroppedTextWithSeparator = Replace(strDroppedTextWithSeparator, CurrentMatch.Value.ToString, CurrentMatch.Groups(1).ToString + "  " + CurrentMatch.Groups(3).ToString, , 1, CompareMethod.Binary)

            Next

            ' SubstituteDoubleSpacesWithSingle selects one or two spaces after a period. A leading
            ' space is dropped when the context already ends with that spacing; e.g. context ". "
            ' with text " Bread" gives ". Bread" and not ".  Bread".
            If SubstituteDoubleSpacesWithSingle Then

                If strDroppedTextWithSeparator.StartsWith(" ") And m_strLastDroppedTextContext.EndsWith(". ") Then

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Substring(1)

                End If

            Else

                If strDroppedTextWithSeparator.StartsWith(" ") And m_strLastDroppedTextContext.EndsWith(".  ") Then

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.Substring(1)

                End If

            End If

            ' A leading "new line" or "next line" command is removed wherever it appears in the
            ' text, the next character is capitalised and a line feed is put first, e.g. "new line
            ' apples" gives LF then "Apples". A trailing command instead becomes a final line
            ' feed, e.g. "apples new line" gives "apples " then LF.
            If strDroppedTextWithSeparator.StartsWith(" new line ") Or strDroppedTextWithSeparator.StartsWith("new line ") Or strDroppedTextWithSeparator = "new line" Or strDroppedTextWithSeparator.StartsWith("next line ") Or strDroppedTextWithSeparator = "next line" Then

                strDroppedTextWithSeparator = strDroppedTextWithSeparator.Replace(" new line ", "")

                strDroppedTextWithSeparator = strDroppedTextWithSeparator.Replace("new line ", "")

                strDroppedTextWithSeparator = strDroppedTextWithSeparator.Replace("new line", "")

                strDroppedTextWithSeparator = strDroppedTextWithSeparator.Replace("next line ", "")

                strDroppedTextWithSeparator = strDroppedTextWithSeparator.Replace("next line", "")

                If strDroppedTextWithSeparator.Length > 0 Then

                    strDroppedTextWithSeparator = Char.ToUpper(strDroppedTextWithSeparator(0)) + strDroppedTextWithSeparator.Substring(1)

                End If

                strDroppedTextWithSeparator = strDroppedTextWithSeparator.Insert(0, vbLf)

            ElseIf strDroppedTextWithSeparator.EndsWith("new line ") Or strDroppedTextWithSeparator.EndsWith("new line") Or strDroppedTextWithSeparator.EndsWith("next line ") Or strDroppedTextWithSeparator.EndsWith("next line") Then

                strDroppedTextWithSeparator = strDroppedTextWithSeparator.Replace("new line ", "")

                strDroppedTextWithSeparator = strDroppedTextWithSeparator.Replace("new line", "")

                strDroppedTextWithSeparator = strDroppedTextWithSeparator.Replace("next line ", "")

                strDroppedTextWithSeparator = strDroppedTextWithSeparator.Replace("next line", "")

                strDroppedTextWithSeparator = strDroppedTextWithSeparator & vbLf

            End If

            ' Applies only when no branch above set a count; each value is the length of the
            ' context tail tested: "new" 3, "new " 4, "next" 4 and "next " 5.
            If shtCharactersToBackSpace = 0 Then

                If m_strLastDroppedTextContext.ToLower.EndsWith("new") And strDroppedTextWithSeparator.Trim.ToLower.StartsWith(vbLf) Then

                    shtCharactersToBackSpace = 3

                ElseIf m_strLastDroppedTextContext.ToLower.EndsWith("new ") And strDroppedTextWithSeparator.Trim.ToLower.StartsWith(vbLf) Then

                    shtCharactersToBackSpace = 4

                ElseIf m_strLastDroppedTextContext.ToLower.EndsWith("next") And strDroppedTextWithSeparator.Trim.ToLower.StartsWith(vbLf) Then

                    shtCharactersToBackSpace = 4

                ElseIf m_strLastDroppedTextContext.ToLower.EndsWith("next ") And strDroppedTextWithSeparator.Trim.ToLower.StartsWith(vbLf) Then

                    shtCharactersToBackSpace = 5

                End If

            End If

            ' After a line feed in the context the text begins a line, so its first character is
            ' capitalised; a single leading space is dropped first, and a text that is only a
            ' space is left as it is.
            If m_strLastDroppedTextContext.EndsWith(vbLf) Then

                If strDroppedTextWithSeparator.Length > 0 Then

                    If strDroppedTextWithSeparator.StartsWith(" ") And strDroppedTextWithSeparator <> " " Then

                        strDroppedTextWithSeparator = Char.ToUpper(strDroppedTextWithSeparator(1)) + strDroppedTextWithSeparator.Substring(2)

                    Else

                        strDroppedTextWithSeparator = Char.ToUpper(strDroppedTextWithSeparator(0)) + strDroppedTextWithSeparator.Substring(1)

                    End If

                End If

            End If

            ' When the context already ends with a line feed, breaks produced here at the front
            ' are removed unless the caller's own text began with a break or "new line". Carriage
            ' returns are trimmed before line feeds so a leading CR+LF pair is fully removed;
            ' trimming line feeds first would stop at the CR.
            If (m_strLastDroppedTextContext.EndsWith(vbLf) And (strDroppedTextWithSeparator.StartsWith(vbLf) Or strDroppedTextWithSeparator.StartsWith(vbCrLf))) Then

                If Not (strOriginalText.StartsWith(vbLf) Or strOriginalText.StartsWith(vbCrLf) Or strOriginalText.StartsWith("new line") Or strOriginalText.StartsWith("New line")) Then

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.TrimStart(New Char() {Chr(13)})

                    strDroppedTextWithSeparator = strDroppedTextWithSeparator.TrimStart(New Char() {Chr(10)})

                End If

            End If

            m_clsMXLogging.UpdateActivityLog(921054, "Exit", LogLevel.Detailed, 4)

            ' strText is the working copy; v_strTranscribedText is passed ByVal and serves only as
            ' the input to the patterns, so its edits do not reach the caller.
            Dim objReturnValue As New EnumerationReturnValues

            objReturnValue.strText = strDroppedTextWithSeparator

            objReturnValue.shtCharactersToBackSpace = shtCharactersToBackSpace

            Return objReturnValue

        Catch ex As Exception

            ' The error is logged with the exception, followed by its own exit entry, and Nothing
            ' is returned, so a failure yields neither text nor a backspace count.
            m_clsMXLogging.UpdateActivityLog(921056, "Error occurred processing enumerations. " + ex.Message.ToString, LogLevel.Errors, ex, 4)
            m_clsMXLogging.UpdateActivityLog(921055, "Exit", LogLevel.Detailed, 4)

            Return Nothing

        End Try

    End Function

End Class
