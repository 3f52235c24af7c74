Imports System.Reflection
Imports System.Timers
Imports System.Text.RegularExpressions

Partial Public Class clsCommunicationInterface

    ''' <summary>
    ''' Rewrites cassette commands in newly transcribed text into labels, reading the field's
    ''' existing text for joins and capitalisation. Returns the new text and how many characters to
    ''' delete from the field before inserting it.
    ''' </summary>
    Private Function ProcessPathologyCassette(v_strTranscribedText As String) As EnumerationReturnValues
        Try
            m_clsMXLogging.UpdateActivityLog(921692, "Enter", 3, 4)

            ' Index 0 holds "one", so entry n is the word for n + 1.
            Dim strCardinalNumbers() As String = {"one", "two", "three", "four", "five", "six", "seven", "eight", "nine"}
            Dim strCardinalAlphas() As String = {"A", "B", "C", "D", "E", "F", "G", "H", "I", "J", "K", "L", "M", "N", "O", "P", "Q", "R", "S", "T", "U", "V", "W", "X", "Y", "Z"}

            ' The settings hold the two-character sequences \n and \t. VB strings have no escapes,
            ' so these are turned into a real line feed and tab.
            Dim strCassetteLabelHeadingPrefix = m_strCassetteLabelHeadingPrefix.Replace("\n", vbLf).Replace("\t", vbTab)
            Dim strCassetteLabelHeadingSuffix = m_strCassetteLabelHeadingSuffix.Replace("\n", vbLf).Replace("\t", vbTab)
            Dim strCassetteLabelInitialText = m_strCassetteLabelInitialText.Replace("\n", vbLf).Replace("\t", vbTab)

            ' Group 1 pulls one leading newline or whitespace character into the match. Group 3 is
            ' first or next, and group 4 is a count from one to nine. Plural forms come before
            ' singular ones so that "cassettes" is consumed whole.
            Dim strCassetteFindRegex As String = "(\n|\s|\b)(restart cassettes|restart cassette|first cassettes|first cassette|next cassettes|next cassette|(first|next) (one|1|two|2|three|3|four|4|five|5|six|6|seven|7|eight|8|nine|9) (cassettes|cassette))"

            Dim shtStartPosition As Short = 0
            Dim strTranscribedText As String = v_strTranscribedText

            ' A command split across sessions leaves "restart" or "next" at the end of the field
            ' and "cassette(s)" at the start of this text. The word is rebuilt in front of the
            ' text, and the deletion count covers what the field already holds: 7 for "restart",
            ' or 8 with its trailing space. Once the prefix is added, the text no longer starts
            ' with "cassette", so the later blocks do not fire a second time.
            If m_strLastDroppedTextContext.ToLower.EndsWith("restart") And strTranscribedText.Trim.ToLower.StartsWith("cassettes") Then
                ''if the destination field ends with 'restart' and the transcribed text starts with 'cassettes'.
                'so find 'restart + cassettes/cassette
                If strTranscribedText.StartsWith(" ") Then
                    ' A leading space in the new text already separates the two words; otherwise
                    ' one is added.
                    strTranscribedText = strTranscribedText.Insert(0, "restart")
                Else
                    strTranscribedText = strTranscribedText.Insert(0, "restart ")
                End If

                ''We need to adjust the startposition (for the deletion of the 'restart' characters) as these went in in the 
                ''previous session.
                shtStartPosition = 7

            ElseIf m_strLastDroppedTextContext.ToLower.EndsWith("restart ") And strTranscribedText.Trim.ToLower.StartsWith("cassettes") Then
                ''if the destination field ends with 'restart ' and the transcribed text starts with 'cassettes'. 
                ''Note: the space.
                'so find 'restart  + cassettes/cassette
                If strTranscribedText.StartsWith(" ") Then
                    strTranscribedText = strTranscribedText.Insert(0, "restart")
                Else
                    strTranscribedText = strTranscribedText.Insert(0, "restart ")
                End If

                ''We need to adjust the startposition (for the deletion of the 'restart ' characters) as these went in in the 
                ''previous session.
                shtStartPosition = 8
            End If

            If m_strLastDroppedTextContext.ToLower.EndsWith("restart") And strTranscribedText.Trim.ToLower.StartsWith("cassette") Then
                ''If the destination field ends with 'restart' and the transcribed text starts with 'cassette' (note the missing S).  
                'so find 'restart + cassette/cassette
                If strTranscribedText.StartsWith(" ") Then
                    strTranscribedText = strTranscribedText.Insert(0, "restart")
                Else
                    strTranscribedText = strTranscribedText.Insert(0, "restart ")
                End If

                ''We need to adjust the startposition (for the deletion of the 'restart' characters) as these went in in the 
                ''previous session.
                shtStartPosition = 7

            ElseIf m_strLastDroppedTextContext.ToLower.EndsWith("restart ") And strTranscribedText.Trim.ToLower.StartsWith("cassette") Then
                ''If the destination field ends with 'restart ' and the transcribed text starts with 'cassette' (note the missing S). 
                ''Note: the space.
                'so find 'restart + cassette/cassette
                If strTranscribedText.StartsWith(" ") Then
                    strTranscribedText = strTranscribedText.Insert(0, "restart")
                Else
                    strTranscribedText = strTranscribedText.Insert(0, "restart ")
                End If

                ''We need to adjust the startposition (for the deletion of the 'restart ' characters) as these went in in the 
                ''previous session.
                shtStartPosition = 8
            End If

            If m_strLastDroppedTextContext.ToLower.EndsWith("next") And strTranscribedText.Trim.ToLower.StartsWith("cassettes") Then
                ''If the destination field ends with 'next' and the transcribed text starts with 'cassettes'.
                'so find 'next + cassettes/cassette
                If strTranscribedText.StartsWith(" ") Then
                    strTranscribedText = strTranscribedText.Insert(0, "next")
                Else
                    strTranscribedText = strTranscribedText.Insert(0, "next ")
                End If

                ''We need to adjust the startposition (for the deletion of the 'next' characters) as these went in in the 
                ''previous session.
                shtStartPosition = 4

            ElseIf m_strLastDroppedTextContext.ToLower.EndsWith("next ") And strTranscribedText.Trim.ToLower.StartsWith("cassettes") Then
                ''If the destination field ends with 'next ' and the transcribed text starts with 'cassettes'.
                ''Note: the space.
                'so find 'next + cassettes/cassette
                If strTranscribedText.StartsWith(" ") Then
                    strTranscribedText = strTranscribedText.Insert(0, "next")
                Else
                    strTranscribedText = strTranscribedText.Insert(0, "next ")
                End If

                ''We need to adjust the startposition (for the deletion of the 'next ' characters) as these went in in the 
                ''previous session.
                shtStartPosition = 5
            End If

            If m_strLastDroppedTextContext.ToLower.EndsWith("next") And strTranscribedText.Trim.ToLower.StartsWith("cassette") Then
                ''If the destination field ends with 'next' and the transcribed text starts with 'cassette' (note the missing S). 
                'so find 'next + cassette/cassette
                If strTranscribedText.StartsWith(" ") Then
                    strTranscribedText = strTranscribedText.Insert(0, "next")
                Else
                    strTranscribedText = strTranscribedText.Insert(0, "next ")
                End If

                ''We need to adjust the startposition (for the deletion of the 'next' characters) as these went in in the 
                ''previous session.
                shtStartPosition = 4

            ElseIf m_strLastDroppedTextContext.ToLower.EndsWith("next ") And strTranscribedText.Trim.ToLower.StartsWith("cassette") Then
                ''If the destination field ends with 'next ' and the transcribed text starts with 'cassette' (note the missing S).
                ''Note: the space.
                'so find 'next + cassette/cassette
                If strTranscribedText.StartsWith(" ") Then
                    strTranscribedText = strTranscribedText.Insert(0, "next")
                Else
                    strTranscribedText = strTranscribedText.Insert(0, "next ")
                End If

                ''We need to adjust the startposition (for the deletion of the 'next ' characters) as these went in in the 
                ''previous session.
                shtStartPosition = 5
            End If

            Dim strCassetteRegex(143) As String
            Dim strFindCassettesRegex(143) As String
            Dim shtRestartsOrNexts As Short = 0

            ' Pass 0 fills the "first" entries and pass 1 the "next" entries. Each of the nine
            ' counts adds eight pairs, so 2 × 9 × 8 = 144 fills indices 0 to 143 exactly.
            For shtRestartOrNext As Short = 0 To 1
                If shtRestartOrNext = 0 Then
                    For shtCardinalNumber As Short = 0 To 8
                        strCassetteRegex(shtRestartsOrNexts) = "first"
                        strCassetteRegex(shtRestartsOrNexts + 1) = "first "
                        ' + binds tighter than &, so shtCardinalNumber 0 gives "first 1".
                        strCassetteRegex(shtRestartsOrNexts + 2) = "first " & shtCardinalNumber + 1 'one (shtCardinalNumber = 0)
                        strCassetteRegex(shtRestartsOrNexts + 3) = "first " & shtCardinalNumber + 1 & " " 'one (shtCardinalNumber = 0)

                        strFindCassettesRegex(shtRestartsOrNexts) = shtCardinalNumber + 1 & " cassette"
                        strFindCassettesRegex(shtRestartsOrNexts + 1) = shtCardinalNumber + 1 & " cassette"
                        strFindCassettesRegex(shtRestartsOrNexts + 2) = "cassette"
                        strFindCassettesRegex(shtRestartsOrNexts + 3) = "cassette"

                        strCassetteRegex(shtRestartsOrNexts + 4) = "first"
                        strCassetteRegex(shtRestartsOrNexts + 5) = "first "
                        strCassetteRegex(shtRestartsOrNexts + 6) = "first " & strCardinalNumbers(shtCardinalNumber)
                        strCassetteRegex(shtRestartsOrNexts + 7) = "first " & strCardinalNumbers(shtCardinalNumber) & " "

                        strFindCassettesRegex(shtRestartsOrNexts + 4) = strCardinalNumbers(shtCardinalNumber) & " cassette"
                        strFindCassettesRegex(shtRestartsOrNexts + 5) = strCardinalNumbers(shtCardinalNumber) & " cassette"
                        strFindCassettesRegex(shtRestartsOrNexts + 6) = "cassette"
                        strFindCassettesRegex(shtRestartsOrNexts + 7) = "cassette"

                        shtRestartsOrNexts = shtRestartsOrNexts + 8
                    Next
                Else
                    For shtSubNumber As Short = 0 To 8
                        strCassetteRegex(shtRestartsOrNexts) = "next"
                        strCassetteRegex(shtRestartsOrNexts + 1) = "next "
                        strCassetteRegex(shtRestartsOrNexts + 2) = "next " & shtSubNumber + 1 'one (shtSubNumber = 0)
                        strCassetteRegex(shtRestartsOrNexts + 3) = "next " & shtSubNumber + 1 & " " 'one (shtSubNumber = 0)

                        strFindCassettesRegex(shtRestartsOrNexts) = shtSubNumber + 1 & " cassette"
                        strFindCassettesRegex(shtRestartsOrNexts + 1) = shtSubNumber + 1 & " cassette"
                        strFindCassettesRegex(shtRestartsOrNexts + 2) = "cassette"
                        strFindCassettesRegex(shtRestartsOrNexts + 3) = "cassette"

                        strCassetteRegex(shtRestartsOrNexts + 4) = "next"
                        strCassetteRegex(shtRestartsOrNexts + 5) = "next "
                        strCassetteRegex(shtRestartsOrNexts + 6) = "next " & strCardinalNumbers(shtSubNumber)
                        strCassetteRegex(shtRestartsOrNexts + 7) = "next " & strCardinalNumbers(shtSubNumber) & " "

                        strFindCassettesRegex(shtRestartsOrNexts + 4) = strCardinalNumbers(shtSubNumber) & " cassette"
                        strFindCassettesRegex(shtRestartsOrNexts + 5) = strCardinalNumbers(shtSubNumber) & " cassette"
                        strFindCassettesRegex(shtRestartsOrNexts + 6) = "cassette"
                        strFindCassettesRegex(shtRestartsOrNexts + 7) = "cassette"

                        shtRestartsOrNexts = shtRestartsOrNexts + 8
                    Next
                End If
            Next

            ' Entry i pairs a tail of the field with the start the new text must have. Example:
            ' the field ends "first 3" and the text is " cassettes". The text becomes "first 3
            ' cassettes" and 7 characters are deleted from the field. Only the first matching pair
            ' is used.
            For shtRegexIndex As Short = 0 To 143
                ''check if the destination field contains the appropriate text and whether the transcribed text starts with the text prefix.
                If m_strLastDroppedTextContext.ToLower.EndsWith(strCassetteRegex(shtRegexIndex)) And strTranscribedText.Trim.ToLower.StartsWith(strFindCassettesRegex(shtRegexIndex)) Then
                    strTranscribedText = strTranscribedText.Insert(0, strCassetteRegex(shtRegexIndex))

                    shtStartPosition = CShort(strCassetteRegex(shtRegexIndex).Length)

                    Exit For
                End If
            Next


            ''we use the regex capabilities to find all instances of 'restart|first|next cassette(s)' and 'first|next N cassette(s)'.
            For Each REMatchItem As Match In Regex.Matches(strTranscribedText & " ", strCassetteFindRegex, RegexOptions.IgnoreCase)
                ''we loop through, treating each instance separately (The levels of cycling nest becomes difficult to follow after a while, so easier to treat each individually.
                Dim strCassetteDetail As String = REMatchItem.Value.ToString

                ' The numbered forms contain none of the plain phrases, so they fall through to
                ' the Else branch.
                If strCassetteDetail.ToLower.Contains("restart cassette") Or strCassetteDetail.ToLower.Contains("restart cassettes") Then
                    ' -1 makes the next "first" command land on letter A with number 1.
                    m_shtCurrentCassetteAlpha = -1
                    m_shtCurrentCassetteNumber = 0

                    ' "cassettes" is removed before "cassette" so that no stray "s" is left. Only
                    ' the leading character captured by the regex remains.
                    strCassetteDetail = strCassetteDetail.Replace("restart cassettes", "")
                    strCassetteDetail = strCassetteDetail.Replace("Restart cassettes", "")
                    strCassetteDetail = strCassetteDetail.Replace("restart cassette", "")
                    strCassetteDetail = strCassetteDetail.Replace("Restart cassette", "")

                ElseIf strCassetteDetail.ToLower.Contains("first cassette") Or strCassetteDetail.ToLower.Contains("first cassettes") Then
                    m_shtCurrentCassetteAlpha += 1
                    m_shtCurrentCassetteNumber = 1
                    ' After Z the letters wrap to A, which again takes the initial text.
                    If m_shtCurrentCassetteAlpha > 25 Then
                        m_shtCurrentCassetteAlpha = 0
                    End If
                    Dim strCassetteLabelHeadingPrefix_CurrentCassette As String = strCassetteLabelHeadingPrefix
                    ' The A label uses the initial text in place of the heading prefix.
                    If m_shtCurrentCassetteAlpha = 0 Then
                        strCassetteLabelHeadingPrefix_CurrentCassette = strCassetteLabelInitialText
                    End If

                    strCassetteDetail = strCassetteDetail.Replace("first cassettes", strCassetteLabelHeadingPrefix_CurrentCassette & strCardinalAlphas(m_shtCurrentCassetteAlpha) & "1" & strCassetteLabelHeadingSuffix)
                    strCassetteDetail = strCassetteDetail.Replace("First cassettes", strCassetteLabelHeadingPrefix_CurrentCassette & strCardinalAlphas(m_shtCurrentCassetteAlpha) & "1" & strCassetteLabelHeadingSuffix)
                    strCassetteDetail = strCassetteDetail.Replace("first cassette", strCassetteLabelHeadingPrefix_CurrentCassette & strCardinalAlphas(m_shtCurrentCassetteAlpha) & "1" & strCassetteLabelHeadingSuffix)
                    strCassetteDetail = strCassetteDetail.Replace("First cassette", strCassetteLabelHeadingPrefix_CurrentCassette & strCardinalAlphas(m_shtCurrentCassetteAlpha) & "1" & strCassetteLabelHeadingSuffix)

                ElseIf strCassetteDetail.ToLower.Contains("next cassettes") Then
                    If m_shtCurrentCassetteAlpha = -1 Then
                        m_shtCurrentCassetteAlpha = 1
                    End If
                    m_shtCurrentCassetteNumber += 1
                    strCassetteDetail = strCassetteDetail.Replace("next cassettes", strCassetteLabelHeadingPrefix & strCardinalAlphas(m_shtCurrentCassetteAlpha) & m_shtCurrentCassetteNumber & strCassetteLabelHeadingSuffix)
                    strCassetteDetail = strCassetteDetail.Replace("Next cassettes", strCassetteLabelHeadingPrefix & strCardinalAlphas(m_shtCurrentCassetteAlpha) & m_shtCurrentCassetteNumber & strCassetteLabelHeadingSuffix)

                ElseIf strCassetteDetail.ToLower.Contains("next cassette") Then
                    If m_shtCurrentCassetteAlpha = -1 Then
                        m_shtCurrentCassetteAlpha = 1
                    End If
                    m_shtCurrentCassetteNumber += 1
                    strCassetteDetail = strCassetteDetail.Replace("next cassette", strCassetteLabelHeadingPrefix & strCardinalAlphas(m_shtCurrentCassetteAlpha) & m_shtCurrentCassetteNumber & strCassetteLabelHeadingSuffix)
                    strCassetteDetail = strCassetteDetail.Replace("Next cassette", strCassetteLabelHeadingPrefix & strCardinalAlphas(m_shtCurrentCassetteAlpha) & m_shtCurrentCassetteNumber & strCassetteLabelHeadingSuffix)

                Else
                    ''we need to check through the remaining options (namely 'next|first N cassette(s)' (the most complicated)

                    ''We use the Select Case structure to add to the increasing cassette number.
                    ''Get the starting point:
                    Dim shtCassetteStartNumber As Short = 0

                    ' Only one to nine can reach here, as digits or words, because the regex
                    ' allows nothing else. "next N" continues the current letter, and "first N"
                    ' starts a new letter at 1.
                    If REMatchItem.Groups(3).Value.ToLower = "next" Then
                        shtCassetteStartNumber = m_shtCurrentCassetteNumber + 1

                        If IsNumericNonLanguageSpecific(REMatchItem.Groups(4).Value) Then
                            m_shtCurrentCassetteNumber += CShort(REMatchItem.Groups(4).Value)
                        Else
                            Select Case REMatchItem.Groups(4).Value.ToLower.Trim
                                Case "one"
                                    m_shtCurrentCassetteNumber += 1
                                Case "two"
                                    m_shtCurrentCassetteNumber += 2
                                Case "three"
                                    m_shtCurrentCassetteNumber += 3
                                Case "four"
                                    m_shtCurrentCassetteNumber += 4
                                Case "five"
                                    m_shtCurrentCassetteNumber += 5
                                Case "six"
                                    m_shtCurrentCassetteNumber += 6
                                Case "seven"
                                    m_shtCurrentCassetteNumber += 7
                                Case "eight"
                                    m_shtCurrentCassetteNumber += 8
                                Case "nine"
                                    m_shtCurrentCassetteNumber += 9
                            End Select
                        End If
                        If m_shtCurrentCassetteAlpha = -1 Then
                            m_shtCurrentCassetteAlpha = 1
                        End If
                        ' Groups(0) is the whole match, so the leading character captured by group
                        ' 1 is replaced along with the command. Example: number 2 under letter B,
                        ' then "next three cassettes", gives start 3 and end 5, so prefix &
                        ' "B3-B5" & suffix.
                        strCassetteDetail = strCassetteDetail.Replace(REMatchItem.Groups(0).Value, strCassetteLabelHeadingPrefix & strCardinalAlphas(m_shtCurrentCassetteAlpha) & shtCassetteStartNumber & "-" & strCardinalAlphas(m_shtCurrentCassetteAlpha) & m_shtCurrentCassetteNumber & strCassetteLabelHeadingSuffix)

                    ElseIf REMatchItem.Groups(3).Value.ToLower = "first" Then
                        'first numbers stay as the first number 
                        shtCassetteStartNumber = 1

                        If IsNumericNonLanguageSpecific(REMatchItem.Groups(4).Value) Then
                            m_shtCurrentCassetteNumber = CShort(REMatchItem.Groups(4).Value)
                        Else
                            Select Case REMatchItem.Groups(4).Value.ToLower.Trim
                                Case "one"
                                    m_shtCurrentCassetteNumber = 1
                                Case "two"
                                    m_shtCurrentCassetteNumber = 2
                                Case "three"
                                    m_shtCurrentCassetteNumber = 3
                                Case "four"
                                    m_shtCurrentCassetteNumber = 4
                                Case "five"
                                    m_shtCurrentCassetteNumber = 5
                                Case "six"
                                    m_shtCurrentCassetteNumber = 6
                                Case "seven"
                                    m_shtCurrentCassetteNumber = 7
                                Case "eight"
                                    m_shtCurrentCassetteNumber = 8
                                Case "nine"
                                    m_shtCurrentCassetteNumber = 9
                            End Select
                        End If
                        ' Example: after letter A, "first four cassettes" gives prefix & "B1-B4" &
                        ' suffix.
                        m_shtCurrentCassetteAlpha += 1


                        If m_shtCurrentCassetteAlpha > 25 Then
                            m_shtCurrentCassetteAlpha = 0
                        End If
                        Dim strLabelHeadingPrefix_CurrentCassette As String = strCassetteLabelHeadingPrefix
                        If m_shtCurrentCassetteAlpha = 0 Then
                            strLabelHeadingPrefix_CurrentCassette = strCassetteLabelInitialText
                            ' With empty initial text, nothing else separates the A label from the
                            ' text before it, because the captured leading character was replaced.
                            ' A newline captured in the match is put back. Otherwise a single
                            ' space is used, except when the field already ends in a newline and
                            ' the match opens the raw dictation.
                            If strLabelHeadingPrefix_CurrentCassette = "" Then
                                If Not REMatchItem.Groups(0).Value.StartsWith(vbLf) Then
                                    If m_strLastDroppedTextContext.EndsWith(vbLf) Then
                                        If Not v_strTranscribedText.StartsWith(REMatchItem.Groups(0).Value) Then
                                            strLabelHeadingPrefix_CurrentCassette = " "
                                        End If
                                    Else
                                        strLabelHeadingPrefix_CurrentCassette = " "
                                    End If
                                Else
                                    If REMatchItem.Groups(0).Value.StartsWith(vbLf) Then
                                        strLabelHeadingPrefix_CurrentCassette = vbLf
                                    End If
                                End If
                            End If
                        End If

                        strCassetteDetail = strCassetteDetail.Replace(REMatchItem.Groups(0).Value, strLabelHeadingPrefix_CurrentCassette & strCardinalAlphas(m_shtCurrentCassetteAlpha) & shtCassetteStartNumber & "-" & strCardinalAlphas(m_shtCurrentCassetteAlpha) & m_shtCurrentCassetteNumber & strCassetteLabelHeadingSuffix)
                    End If
                End If

                ' Matches were collected before any rewrite, so each is found again by value
                ' rather than by position. Only the first occurrence is replaced: earlier
                ' identical commands have already been rewritten, so the first remaining
                ' occurrence is this match.
                strTranscribedText = Replace(strTranscribedText, REMatchItem.Value.ToString, strCassetteDetail, 1, 1)

            Next

            ' Matches a digit, then a colon or full stop, then up to nine whitespace characters,
            ' then a letter.
            Dim strFindDecimalPatternRegex As String = "([0-9][\:|\.])(\s{0,9}[a-zA-Z])"

            For Each REMatchItem As Match In Regex.Matches(strTranscribedText & " ", strFindDecimalPatternRegex)
                Dim strClinicalCodeData As String = REMatchItem.Value.ToString
                If REMatchItem.Groups.Count > 1 AndAlso REMatchItem.Groups(2).ToString() <> "" Then
                    ' Only the final character of the match is a letter, so replacing it within
                    ' the match changes nothing else. Example: "3. macro" matches "3. m", which
                    ' becomes "3. M".
                    strClinicalCodeData = strClinicalCodeData.Replace(strClinicalCodeData.Substring(strClinicalCodeData.Length - 1), strClinicalCodeData.Substring(strClinicalCodeData.Length - 1).ToUpper)
                End If
                strTranscribedText = Replace(strTranscribedText, REMatchItem.Value.ToString, strClinicalCodeData, 1, 1)
            Next


            ''added as we don't want continuation sentences to start with a capital letter.
            If m_strLastDroppedTextContext.EndsWith(":") Or m_strLastDroppedTextContext.EndsWith(": ") Or m_strLastDroppedTextContext.EndsWith(".") Or m_strLastDroppedTextContext.EndsWith(". ") Then
                Dim blnCapitaliseFirstChar As Boolean = True

                If m_strLastDroppedTextContext.EndsWith(".") Then
                    If m_strLastDroppedTextContext.Length > 2 Then
                        ' Length > 2 keeps the index non-negative. Example: "e.g." has a full stop
                        ' three characters from its end.
                        If m_strLastDroppedTextContext.Substring(m_strLastDroppedTextContext.Length - 3, 1) = "." Then
                            ' an abbreviation such as 'e.g.' does not start a new sentence.
                            blnCapitaliseFirstChar = False
                        End If
                    End If
                End If

                If blnCapitaliseFirstChar Then
                    If Not String.IsNullOrEmpty(strTranscribedText.Trim) Then
                        If strTranscribedText.StartsWith(" ") Then
                            ' Trim is non-empty and the text starts with a space, so there are at
                            ' least two characters.
                            strTranscribedText = " " & Char.ToUpper(strTranscribedText(1)) & strTranscribedText.Substring(2)
                            ' The field's trailing space is deleted because the new text brings
                            ' its own. This overrides any deletion count set above.
                            If m_strLastDroppedTextContext.EndsWith(" ") And Not m_strLastDroppedTextContext.EndsWith("A. ") And Not m_strLastDroppedTextContext.EndsWith("A.") Then
                                shtStartPosition = 1
                            End If
                        Else
                            strTranscribedText = Char.ToUpper(strTranscribedText(0)) & strTranscribedText.Substring(1)
                        End If
                    End If
                End If
            End If

            ' Example: " restart cassette" leaves only its leading space, which is dropped so that
            ' nothing is inserted.
            If strTranscribedText = " " Then
                strTranscribedText = ""
            End If

            ' shtCharactersToBackSpace tells the caller how many characters of the field to delete
            ' before inserting strText.
            Dim enuEnumerationReturnValueClass As New EnumerationReturnValues
            enuEnumerationReturnValueClass.strText = strTranscribedText
            enuEnumerationReturnValueClass.shtCharactersToBackSpace = shtStartPosition
            m_clsMXLogging.UpdateActivityLog(921693, "Exit", 3, 4)
            Return enuEnumerationReturnValueClass

        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(921694, "Error occurred processing pathology cassette. " & ex.Message.ToString, 1, ex, 4)
            m_clsMXLogging.UpdateActivityLog(921695, "Exit", 3, 4)
            ' Any failure yields Nothing, including a null context or a null label setting, so the
            ' caller must check for it. Cassette counters changed before the failure keep their
            ' new values.
            Return Nothing

        End Try
    End Function

End Class
