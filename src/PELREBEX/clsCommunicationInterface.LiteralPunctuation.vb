' Rewrites a piece of dictated text just before it is assembled with earlier text. Punctuation
' characters and blank-line breaks that come right after a trigger word ("literal", "lateral",
' "littoral" or "written") become the spoken words period, colon, comma, quote or paragraph, and
' the spacing and case around those words are then tidied. Two class fields set elsewhere drive
' it: the context string of the last dropped text, and a flag that turns off every "lateral" rule.
' The steps run in a fixed order: a context-chosen rewrite of the leading character, which also
' raises the ByRef backspace count, then whole-text rewrites for each trigger word, then spacing
' fixes, then lowercasing after those words, then context-driven lowercasing and punctuation
' spacing. The function returns True on success or empty input, and False after logging any
' exception.
Imports System.Text.RegularExpressions
Imports MXLOGGING
Imports RALDEREN

Partial Public Class clsCommunicationInterface

#Region "Functions"

    ''' <summary>
    ''' Replace literal punctuation and new lines with punctuation
    ''' </summary>
    ''' <param name="r_strSubstitutedText">Text to process</param>
    ''' <param name="r_shtCharactersToBackSpace">Number of characters to backspace during text assembly</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ProcessLiteralPunctuation(ByRef r_strSubstitutedText As String,
                                               ByRef r_shtCharactersToBackSpace As Int16) As Boolean

        '-------------------------------------------------------------------------------------------
        ' 07/18/2011 - Developed
        '-------------------------------------------------------------------------------------------

        Try

            ' Every exit path writes its own closing log entry: the empty-input return, the normal
            ' return and the error handler. A new early return should keep that pairing.
            m_clsMXLogging.UpdateActivityLog(922096, "Enter", 4, 4)

            ' In Visual Basic, comparing a string to "" with = is also true for Nothing, so null
            ' input returns True here as well. The backspace count is left exactly as the caller
            ' passed it.
            If r_strSubstitutedText = "" Then
                m_clsMXLogging.UpdateActivityLog(922097, "Exit - Nothing To Process", 4, 4)
                Return True
            End If

            'To accommodate our new command set, we need to handle literal punctuation differently
            'Example: Test literal\n\nComma\n\ntest again
            'Example 2: Test literal period literal period literal period
            '---------------------------------------------------------------------------------------------------
            'Get starting with newlines and other punctuation
            'If the last dropped text was a delimited substitution, then only process "begins with newlines"
            'this is specifically to handle formatting issues when using delimiters and "literal"
            '---------------------------------------------------------------------------------------------------

            If m_strLastDroppedTextContext = "literal" Or (Not m_blnSkipBuiltInLateralSubstitutions And m_strLastDroppedTextContext = "lateral") Then

                'Check to see if the substituted text starts with these characters.

                If r_strSubstitutedText.StartsWith(vbLf & vbLf) Then

                    ' Replace with start 1 and count 1 rewrites only the first occurrence, and
                    ' StartsWith has just shown that this is the leading one. Any later blank
                    ' lines are left for the whole-text pass further down. The branches are
                    ' exclusive, so at most one leading sequence is rewritten per call. The
                    ' leading space in " paragraph" separates the word from whatever text came
                    ' before it.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf, " paragraph", 1, 1)

                    ' The count is raised to a floor, never lowered: an incoming 3 (or zero, or a
                    ' negative value) becomes 7, and an incoming 10 stays 10. Seven is the length
                    ' of "literal" and of "lateral", the context words matched exactly in this
                    ' branch.
                    If r_shtCharactersToBackSpace < 7 Then r_shtCharactersToBackSpace = 7

                ElseIf r_strSubstitutedText.StartsWith(".") Then

                    ' Example: context "literal", text ". Then" becomes " period Then", and the
                    ' backspace count becomes at least 7. The lowercasing pass near the end later
                    ' turns it into " period then".
                    r_strSubstitutedText = Replace(r_strSubstitutedText, ".", " period", 1, 1)

                    If r_shtCharactersToBackSpace < 7 Then r_shtCharactersToBackSpace = 7

                ElseIf r_strSubstitutedText.StartsWith(":") Then

                    ' Same floor of 7 as the other exact-context cases. Only the first colon
                    ' changes; any later colon in the text stays a character unless a trigger word
                    ' precedes it.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, ":", " colon", 1, 1)

                    If r_shtCharactersToBackSpace < 7 Then r_shtCharactersToBackSpace = 7

                ElseIf r_strSubstitutedText.StartsWith(",") Then

                    ' A leading comma follows the same single-replacement rule as the period and
                    ' colon cases above.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, ",", " comma", 1, 1)

                    If r_shtCharactersToBackSpace < 7 Then r_shtCharactersToBackSpace = 7

                ElseIf r_strSubstitutedText.StartsWith(" """) Then

                    ' A space then a double quote at the start becomes " quote " with a trailing
                    ' space. For example, a space, a quote and Hi becomes " quote Hi". This check
                    ' is separate from the bare-quote check below because StartsWith on a quote is
                    ' false when a space comes first.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, " """, " quote ", 1, 1)

                    If r_shtCharactersToBackSpace < 7 Then r_shtCharactersToBackSpace = 7

                ElseIf r_strSubstitutedText.StartsWith("""") Then

                    ' A bare leading double quote also becomes " quote " with a trailing space, so
                    ' the next word stays separated. If the text already had a space after the
                    ' quote, the double-space cleanup for quote later collapses it.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, """", " quote ", 1, 1)

                    If r_shtCharactersToBackSpace < 7 Then r_shtCharactersToBackSpace = 7

                End If

            ElseIf m_strLastDroppedTextContext.EndsWith(" literal") Or (Not m_blnSkipBuiltInLateralSubstitutions And m_strLastDroppedTextContext.EndsWith(" lateral")) Then

                ' Contexts such as "Test literal" land here, where the trigger word ends a longer
                ' phrase. The floor rises to 8, the length of " literal" or " lateral" including
                ' its leading space.
                If r_strSubstitutedText.StartsWith(vbLf & vbLf) Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf, " paragraph", 1, 1)
                    ' Example: context "Test literal", text "\n\nNext". The first blank-line pair
                    ' becomes " paragraph" and a count of 5 becomes 8.
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith(".") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ".", " period", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith(":") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ":", " colon", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith(",") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ",", " comma", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith(" """) Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, " """, " quote ", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith("""") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, """", " quote ", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                End If

            ElseIf m_strLastDroppedTextContext = "Literal" Or (Not m_blnSkipBuiltInLateralSubstitutions And m_strLastDroppedTextContext = "Lateral") Then

                ' Same as the lower-case exact branch, but a capitalised context produces
                ' capitalised words (Paragraph, Period and so on). That lets the case-specific
                ' rewrites and cleanups later in the function recognise them.
                If r_strSubstitutedText.StartsWith(vbLf & vbLf) Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf, " Paragraph", 1, 1)
                    If r_shtCharactersToBackSpace < 7 Then r_shtCharactersToBackSpace = 7

                ElseIf r_strSubstitutedText.StartsWith(".") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ".", " Period", 1, 1)
                    If r_shtCharactersToBackSpace < 7 Then r_shtCharactersToBackSpace = 7

                ElseIf r_strSubstitutedText.StartsWith(":") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ":", " Colon", 1, 1)
                    If r_shtCharactersToBackSpace < 7 Then r_shtCharactersToBackSpace = 7

                ElseIf r_strSubstitutedText.StartsWith(",") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ",", " Comma", 1, 1)
                    If r_shtCharactersToBackSpace < 7 Then r_shtCharactersToBackSpace = 7

                ElseIf r_strSubstitutedText.StartsWith(" """) Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, " """, " Quote ", 1, 1)
                    If r_shtCharactersToBackSpace < 7 Then r_shtCharactersToBackSpace = 7

                ElseIf r_strSubstitutedText.StartsWith("""") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, """", " Quote ", 1, 1)
                    If r_shtCharactersToBackSpace < 7 Then r_shtCharactersToBackSpace = 7

                End If

            ElseIf m_strLastDroppedTextContext.EndsWith(" Literal") Or (Not m_blnSkipBuiltInLateralSubstitutions And m_strLastDroppedTextContext.EndsWith(" Lateral")) Then

                ' Capitalised suffix form (for example "Test Literal"), floor 8 for the same
                ' length reason as the lower-case suffix branch.
                If r_strSubstitutedText.StartsWith(vbLf & vbLf) Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf, " Paragraph", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith(".") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ".", " Period", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith(":") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ":", " Colon", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith(",") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ",", " Comma", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith(" """) Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, " """, " Quote ", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith("""") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, """", " Quote ", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                End If

            End If

            '---------------------------------------------------------------------------------------------------
            ' Littoral Test
            '---------------------------------------------------------------------------------------------------

            If m_strLastDroppedTextContext = "littoral" Then

                ' A separate If rather than another ElseIf of the literal chain. No context can
                ' end in two different trigger words, so at most one of the literal, littoral and
                ' written chains changes the text. The "littoral" rules ignore the lateral flag.
                ' The floor is 8, the length of "littoral".
                If r_strSubstitutedText.StartsWith(vbLf & vbLf) Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf, " paragraph", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith(".") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ".", " period", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith(":") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ":", " colon", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith(",") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ",", " comma", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith(" """) Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, " """, " quote ", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith("""") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, """", " quote ", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                End If

            ElseIf m_strLastDroppedTextContext.EndsWith(" littoral") Then

                ' Suffix form of "littoral", so the floor is 9, the length of " littoral" with its
                ' leading space.
                If r_strSubstitutedText.StartsWith(vbLf & vbLf) Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf, " paragraph", 1, 1)
                    If r_shtCharactersToBackSpace < 9 Then r_shtCharactersToBackSpace = 9

                ElseIf r_strSubstitutedText.StartsWith(".") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ".", " period", 1, 1)
                    If r_shtCharactersToBackSpace < 9 Then r_shtCharactersToBackSpace = 9

                ElseIf r_strSubstitutedText.StartsWith(":") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ":", " colon", 1, 1)
                    If r_shtCharactersToBackSpace < 9 Then r_shtCharactersToBackSpace = 9

                ElseIf r_strSubstitutedText.StartsWith(",") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ",", " comma", 1, 1)
                    If r_shtCharactersToBackSpace < 9 Then r_shtCharactersToBackSpace = 9

                ElseIf r_strSubstitutedText.StartsWith(" """) Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, " """, " quote ", 1, 1)
                    If r_shtCharactersToBackSpace < 9 Then r_shtCharactersToBackSpace = 9

                ElseIf r_strSubstitutedText.StartsWith("""") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, """", " quote ", 1, 1)
                    If r_shtCharactersToBackSpace < 9 Then r_shtCharactersToBackSpace = 9

                End If

            ElseIf m_strLastDroppedTextContext = "Littoral" Then

                ' Capitalised exact "Littoral" produces capitalised words, with the same floor of
                ' 8 as the lower-case exact branch.
                If r_strSubstitutedText.StartsWith(vbLf & vbLf) Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf, " Paragraph", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith(".") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ".", " Period", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith(":") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ":", " Colon", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith(",") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ",", " Comma", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith(" """) Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, " """, " Quote ", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith("""") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, """", " Quote ", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                End If


            ElseIf m_strLastDroppedTextContext.EndsWith(" Littoral") Then

                ' Capitalised suffix form, floor 9.
                If r_strSubstitutedText.StartsWith(vbLf & vbLf) Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf, " Paragraph", 1, 1)
                    If r_shtCharactersToBackSpace < 9 Then r_shtCharactersToBackSpace = 9

                ElseIf r_strSubstitutedText.StartsWith(".") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ".", " Period", 1, 1)
                    If r_shtCharactersToBackSpace < 9 Then r_shtCharactersToBackSpace = 9

                ElseIf r_strSubstitutedText.StartsWith(":") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ":", " Colon", 1, 1)
                    If r_shtCharactersToBackSpace < 9 Then r_shtCharactersToBackSpace = 9

                ElseIf r_strSubstitutedText.StartsWith(",") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ",", " Comma", 1, 1)
                    If r_shtCharactersToBackSpace < 9 Then r_shtCharactersToBackSpace = 9

                ElseIf r_strSubstitutedText.StartsWith(" """) Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, " """, " Quote ", 1, 1)
                    If r_shtCharactersToBackSpace < 9 Then r_shtCharactersToBackSpace = 9

                ElseIf r_strSubstitutedText.StartsWith("""") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, """", " Quote ", 1, 1)
                    If r_shtCharactersToBackSpace < 9 Then r_shtCharactersToBackSpace = 9

                End If

            End If

            '---------------------------------------------------------------------------------------------------
            ' Written Test
            '---------------------------------------------------------------------------------------------------

            If m_strLastDroppedTextContext = "written" Then

                ' The "written" branches differ from the literal and littoral ones in two ways. A
                ' leading double quote becomes " quote" with no trailing space, and there is no
                ' separate space-then-quote case in these four branches.
                If r_strSubstitutedText.StartsWith(vbLf & vbLf) Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf, " paragraph", 1, 1)
                    If r_shtCharactersToBackSpace < 7 Then r_shtCharactersToBackSpace = 7

                ElseIf r_strSubstitutedText.StartsWith(".") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ".", " period", 1, 1)
                    If r_shtCharactersToBackSpace < 7 Then r_shtCharactersToBackSpace = 7

                ElseIf r_strSubstitutedText.StartsWith(":") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ":", " colon", 1, 1)
                    If r_shtCharactersToBackSpace < 7 Then r_shtCharactersToBackSpace = 7

                ElseIf r_strSubstitutedText.StartsWith(",") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ",", " comma", 1, 1)
                    If r_shtCharactersToBackSpace < 7 Then r_shtCharactersToBackSpace = 7

                ElseIf r_strSubstitutedText.StartsWith("""") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, """", " quote", 1, 1)
                    If r_shtCharactersToBackSpace < 7 Then r_shtCharactersToBackSpace = 7

                End If

            ElseIf m_strLastDroppedTextContext.EndsWith(" written") Then

                ' Suffix form " written", so the floor is 8, the length of that phrase including
                ' its space.
                If r_strSubstitutedText.StartsWith(vbLf & vbLf) Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf, " paragraph", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith(".") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ".", " period", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith(":") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ":", " colon", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith(",") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ",", " comma", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith("""") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, """", " quote", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                End If

            ElseIf m_strLastDroppedTextContext = "Written" Then

                ' Capitalised exact "Written", floor 7 like the lower-case exact branch.
                If r_strSubstitutedText.StartsWith(vbLf & vbLf) Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf, " Paragraph", 1, 1)
                    If r_shtCharactersToBackSpace < 7 Then r_shtCharactersToBackSpace = 7

                ElseIf r_strSubstitutedText.StartsWith(".") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ".", " Period", 1, 1)
                    If r_shtCharactersToBackSpace < 7 Then r_shtCharactersToBackSpace = 7

                ElseIf r_strSubstitutedText.StartsWith(":") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ":", " Colon", 1, 1)
                    If r_shtCharactersToBackSpace < 7 Then r_shtCharactersToBackSpace = 7

                ElseIf r_strSubstitutedText.StartsWith(",") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ",", " Comma", 1, 1)
                    If r_shtCharactersToBackSpace < 7 Then r_shtCharactersToBackSpace = 7

                ElseIf r_strSubstitutedText.StartsWith("""") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, """", " Quote", 1, 1)
                    If r_shtCharactersToBackSpace < 7 Then r_shtCharactersToBackSpace = 7

                End If

            ElseIf m_strLastDroppedTextContext.EndsWith(" Written") Then

                ' Capitalised suffix form " Written", floor 8.
                If r_strSubstitutedText.StartsWith(vbLf & vbLf) Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf, " Paragraph", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith(".") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ".", " Period", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith(":") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ":", " Colon", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith(",") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, ",", " Comma", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                ElseIf r_strSubstitutedText.StartsWith("""") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, """", " Quote", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                End If

            ElseIf m_strLastDroppedTextContext.EndsWith("written") Then

                ' Reached only when the context ends in "written" without matching the four
                ' branches above, for example when no space precedes the word. Here only a leading
                ' space-then-quote is rewritten, to " quote", with a floor of 8.
                If r_strSubstitutedText.StartsWith(" """) Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, " """, " quote", 1, 1)
                    If r_shtCharactersToBackSpace < 8 Then r_shtCharactersToBackSpace = 8

                End If

            End If

            'Search for "literal" punctuation throughout the text
            'Example: My word literal comma literal period

            If r_strSubstitutedText <> "" Then

                ' The whole-text pass for "literal" runs whatever the context. These Replace calls
                ' have no count, so every occurrence is rewritten. The paragraph form gets a
                ' trailing space to keep the next word apart: "Test literal\n\nNext" becomes "Test
                ' paragraph Next", and the regex pass later makes it "Test paragraph next".
                r_strSubstitutedText = Replace(r_strSubstitutedText, " literal" & vbLf & vbLf, " paragraph ")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Literal" & vbLf & vbLf, " Paragraph ")
                ' The trigger word and its punctuation mark are replaced together, with no space
                ' added after. For example, "My word literal, ok" becomes "My word comma ok".
                r_strSubstitutedText = Replace(r_strSubstitutedText, " literal.", " period")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Literal.", " Period")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " literal:", " colon")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Literal:", " Colon")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " literal,", " comma")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Literal,", " Comma")
                ' Two quote forms are handled, with and without a space between the word and the
                ' quote. Both produce a trailing space after "quote"; the later trim and collapse
                ' steps remove it where it ends the text or doubles up.
                r_strSubstitutedText = Replace(r_strSubstitutedText, " literal """, " quote ")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Literal """, " Quote ")

                r_strSubstitutedText = Replace(r_strSubstitutedText, " literal""", " quote ")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Literal""", " Quote ")

                ' After a line break only the capitalised spelling is matched, and the line break
                ' itself is kept in front of the result. The double-newline lines and the
                ' single-newline lines produce the same result on "\n\nLiteral.", because the
                ' single-newline pattern keeps the first break untouched.
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf & "Literal" & vbLf & vbLf, vbLf & vbLf & "Paragraph ")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf & "Literal.", vbLf & vbLf & "Period")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf & "Literal:", vbLf & vbLf & "Colon")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf & "Literal,", vbLf & vbLf & "Comma")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & "Literal" & vbLf & vbLf, vbLf & "Paragraph ")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & "Literal.", vbLf & "Period")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & "Literal:", vbLf & "Colon")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & "Literal,", vbLf & "Comma")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & "Literal """, vbLf & "Quote ")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & "Literal""", vbLf & "Quote ")

                ' These patterns have no leading space, so they are only applied when the text
                ' itself begins with the trigger word. Once the guard passes, though, the
                ' replacements are unanchored and rewrite every matching occurrence anywhere in
                ' the text.
                If r_strSubstitutedText.StartsWith("Literal") Or
                        r_strSubstitutedText.StartsWith("literal") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, "literal" & vbLf & vbLf, "paragraph ")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Literal" & vbLf & vbLf, "Paragraph ")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "literal.", "period")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Literal.", "Period")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "literal:", "colon")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Literal:", "Colon")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "literal,", "comma")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Literal,", "Comma")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "literal """, "quote ")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Literal """, "Quote ")

                    r_strSubstitutedText = Replace(r_strSubstitutedText, "literal""", "quote ")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Literal""", "Quote ")

                End If

                'Check for word "Literal period" at start of row. setting it to just "period"
                If r_strSubstitutedText.StartsWith("Literal paragraph") Or
                    r_strSubstitutedText.StartsWith("literal paragraph") Then
                    ' The spoken-word forms ("literal paragraph" and so on) come from dictation in
                    ' which the punctuation was already spelled out. Only the trigger word is
                    ' dropped. The StartsWith test is anchored, but the Replace that follows is
                    ' not.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "literal paragraph", "paragraph")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Literal paragraph", "Paragraph")
                End If

                If r_strSubstitutedText.StartsWith("Literal period") Or
                    r_strSubstitutedText.StartsWith("literal period") Then
                    ' Example: "literal period okay" becomes "period okay". A later " literal
                    ' period" inside the same text is removed by this unanchored replace too.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "literal period", "period")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Literal period", "Period")
                End If

                If r_strSubstitutedText.StartsWith("Literal colon") Or
                    r_strSubstitutedText.StartsWith("literal colon") Then
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "literal colon", "colon")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Literal colon", "Colon")
                End If

                If r_strSubstitutedText.StartsWith("Literal comma") Or
                    r_strSubstitutedText.StartsWith("literal comma") Then
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "literal comma", "comma")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Literal comma", "Comma")
                End If

                If r_strSubstitutedText.StartsWith("Literal quote") Or
                    r_strSubstitutedText.StartsWith("literal quote") Then
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "literal quote", "quote")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Literal quote", "Quote")
                End If

                'Check for word "Literal period" to the end of row. setting it to just "period"
                r_strSubstitutedText = Replace(r_strSubstitutedText, " literal paragraph", " paragraph")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Literal paragraph", " Paragraph")
                ' Mid-text spoken forms need the leading space so that words merely ending in the
                ' trigger letters are not cut. For example, "Go literal period" becomes "Go
                ' period".
                r_strSubstitutedText = Replace(r_strSubstitutedText, " literal period", " period")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Literal period", " Period")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " literal colon", " colon")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Literal colon", " Colon")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " literal comma", " comma")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Literal comma", " Comma")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " literal quote", " quote")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Literal quote", " Quote")

            End If

            '--------------------

            If Not m_blnSkipBuiltInLateralSubstitutions Then
                ' The flag set elsewhere turns off every lateral rule, here and in the
                ' leading-character chain. This block rewrites only the forms listed: blank-line
                ' breaks anywhere, a period, comma or quote after a line break, and the
                ' spoken-word forms. A space followed by "lateral." is not among them.
                If r_strSubstitutedText <> "" Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, " lateral" & vbLf & vbLf, " paragraph ")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, " Lateral" & vbLf & vbLf, " Paragraph ")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf & "Lateral" & vbLf & vbLf, vbLf & vbLf & "Paragraph ")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf & "Lateral.", vbLf & vbLf & "Period")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf & "Lateral,", vbLf & vbLf & "Comma")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & "Lateral" & vbLf & vbLf, vbLf & "Paragraph ")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & "Lateral.", vbLf & "Period")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & "Lateral,", vbLf & "Comma")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & "Lateral """, vbLf & "Quote ")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & "Lateral""", vbLf & "Quote ")

                    ' When the text begins with "lateral", only the blank-line form is rewritten.
                    ' Like the literal guard, the replace it guards is unanchored.
                    If r_strSubstitutedText.StartsWith("Lateral") Or r_strSubstitutedText.StartsWith("lateral") Then
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "lateral" & vbLf & vbLf, "paragraph ")
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "Lateral" & vbLf & vbLf, "Paragraph ")
                    End If
                    If r_strSubstitutedText.StartsWith("Lateral paragraph") Or
                        r_strSubstitutedText.StartsWith("lateral paragraph") Then
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "lateral paragraph", "paragraph")
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "Lateral paragraph", "Paragraph")
                    End If

                    If r_strSubstitutedText.StartsWith("Lateral period") Or
                        r_strSubstitutedText.StartsWith("lateral period") Then
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "lateral period", "period")
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "Lateral period", "Period")
                    End If

                    If r_strSubstitutedText.StartsWith("Lateral colon") Or
                        r_strSubstitutedText.StartsWith("lateral colon") Then
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "lateral colon", "colon")
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "Lateral colon", "Colon")
                    End If

                    If r_strSubstitutedText.StartsWith("Lateral comma") Or
                        r_strSubstitutedText.StartsWith("lateral comma") Then
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "lateral comma", "comma")
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "Lateral comma", "Comma")
                    End If

                    If r_strSubstitutedText.StartsWith("Lateral quote") Or
                        r_strSubstitutedText.StartsWith("lateral quote") Then
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "lateral quote", "quote")
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "Lateral quote", "Quote")
                    End If

                    ' Same spoken-word cleanup as for literal, so "Go lateral comma" becomes "Go
                    ' comma". It runs only when the lateral flag is off.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, " lateral paragraph", " paragraph")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, " Lateral paragraph", " Paragraph")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, " lateral period", " period")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, " Lateral period", " Period")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, " lateral colon", " colon")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, " Lateral colon", " Colon")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, " lateral comma", " comma")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, " Lateral comma", " Comma")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, " lateral quote", " quote")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, " Lateral quote", " Quote")

                End If

            End If

            '----------------

            If r_strSubstitutedText <> "" Then

                ' The "littoral" whole-text pass mirrors the "literal" one pattern for pattern and
                ' runs whatever the context or the lateral flag. For example, "Hi littoral, there"
                ' becomes "Hi comma there".
                r_strSubstitutedText = Replace(r_strSubstitutedText, " littoral" & vbLf & vbLf, " paragraph ")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Littoral" & vbLf & vbLf, " Paragraph ")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " littoral.", " period")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Littoral.", " Period")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " littoral:", " colon")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Littoral:", " Colon")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " littoral,", " comma")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Littoral,", " Comma")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " littoral """, " quote ")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Littoral """, " Quote ")

                r_strSubstitutedText = Replace(r_strSubstitutedText, " littoral""", " quote ")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Littoral""", " Quote ")

                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf & "Littoral" & vbLf & vbLf, vbLf & vbLf & "Paragraph ")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf & "Littoral.", vbLf & vbLf & "Period")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf & "Littoral:", vbLf & vbLf & "Colon")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf & "Littoral,", vbLf & vbLf & "Comma")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & "Littoral" & vbLf & vbLf, vbLf & "Paragraph ")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & "Littoral.", vbLf & "Period")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & "Littoral:", vbLf & "Colon")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & "Littoral,", vbLf & "Comma")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & "Littoral """, vbLf & "Quote ")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & "Littoral""", vbLf & "Quote ")

                ' When the text begins with the word, these unanchored rewrites apply to every
                ' occurrence, as in the literal block.
                If r_strSubstitutedText.StartsWith("Littoral") Or r_strSubstitutedText.StartsWith("littoral") Then
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "littoral" & vbLf & vbLf, "paragraph ")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Littoral" & vbLf & vbLf, "Paragraph ")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "littoral.", "period")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Littoral.", "Period")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "littoral:", "colon")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Littoral:", "Colon")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "littoral,", "comma")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Littoral,", "Comma")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "littoral """, "quote ")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Littoral """, "Quote ")

                    r_strSubstitutedText = Replace(r_strSubstitutedText, "littoral""", "quote ")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Littoral""", "Quote ")

                End If

                'Check for word "Littoral period" at start of row. setting it to just "period"
                If r_strSubstitutedText.StartsWith("Littoral paragraph") Or
                    r_strSubstitutedText.StartsWith("littoral paragraph") Then
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "littoral paragraph", "paragraph")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Littoral paragraph", "Paragraph")
                End If

                If r_strSubstitutedText.StartsWith("Littoral period") Or
                    r_strSubstitutedText.StartsWith("littoral period") Then
                    ' Example: "Littoral period next" becomes "Period next".
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "littoral period", "period")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Littoral period", "Period")
                End If

                If r_strSubstitutedText.StartsWith("Littoral colon") Or
                    r_strSubstitutedText.StartsWith("littoral colon") Then
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "littoral colon", "colon")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Littoral colon", "Colon")
                End If

                If r_strSubstitutedText.StartsWith("Littoral comma") Or
                    r_strSubstitutedText.StartsWith("littoral comma") Then
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "littoral comma", "comma")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Littoral comma", "Comma")
                End If

                If r_strSubstitutedText.StartsWith("Littoral quote") Or
                    r_strSubstitutedText.StartsWith("littoral quote") Then
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "littoral quote", "quote")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Littoral quote", "Quote")
                End If

                'Check for word "Littoral period" to the end of row. setting it to just "period"
                r_strSubstitutedText = Replace(r_strSubstitutedText, " littoral paragraph", " paragraph")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Littoral paragraph", " Paragraph")
                ' Mid-text spoken forms; the leading space keeps the match to the separate word.
                r_strSubstitutedText = Replace(r_strSubstitutedText, " littoral period", " period")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Littoral period", " Period")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " littoral colon", " colon")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Littoral colon", " Colon")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " littoral comma", " comma")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Littoral comma", " Comma")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " littoral quote", " quote")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Littoral quote", " Quote")

            End If

            If r_strSubstitutedText <> "" Then

                ' The "written" pass also covers quotes after a line break, in both the with-space
                ' and no-space forms. Its spoken-word quote rewrites differ from the other words:
                ' they produce "quote " with a trailing space.
                r_strSubstitutedText = Replace(r_strSubstitutedText, " written" & vbLf & vbLf, " paragraph ")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Written" & vbLf & vbLf, " Paragraph ")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " written.", " period")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Written.", " Period")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " written:", " colon")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Written:", " Colon")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " written,", " comma")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Written,", " Comma")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " written""", " quote ")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Written""", " Quote ")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " written """, " quote ")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Written """, " Quote ")

                ' Only the capitalised spelling is matched directly after a line break; the line
                ' break is kept in front of the replacement word.
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf & "Written" & vbLf & vbLf, vbLf & vbLf & "Paragraph ")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf & "Written.", vbLf & vbLf & "Period")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf & "Written:", vbLf & vbLf & "Colon")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf & "Written,", vbLf & vbLf & "Comma")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf & "Written""", vbLf & vbLf & "Quote ")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & vbLf & "Written """, vbLf & vbLf & "Quote ")

                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & "Written" & vbLf & vbLf, vbLf & "Paragraph ")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & "Written.", vbLf & "Period")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & "Written:", vbLf & "Colon")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & "Written,", vbLf & "Comma")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & "Written""", vbLf & "Quote ")
                r_strSubstitutedText = Replace(r_strSubstitutedText, vbLf & "Written """, vbLf & "Quote ")

                ' When the text starts with "written", these unanchored rewrites apply across the
                ' whole text.
                If r_strSubstitutedText.StartsWith("Written") Or r_strSubstitutedText.StartsWith("written") Then

                    r_strSubstitutedText = Replace(r_strSubstitutedText, "written" & vbLf & vbLf, "paragraph ")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Written" & vbLf & vbLf, "Paragraph ")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "written.", "period")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Written.", "Period")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "written:", "colon")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Written:", "Colon")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "written,", "comma")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Written,", "Comma")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "written""", "quote ")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Written""", "Quote ")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "written """, "quote ")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Written """, "Quote ")

                End If

                'Check for word "Written period" at start of row. setting it to just "period"
                If r_strSubstitutedText.StartsWith("Written paragraph") Or
                    r_strSubstitutedText.StartsWith("written paragraph") Then
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "written paragraph", "paragraph")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Written paragraph", "Paragraph")
                End If

                If r_strSubstitutedText.StartsWith("Written period") Or
                    r_strSubstitutedText.StartsWith("written period") Then
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "written period", "period")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Written period", "Period")
                End If

                If r_strSubstitutedText.StartsWith("Written colon") Or
                    r_strSubstitutedText.StartsWith("written colon") Then
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "written colon", "colon")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Written colon", "Colon")
                End If

                If r_strSubstitutedText.StartsWith("Written comma") Or
                    r_strSubstitutedText.StartsWith("written comma") Then
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "written comma", "comma")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Written comma", "Comma")
                End If

                If r_strSubstitutedText.StartsWith("Written quote") Or
                    r_strSubstitutedText.StartsWith("written quote") Then
                    ' Example: "written quote Hi" becomes "quote  Hi" with two spaces. The quote
                    ' double-space collapse further down reduces that to "quote Hi".
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "written quote", "quote ")
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "Written quote", "Quote ")
                End If

                'Check for word "Written period" to the end of row. setting it to just "period"
                r_strSubstitutedText = Replace(r_strSubstitutedText, " written paragraph", " paragraph")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Written paragraph", " Paragraph")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " written period", " period")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Written period", " Period")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " written colon", " colon")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Written colon", " Colon")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " written comma", " comma")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Written comma", " Comma")
                ' Example: "He said written quote" becomes "He said quote " here. The
                ' trailing-space trim for quote then removes the final space.
                r_strSubstitutedText = Replace(r_strSubstitutedText, " written quote", " quote ")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Written quote", " Quote ")

            End If

            'If the last dropped text ends with paragraph, add a space at the beginning of the text if there is none

            If m_strLastDroppedTextContext.ToLower().EndsWith("paragraph") Then
                ' Applies when the previous drop ended in paragraph, in any case. Non-empty text
                ' that starts with neither a line break nor a space gets one space in front, so
                ' "Hello" after "new paragraph" becomes " Hello". Later steps for paragraph
                ' contexts rely on this leading space.
                If r_strSubstitutedText <> "" Then
                    If Not (r_strSubstitutedText.StartsWith(vbLf)) And Not (r_strSubstitutedText.StartsWith(vbCr)) Then
                        If Not (r_strSubstitutedText.StartsWith(" ")) Then
                            r_strSubstitutedText = " " & r_strSubstitutedText
                        End If
                    End If
                End If
            End If

            'Add convert two spaces sometimes present when dictating punctuation and numbers to 1.
            If (r_strSubstitutedText <> "") Then
                ' Collapses the double space produced when a " paragraph " rewrite sits before
                ' text that already had a space. For example, "Test literal\n\n Next" gives "Test
                ' paragraph  Next", which becomes "Test paragraph Next". Each pass halves one pair
                ' only, so three spaces become two.
                r_strSubstitutedText = Replace(r_strSubstitutedText, " Paragraph  ", " Paragraph ")
                r_strSubstitutedText = Replace(r_strSubstitutedText, " paragraph  ", " paragraph ")

            End If

            'Remove spaces at the end of the text when dictating paragraph
            If r_strSubstitutedText.EndsWith("paragraph ") Or r_strSubstitutedText.EndsWith("Paragraph ") Then
                ' TrimEnd with no arguments strips all trailing whitespace, line breaks included,
                ' not just the space added by the paragraph rewrites. For example, "Test
                ' literal\n\n" becomes "Test paragraph " and then "Test paragraph".
                r_strSubstitutedText = r_strSubstitutedText.TrimEnd()
            End If

            '' Remove space after Quote
            If (r_strSubstitutedText.EndsWith("Quote ")) Or (r_strSubstitutedText.EndsWith("quote ")) Then
                ' Unlike the paragraph case, only space characters are trimmed here, so trailing
                ' line breaks before the spaces are kept.
                r_strSubstitutedText = r_strSubstitutedText.TrimEnd(CType(" ", Char))
            End If

            'Add a leading space after a dropped quote
            If m_strLastDroppedTextContext.EndsWith("Quote") Or m_strLastDroppedTextContext.EndsWith("quote") Then
                ' The space is added whenever the context ends in quote, even if the text already
                ' starts with a space or with punctuation. The leading-period check below undoes
                ' it for text starting with a period.
                r_strSubstitutedText = " " & r_strSubstitutedText
            End If

            ' These replacements pass the Binary comparison explicitly and are case-sensitive,
            ' hence one line per spelling. The first pair joins a period to the quote word; the
            ' second pair collapses a double space after it to one.
            r_strSubstitutedText = Replace(r_strSubstitutedText, "quote .", "quote.", 1, -1, CompareMethod.Binary)
            r_strSubstitutedText = Replace(r_strSubstitutedText, "Quote .", "Quote.", 1, -1, CompareMethod.Binary)
            r_strSubstitutedText = Replace(r_strSubstitutedText, "quote  ", "quote ", 1, -1, CompareMethod.Binary)
            r_strSubstitutedText = Replace(r_strSubstitutedText, "Quote  ", "Quote ", 1, -1, CompareMethod.Binary)

            If m_strLastDroppedTextContext.EndsWith("Quote") Or m_strLastDroppedTextContext.EndsWith("quote") Then
                ' Example: context ending in "quote", text ". Next". Adding the space gives " .
                ' Next", and TrimStart here restores ". Next". TrimStart removes every leading
                ' space, not just one.
                If r_strSubstitutedText.StartsWith(" .") Then
                    r_strSubstitutedText = r_strSubstitutedText.TrimStart(CType(" ", Char))
                End If
            End If

            'This function handles the special case of trailing and leading paragraphs
            'For paragraph command
            Dim strPattern As String = "(Colon|colon|Period|period|Paragraph|paragraph)\s([a-z])"

            ' IgnoreCase lets the alternation match any casing of the three words and lets [a-z]
            ' match capital letters too. \s accepts any whitespace, including line breaks, which
            ' the next check filters out. The match set is taken from the text as it stood when
            ' the loop began; reassigning the variable inside the loop does not change it.
            For Each ItMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)

                ' Matches whose whitespace is a carriage return or line feed are skipped, so a
                ' word that starts a new line after period or paragraph keeps its capital. "Stop
                ' period\nAgain" is left as it is.
                If Not ((ItMatch.Groups(0).Value.Contains(vbLf)) Or (ItMatch.Groups(0).Value.Contains(vbCr))) Then
                    ' The match is rebuilt as the word, one plain space and the lower-cased
                    ' letter, so a tab is also turned into a space. For example, "Stop period
                    ' Next" becomes "Stop period next". Count 1 rewrites the first occurrence of
                    ' that exact text, so repeated identical matches each get changed on their own
                    ' turn. Text no longer present is left unchanged.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, ItMatch.Groups(0).Value, ItMatch.Groups(1).Value & " " & ItMatch.Groups(2).Value.ToLower(), 1, 1)
                End If

            Next


            ' Covers contexts that are exactly paragraph or end in it, including forms with a
            ' trailing space. For a context ending in "paragraph" without a space, the text
            ' already begins with the added space, so this only lowers that space. Example:
            ' context "paragraph " with text "Hello" is not given a space and becomes "hello".
            If (m_strLastDroppedTextContext.ToLower() = "paragraph") Or (m_strLastDroppedTextContext.ToLower() = "paragraph ") Or
               (m_strLastDroppedTextContext.ToLower().EndsWith(" paragraph")) Or (m_strLastDroppedTextContext.ToLower().EndsWith(" paragraph ")) Or
               (m_strLastDroppedTextContext.EndsWith("Paragraph ")) Then


                ' Lowers only the first character, splitting the work by length so that Substring
                ' is never called on an empty string. Empty text is left unchanged.
                If r_strSubstitutedText.Length > 1 Then
                    r_strSubstitutedText = r_strSubstitutedText.Chars(0).ToString().ToLower() & r_strSubstitutedText.Substring(1, (r_strSubstitutedText.Length - 1))
                ElseIf r_strSubstitutedText.Length = 1 Then
                    r_strSubstitutedText = r_strSubstitutedText.Chars(0).ToString().ToLower()
                Else
                    r_strSubstitutedText = r_strSubstitutedText

                End If

            End If

            'If paragraph is leading, lowercase the first letter after the space
            If (m_strLastDroppedTextContext.EndsWith("Paragraph") Or m_strLastDroppedTextContext.EndsWith("paragraph")) Then
                ' Character 0 is expected to be the space added or found by the space-prefix step
                ' for paragraph contexts. It is rebuilt as a fresh space with character 1 lowered.
                ' Example: context "new paragraph", text "Hello" becomes " Hello" and then "
                ' hello". Text of length 2 such as " H" becomes " h"; shorter text is kept.
                If Not (r_strSubstitutedText.StartsWith(vbLf)) And Not (r_strSubstitutedText.StartsWith(vbCr)) Then
                    If r_strSubstitutedText.Length > 2 Then
                        r_strSubstitutedText = " " & r_strSubstitutedText.Chars(1).ToString().ToLower() & r_strSubstitutedText.Substring(2, (r_strSubstitutedText.Length - 2))
                    ElseIf r_strSubstitutedText.Length = 2 Then
                        r_strSubstitutedText = " " & r_strSubstitutedText.Chars(1).ToString().ToLower()
                    Else
                        r_strSubstitutedText = r_strSubstitutedText

                    End If
                End If
            End If


            'For Period Command
            If (m_strLastDroppedTextContext.ToLower() = "period") Or (m_strLastDroppedTextContext.ToLower() = "period ") Or
                (m_strLastDroppedTextContext.ToLower().EndsWith(" period")) Or (m_strLastDroppedTextContext.ToLower().EndsWith(" period ")) Or
                (m_strLastDroppedTextContext.EndsWith("Period ")) Then
                ' Runs after a context that ends in period (any case for the lower-cased tests).
                ' Text without a leading space has its first character lowered: "Yes" becomes
                ' "yes". Otherwise the character after the space is lowered and exactly one
                ' leading space is rebuilt: " The end" becomes " the end".
                If Not (r_strSubstitutedText.StartsWith(" ")) Then
                    If r_strSubstitutedText.Length > 1 Then
                        r_strSubstitutedText = r_strSubstitutedText.Chars(0).ToString().ToLower() & r_strSubstitutedText.Substring(1, (r_strSubstitutedText.Length - 1))
                    ElseIf r_strSubstitutedText.Length = 1 Then
                        r_strSubstitutedText = r_strSubstitutedText.Chars(0).ToString().ToLower()
                    End If
                Else
                    ' A single space alone, or empty text after the earlier steps, falls through
                    ' unchanged.
                    If r_strSubstitutedText.Length > 2 Then
                        r_strSubstitutedText = " " & r_strSubstitutedText.Chars(1).ToString().ToLower() & r_strSubstitutedText.Substring(2, (r_strSubstitutedText.Length - 2))
                    ElseIf r_strSubstitutedText.Length = 2 Then
                        r_strSubstitutedText = " " & r_strSubstitutedText.Chars(1).ToString().ToLower()
                    Else
                        r_strSubstitutedText = r_strSubstitutedText

                    End If
                End If

            End If

            'For Colon command
            If (m_strLastDroppedTextContext.ToLower() = "colon") Or (m_strLastDroppedTextContext.ToLower() = "colon ") Or
                (m_strLastDroppedTextContext.ToLower().EndsWith(" colon")) Or (m_strLastDroppedTextContext.ToLower().EndsWith(" colon ")) Or
                (m_strLastDroppedTextContext.EndsWith("Colon ")) Then
                ' Same rule as the period case, for contexts ending in colon: "Note colon"
                ' followed by " Then" gives " then", and "Then" alone gives "then".
                If Not (r_strSubstitutedText.StartsWith(" ")) Then
                    If r_strSubstitutedText.Length > 1 Then
                        r_strSubstitutedText = r_strSubstitutedText.Chars(0).ToString().ToLower() & r_strSubstitutedText.Substring(1, (r_strSubstitutedText.Length - 1))
                    ElseIf r_strSubstitutedText.Length = 1 Then
                        r_strSubstitutedText = r_strSubstitutedText.Chars(0).ToString().ToLower()
                    End If
                Else
                    If r_strSubstitutedText.Length > 2 Then
                        r_strSubstitutedText = " " & r_strSubstitutedText.Chars(1).ToString().ToLower() & r_strSubstitutedText.Substring(2, (r_strSubstitutedText.Length - 2))
                    ElseIf r_strSubstitutedText.Length = 2 Then
                        r_strSubstitutedText = " " & r_strSubstitutedText.Chars(1).ToString().ToLower()
                    Else
                        r_strSubstitutedText = r_strSubstitutedText

                    End If
                End If

            End If

            'remove space before punctuation when dictating literal and/or paragraph next to each other
            'From: But literal period paragraph, no
            '      But paragraph. Literal comma, I was
            'To: But. No
            'To: But paragraph, I was
            r_strSubstitutedText = Replace(r_strSubstitutedText, "paragraph .", "paragraph.", 1, -1, CompareMethod.Binary)
            ' Binary comparison makes these case-sensitive, so each spelling has its own line.
            ' Only a single space between the paragraph word and the mark is removed.
            r_strSubstitutedText = Replace(r_strSubstitutedText, "paragraph ,", "paragraph,", 1, -1, CompareMethod.Binary)
            r_strSubstitutedText = Replace(r_strSubstitutedText, "paragraph :", "paragraph:", 1, -1, CompareMethod.Binary)
            r_strSubstitutedText = Replace(r_strSubstitutedText, "Paragraph .", "Paragraph.", 1, -1, CompareMethod.Binary)
            r_strSubstitutedText = Replace(r_strSubstitutedText, "Paragraph ,", "Paragraph,", 1, -1, CompareMethod.Binary)
            r_strSubstitutedText = Replace(r_strSubstitutedText, "Paragraph :", "Paragraph:", 1, -1, CompareMethod.Binary)

            ' Undoes the space added after a paragraph context when the text begins with
            ' punctuation. Example: context "paragraph", text ", then". The space prefix gives " ,
            ' then", lowering character 1 leaves the comma as it is, and TrimStart here restores
            ' ", then".
            If m_strLastDroppedTextContext.ToLower().EndsWith("paragraph") Then
                If r_strSubstitutedText.StartsWith(" .") Then
                    r_strSubstitutedText = r_strSubstitutedText.TrimStart(CType(" ", Char))
                ElseIf r_strSubstitutedText.StartsWith(" ,") Then
                    r_strSubstitutedText = r_strSubstitutedText.TrimStart(CType(" ", Char))
                ElseIf r_strSubstitutedText.StartsWith(" :") Then
                    r_strSubstitutedText = r_strSubstitutedText.TrimStart(CType(" ", Char))
                End If

            End If

            ' Normal exit; the same True result as the empty-input exit at the top.
            m_clsMXLogging.UpdateActivityLog(922098, "Exit", 4, 4)

            Return True

        Catch ex As Exception

            ' Any exception is logged with its message and object, and the function returns False.
            ' Rewrites already assigned to the ByRef text, and any raised backspace count, are not
            ' undone before returning.
            m_clsMXLogging.UpdateActivityLog(922099, "Error occurred processing literal punctuation. " & ex.Message.ToString(), 1, ex, 4)
            m_clsMXLogging.UpdateActivityLog(922100, "Exit", 4, 4)

            Return False

        End Try

    End Function 'ProcessLiteralPunctuation

#End Region

End Class
