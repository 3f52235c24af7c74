' Builds speech-recognition grammar text for select-and-say from a sequence of words. The word
' array is cut into overlapping phrases, and each phrase becomes an <item> inside a <one-of>, with
' out tags that rebuild the written text from what was spoken. Punctuation travels among the words
' as angle-bracketed tokens. One helper recognises these tokens, and two others map each one to
' its printed character and to its spoken name. The clean-up helpers reduce any word that contains
' such a token to the bare token, which is the exact form the generator's punctuation test
' matches.
#Region "Imports"

Imports Newtonsoft.Json
Imports System.IO.MemoryMappedFiles
Imports Newtonsoft.Json.Linq
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json.Serialization
Imports WebSocket4Net
Imports WebSocket4Net.WebSocket
Imports System.Security

#End Region

Partial Public Class clsCommunicationInterface


    'MXLOGGING

#Region "Select And Say"

    ''' <summary>
    ''' Returns both the phrase array and the grammar XML built from it. A Nothing array skips all
    ''' the work and returns the object with its fields never assigned.
    ''' </summary>
    Private Function SelectAndSayGenerateGrammarPhrases(ByVal v_strWords As String()) As SelectAndSayPhraseList


        m_clsMXLogging.UpdateActivityLog(920812, "Enter", ACTIVITY_LOG_LEVEL.DEBUG_MESSAGE, 4)

        Dim SSPL As New SelectAndSayPhraseList

        Try

            ' Starts with one slot. An empty word array therefore leaves a single unassigned entry
            ' here, and the XML is just an empty <one-of> pair.
            Dim strPhrases(0) As String
            Dim intWord As Int16 = 0
            Dim strPhase As String = ""
            Dim intWordInPhrase As Int16 = 0
            Dim intWordsInPhrase As Int16 = 0
            Dim sbPhraseList As New Text.StringBuilder

            If v_strWords IsNot Nothing = True Then

                ' Each pass starts a new phrase at the next word, so phrase i always begins at
                ' word i and the phrases overlap. For example, "the cat sat on a mat" gives "the
                ' cat sat on", "cat sat on a", "sat on a mat", "on a mat", "a mat" and "mat".
                Do Until intWordInPhrase >= v_strWords.Count

                    intWordsInPhrase = 0
                    strPhase = ""

                    For intWord = intWordInPhrase To v_strWords.Count - 1

                        strPhase = strPhase & v_strWords(intWord) & " "

                        ' Punctuation tokens are copied into the phrase but do not count toward
                        ' its length. For example, "the cat <comma> sat on" holds four counted
                        ' words.
                        If SelectAndSayIsGrammarWordPunctuation(v_strWords(intWord)) <> True Then
                            intWordsInPhrase = intWordsInPhrase + 1
                        End If

                        ' Four counted words end the phrase. Near the end of the array, phrases
                        ' are shorter because the inner loop simply runs out of words.
                        If intWordsInPhrase = 4 Then
                            Exit For
                        End If

                    Next

                    ' The index always equals the phrase count so far, so each pass grows the
                    ' array by exactly one slot and keeps the earlier phrases.
                    ReDim Preserve strPhrases(intWordInPhrase)

                    strPhrases(intWordInPhrase) = strPhase.Trim

                    ' The counters are Int16. An array longer than 32767 words overflows here, and
                    ' the Catch then returns whatever was filled in.
                    intWordInPhrase = intWordInPhrase + 1

                Loop

                SSPL.strListOfPhrases = strPhrases

                sbPhraseList.AppendLine("<one-of>")

                If v_strWords.Count > 0 Then

                    ' If the first word is empty, no items are produced at all and only the outer
                    ' <one-of> pair is written.
                    If v_strWords(0) <> "" Then

                        Dim intLastSafeExit As Integer = strPhrases.Count - 1

                        For i As Integer = 0 To intLastSafeExit

                            If strPhrases(i).Trim <> "" Then

                                ' The phrase is split on single spaces. Empty pieces from doubled
                                ' spaces are skipped by the check below, and they are also skipped
                                ' when closing tags.
                                Dim strPhraseWords As String() = strPhrases(i).ToString.Split(CChar(" "))

                                sbPhraseList.AppendLine("<item>")

                                ' Holds the index of the last word whose item may still be open.
                                ' It defaults to the last word and is lowered when punctuation
                                ' ends the phrase early.
                                Dim intLastSafeExitPhase As Integer = strPhraseWords.Count - 1

                                For iPhraseWords As Integer = 0 To strPhraseWords.Count - 1
                                    If strPhraseWords(iPhraseWords) <> "" Then
                                        ' The first word is the required part of the item. Every
                                        ' later word becomes optional.
                                        If iPhraseWords = 0 Then
                                            ' For a phrase that opens with punctuation, the item
                                            ' is just that token's spoken name. Its </item> is
                                            ' written here and the loop stops, so the rest of the
                                            ' phrase is dropped. Setting 0 lets the closing loop
                                            ' see only this punctuation word, and it writes
                                            ' nothing for it.
                                            If SelectAndSayIsGrammarWordPunctuation(strPhraseWords(iPhraseWords)) = True Then
                                                sbPhraseList.AppendLine(SelectAndSayGrammarPunctuationToLiteralFullString(strPhraseWords(iPhraseWords)))
                                                sbPhraseList.AppendLine("<tag>out=" & Chr(34) & SecurityElement.Escape(SelectAndSayGrammarPunctuationToLiteralCharacter(strPhraseWords(iPhraseWords))) & Chr(34) & "</tag>")
                                                sbPhraseList.AppendLine("</item>")
                                                intLastSafeExitPhase = 0
                                                Exit For
                                            Else
                                                ' An all-capital word such as "NASA" may be spoken
                                                ' whole or letter by letter ("N A S A"), and either
                                                ' way the output is "NASA". Digit-only words also
                                                ' equal their upper-case form, so the numeric test
                                                ' sends them to the plain branch. Both conditions
                                                ' are always evaluated, because And does not
                                                ' short-circuit.
                                                If strPhraseWords(iPhraseWords).ToString.ToUpper = strPhraseWords(iPhraseWords).ToString And IsNumericNonLanguageSpecific(strPhraseWords(iPhraseWords).ToString) = False Then
                                                    sbPhraseList.AppendLine("<one-of>")
                                                    sbPhraseList.AppendLine("<item>" & strPhraseWords(iPhraseWords).ToString & "</item>")

                                                    Dim strWordLTRS As String = ""

                                                    For iChar As Int16 = 0 To strPhraseWords(iPhraseWords).ToString.Length - 1

                                                        strWordLTRS = strWordLTRS & strPhraseWords(iPhraseWords).ToString.Substring(iChar, 1) & " "

                                                    Next
                                                    strWordLTRS = strWordLTRS.Trim

                                                    sbPhraseList.AppendLine("<item>" & strWordLTRS & "</item>")

                                                    sbPhraseList.AppendLine("</one-of>")
                                                    ' out= starts the output text. The later words in
                                                    ' the phrase append to it.
                                                    sbPhraseList.AppendLine("<tag>out=" & Chr(34) & strPhraseWords(iPhraseWords).ToString & Chr(34) & "</tag>")
                                                Else
                                                    sbPhraseList.AppendLine(strPhraseWords(iPhraseWords))
                                                    sbPhraseList.AppendLine("<tag>out=" & Chr(34) & strPhraseWords(iPhraseWords) & Chr(34) & "</tag>")
                                                End If
                                            End If
                                        Else
                                            ' Each later word opens an optional item that is not
                                            ' closed here, so the items nest. A word can only be
                                            ' matched after the word before it, and the speaker
                                            ' may stop after any leading part of the phrase. For
                                            ' example, "the", "the cat" and "the cat sat" are all
                                            ' accepted from "the cat sat on".
                                            sbPhraseList.AppendLine("<item repeat=" & Chr(34) & "0-1" & Chr(34) & ">")
                                            ' Punctuation after the first word closes its own
                                            ' optional item and ends the phrase. Any words after
                                            ' it in this phrase never reach the grammar, and
                                            ' recording the index limits the closing loop to the
                                            ' items opened so far.
                                            If SelectAndSayIsGrammarWordPunctuation(strPhraseWords(iPhraseWords)) = True Then
                                                sbPhraseList.AppendLine(SelectAndSayGrammarPunctuationToLiteralFullString(strPhraseWords(iPhraseWords)))
                                                ' The leading space keeps the rebuilt text
                                                ' word-separated, for example "cat ,". The literal
                                                ' is escaped because characters such as & would
                                                ' break the XML.
                                                sbPhraseList.AppendLine("<tag>out+=" & Chr(34) & " " & SecurityElement.Escape(SelectAndSayGrammarPunctuationToLiteralCharacter(strPhraseWords(iPhraseWords))) & Chr(34) & "</tag>")
                                                sbPhraseList.AppendLine("</item>")
                                                intLastSafeExitPhase = iPhraseWords
                                                Exit For
                                            Else
                                                If strPhraseWords(iPhraseWords).ToString.ToUpper = strPhraseWords(iPhraseWords).ToString And IsNumericNonLanguageSpecific(strPhraseWords(iPhraseWords).ToString) = False Then
                                                    sbPhraseList.AppendLine("<one-of>")
                                                    sbPhraseList.AppendLine("<item>" & strPhraseWords(iPhraseWords).ToString & "</item>")
                                                    Dim strWordLTRS As String = ""

                                                    For iChar As Int16 = 0 To strPhraseWords(iPhraseWords).ToString.Length - 1

                                                        strWordLTRS = strWordLTRS & strPhraseWords(iPhraseWords).ToString.Substring(iChar, 1) & " "

                                                    Next
                                                    strWordLTRS = strWordLTRS.Trim

                                                    sbPhraseList.AppendLine("<item>" & strWordLTRS & "</item>")

                                                    sbPhraseList.AppendLine("</one-of>")
                                                    ' Same as the first-word case, except the text is
                                                    ' appended with a separating space instead of
                                                    ' starting the output.
                                                    sbPhraseList.AppendLine("<tag>out+=" & Chr(34) & " " & strPhraseWords(iPhraseWords).ToString & Chr(34) & "</tag>")
                                                Else
                                                    sbPhraseList.AppendLine(strPhraseWords(iPhraseWords))
                                                    sbPhraseList.AppendLine("<tag>out+=" & Chr(34) & " " & strPhraseWords(iPhraseWords) & Chr(34) & "</tag>")
                                                End If
                                            End If

                                        End If

                                    End If

                                Next

                                ' Writes one </item> for each non-empty, non-punctuation word up
                                ' to the recorded index. This closes the phrase's outer <item> and
                                ' every nested optional item, while punctuation items are already
                                ' closed. For example, "cat <comma> sat on mat" stops at index 1
                                ' and closes only word 0, which gives <item> cat, <item repeat>
                                ' comma </item>, </item>. By contrast, "the cat sat on" closes
                                ' four items.
                                For iCloseTags As Integer = 0 To intLastSafeExitPhase
                                    If strPhraseWords(iCloseTags) <> "" Then
                                        If SelectAndSayIsGrammarWordPunctuation(strPhraseWords(iCloseTags).ToString) = False Then
                                            sbPhraseList.AppendLine("</item>")
                                        End If
                                    End If
                                Next


                            End If

                        Next

                    End If

                End If

                ' Written whether or not any items were produced, so the fragment is always one
                ' complete <one-of> element.
                sbPhraseList.AppendLine("</one-of>")

                SSPL.strPhraseListXML = sbPhraseList.ToString

            End If

            m_clsMXLogging.UpdateActivityLog(920813, "Exit", ACTIVITY_LOG_LEVEL.DEBUG_MESSAGE, 4)


            Return SSPL

        Catch ex As Exception
            ' Returns whatever was assigned before the failure. The phrase array may already be
            ' set while the XML is not.
            m_clsMXLogging.UpdateActivityLog(920814, "Error occurred while generating select and say grammar phrase list. " & ex.Message.ToString, ACTIVITY_LOG_LEVEL.MINOR_ERROR, ex, 4)
            m_clsMXLogging.UpdateActivityLog(920815, "Exit", ACTIVITY_LOG_LEVEL.DEBUG_MESSAGE, 4)

            Return SSPL
        End Try

    End Function

    ''' <summary>
    ''' Matches only these fourteen exact, case-sensitive tokens. A word that merely contains a
    ''' token, such as "50&lt;percent&gt;", is not punctuation here, which is why the clean-up
    ''' helpers exist. Nothing compares equal to an empty string in VB, so it falls to Case Else.
    ''' </summary>
    Private Function SelectAndSayIsGrammarWordPunctuation(ByVal v_strWordToCheck As String) As Boolean

        Try

            Select Case v_strWordToCheck
                Case "<dollars>" : Return True
                Case "<percent>" : Return True
                Case "<ampersand>" : Return True
                Case "<underscore>" : Return True
                Case "<plus>" : Return True
                Case "<period>" : Return True
                Case "<exclamation_mark>" : Return True
                Case "<question_mark>" : Return True
                Case "<comma>" : Return True
                Case "<colon>" : Return True
                Case "<semi_colon>" : Return True
                Case "<hyphen>" : Return True
                Case "<open_paren>" : Return True
                Case "<close_paren>" : Return True
                Case Else : Return False
            End Select

        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920810, "Error occurred while checking if word is select and say punctuation. " & ex.Message.ToString, ACTIVITY_LOG_LEVEL.MINOR_ERROR, ex, 4)
            m_clsMXLogging.UpdateActivityLog(920811, "Exit", ACTIVITY_LOG_LEVEL.DEBUG_FUNCTION_EXIT, 4)


            Return False
        End Try

    End Function


    ''' <summary>
    ''' Gives the printed character written into the out tag. Any token not listed yields "", so
    ''' this list has to cover the same tokens as the punctuation test or the tag comes out empty.
    ''' </summary>
    Private Function SelectAndSayGrammarPunctuationToLiteralCharacter(ByVal v_strGrammarPunctuationConstant As String) As String

        Try
            Dim strPunctuationConstant As String = ""

            Select Case v_strGrammarPunctuationConstant
                Case "<exclamation_mark>" : strPunctuationConstant = "!"
                Case "<close_paren>" : strPunctuationConstant = ")"
                Case "<colon>" : strPunctuationConstant = ":"
                Case "<comma>" : strPunctuationConstant = ","
                Case "<hyphen>" : strPunctuationConstant = "-"
                Case "<open_paren>" : strPunctuationConstant = "("
                Case "<period>" : strPunctuationConstant = "."
                Case "<question_mark>" : strPunctuationConstant = "?"
                Case "<semi_colon>" : strPunctuationConstant = ";"
                Case "<plus>" : strPunctuationConstant = "+"
                Case "<dollars>" : strPunctuationConstant = "$"
                Case "<percent>" : strPunctuationConstant = "%"
                Case "<ampersand>" : strPunctuationConstant = "&"
                Case "<underscore>" : strPunctuationConstant = "_"
                Case Else : strPunctuationConstant = ""

            End Select
            Return strPunctuationConstant
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920805, "Error occurred while getting select and say punctuation literal character from constant. " & ex.Message.ToString, ACTIVITY_LOG_LEVEL.MINOR_ERROR, ex, 4)

            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Gives the words the speaker must say for a token, which is written into the grammar as the
    ''' item's spoken content. For example, "&lt;semi_colon&gt;" is spoken as "semicolon" and
    ''' "&lt;open_paren&gt;" as "open paren".
    ''' </summary>
    Private Function SelectAndSayGrammarPunctuationToLiteralFullString(ByVal v_strGrammarPunctuationConstant As String) As String

        Try
            Dim strPunctuationConstant As String = ""

            Select Case v_strGrammarPunctuationConstant
                Case "<exclamation_mark>" : strPunctuationConstant = "exclamation mark"
                Case "<close_paren>" : strPunctuationConstant = "close paren"
                Case "<colon>" : strPunctuationConstant = "colon"
                Case "<comma>" : strPunctuationConstant = "comma"
                Case "<hyphen>" : strPunctuationConstant = "hyphen"
                Case "<open_paren>" : strPunctuationConstant = "open paren"
                Case "<period>" : strPunctuationConstant = "period"
                Case "<question_mark>" : strPunctuationConstant = "question mark"
                Case "<semi_colon>" : strPunctuationConstant = "semicolon"
                Case "<plus>" : strPunctuationConstant = "plus"
                Case "<dollars>" : strPunctuationConstant = "dollars"
                Case "<percent>" : strPunctuationConstant = "percent"
                Case "<ampersand>" : strPunctuationConstant = "ampersand"
                Case "<underscore>" : strPunctuationConstant = "underscore"
                Case Else : strPunctuationConstant = ""

            End Select
            Return strPunctuationConstant
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920801, "Error occurred while getting select and say punctuation string from constant. " & ex.Message.ToString, ACTIVITY_LOG_LEVEL.MINOR_ERROR, ex, 4)

            Return ""
        End Try

    End Function


    ''' <summary>
    ''' Replaces each entry that contains a punctuation token with the bare token, dropping any
    ''' surrounding text. For example, "50&lt;percent&gt;" becomes "&lt;percent&gt;". The first
    ''' token in this order wins. The returned list is the same object the caller passed, so it is
    ''' changed in place. A Nothing entry throws, since there is no Try here.
    ''' </summary>
    Private Function CleanUpSelectAndSayWords(ByRef v_colWordList As Collections.Generic.List(Of String)) As Collections.Generic.List(Of String)
        Dim colwordList As List(Of String) = v_colWordList
        For i As Integer = 0 To colwordList.Count - 1
            If colwordList(i).Contains("<plus>") Then
                colwordList(i) = "<plus>"
            ElseIf colwordList(i).Contains("<dollars>") Then
                colwordList(i) = "<dollars>"
            ElseIf colwordList(i).Contains("<percent>") Then
                colwordList(i) = "<percent>"
            ElseIf colwordList(i).Contains("<ampersand>") Then
                colwordList(i) = "<ampersand>"
            ElseIf colwordList(i).Contains("<underscore>") Then
                colwordList(i) = "<underscore>"
            ElseIf colwordList(i).Contains("<period>") Then
                colwordList(i) = "<period>"
            ElseIf colwordList(i).Contains("<exclamation_mark>") Then
                colwordList(i) = "<exclamation_mark>"
            ElseIf colwordList(i).Contains("<question_mark>") Then
                colwordList(i) = "<question_mark>"
            ElseIf colwordList(i).Contains("<comma>") Then
                colwordList(i) = "<comma>"
            ElseIf colwordList(i).Contains("<colon>") Then
                colwordList(i) = "<colon>"
            ElseIf colwordList(i).Contains("<semi_colon>") Then
                colwordList(i) = "<semi_colon>"
            ElseIf colwordList(i).Contains("<hyphen>") Then
                colwordList(i) = "<hyphen>"
            ElseIf colwordList(i).Contains("<open_paren>") Then
                colwordList(i) = "<open_paren>"
            ElseIf colwordList(i).Contains("<close_paren>") Then
                colwordList(i) = "<close_paren>"
            End If
        Next
        Return colwordList
    End Function

    ''' <summary>
    ''' The same replacement over an array, in the same order. The array is changed in place, and
    ''' the same reference is returned.
    ''' </summary>
    Private Function CleanUpSelectAndSayWordsArray(ByRef v_strWordList As String()) As String()
        Dim colwordList As String() = v_strWordList
        For i As Integer = 0 To colwordList.Count - 1
            If colwordList(i).Contains("<plus>") Then
                colwordList(i) = "<plus>"
            ElseIf colwordList(i).Contains("<dollars>") Then
                colwordList(i) = "<dollars>"
            ElseIf colwordList(i).Contains("<percent>") Then
                colwordList(i) = "<percent>"
            ElseIf colwordList(i).Contains("<ampersand>") Then
                colwordList(i) = "<ampersand>"
            ElseIf colwordList(i).Contains("<underscore>") Then
                colwordList(i) = "<underscore>"
            ElseIf colwordList(i).Contains("<period>") Then
                colwordList(i) = "<period>"
            ElseIf colwordList(i).Contains("<exclamation_mark>") Then
                colwordList(i) = "<exclamation_mark>"
            ElseIf colwordList(i).Contains("<question_mark>") Then
                colwordList(i) = "<question_mark>"
            ElseIf colwordList(i).Contains("<comma>") Then
                colwordList(i) = "<comma>"
            ElseIf colwordList(i).Contains("<colon>") Then
                colwordList(i) = "<colon>"
            ElseIf colwordList(i).Contains("<semi_colon>") Then
                colwordList(i) = "<semi_colon>"
            ElseIf colwordList(i).Contains("<hyphen>") Then
                colwordList(i) = "<hyphen>"
            ElseIf colwordList(i).Contains("<open_paren>") Then
                colwordList(i) = "<open_paren>"
            ElseIf colwordList(i).Contains("<close_paren>") Then
                colwordList(i) = "<close_paren>"
            End If
        Next
        Return colwordList
    End Function

#End Region

End Class
