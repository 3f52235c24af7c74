' Converts spoken digit words that follow the marker word literal or numeric into digits in
' dictated text. ProcessLiteralSmallNumbers takes the text about to be dropped, a backspace count
' and a parallel copy of the text, all by reference, and rewrites them in place. It returns False
' only when an exception is caught. The new text is compared with m_strLastDroppedTextContext, the
' context of the previous drop, so a marker ended in one drop and a number spoken in the next are
' still joined, by backspacing over the marker. Digits run from zero to nine, literal rules before
' numeric ones, and two closing checks adjust the backspace count.
Option Explicit On

Imports System.Text.RegularExpressions
Imports PELREBEX.MXLogging


Partial Public Class clsCommunicationInterface

    ''' <summary>
    ''' Works through the digits zero to nine, in that order, applying the same four steps to each
    ''' for the literal marker and then for the numeric marker. First, whole phrases such as
    ''' "literal zero" become the bare digit. Second, phrases such as "literal 0" do the same.
    ''' Third, a marker left at the end of the previous drop is joined to a word number at the start
    ''' of this text. Fourth, a repeated word after an already dropped digit is removed. The
    ''' backspace count ends as passed in, or as 0, 7, 8 or 9, whichever branch ran last.
    ''' </summary>
    Private Function ProcessLiteralSmallNumbers(ByRef r_strSubstitutedText As String, ByRef r_shtCharactersToBackSpace As Short,
            ByRef r_strSubstitutedTextLiteralSmallNumber As String) As Boolean
        ' Any exception inside the rules goes to the Catch below, which logs it and returns False.
        ' Changes already made to the ByRef arguments before the failure stay in place.
        Try
            ' Entry and exit are logged with separate IDs, so the activity log shows whether a
            ' call finished normally or through the Catch.
            m_clsMXLogging.UpdateActivityLog(922234, "Enter", MXLogging.MXLogging.eSeverity.Information, 4)

            ' VB string equality treats Nothing as equal to "", so a Nothing text also takes this
            ' early exit. None of the three ByRef arguments is changed on this path.
            If r_strSubstitutedText = "" Then
                m_clsMXLogging.UpdateActivityLog(922235, "Exit - Nothing To Process", MXLogging.MXLogging.eSeverity.Information, 4)
                ' Empty input counts as success, so a caller checking the Boolean sees no error
                ' for a drop with no text.
                Return True
            End If

            ' The flag records whether the caller asked for a backspace before any rule below
            ' runs. Later steps overwrite r_shtCharactersToBackSpace with 7, 0, 8 or 9, but this
            ' flag keeps the value seen on entry, and every word-number removal rule that follows
            ' a bare digit consults it.
            Dim blnPerformSymbolAutopunctuationBackspace As Boolean = False
            ' Only a strictly positive count sets the flag. A count of 0 or a negative count both
            ' leave it False, which allows the bare-digit removal rules to run.
            If r_shtCharactersToBackSpace > 0 Then blnPerformSymbolAutopunctuationBackspace = True

            'if previous dropped text = literal and current dropped text starts with " zero", the set to "0"
            'rule expects a space between literal and zero. so determine whether the character before zero is space instead of using "\\sig(\\s)*literal(\\s)+zero\\b" expression
            Dim strPattern As String = ""
            ' The word boundaries stop the phrase from matching inside a longer word. For example,
            ' "literal zeros" is left alone because "zero" is followed by another letter. The
            ' match is case-insensitive, so "Literal Zero" also matches.
            strPattern = "\b(literal zero)\b"
            ' Regex.Matches works on the string held when it was called, so reassigning
            ' r_strSubstitutedText inside the loop does not disturb the iteration. Each
            ' replacement is done by the matched text, not by position, so shifted offsets do not
            ' matter. For example, "literal zero, literal zero" gives two matches: the first pass
            ' yields "0, literal zero" and the second "0, 0".
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                ' Replace with start 1 and count 1 changes only the first remaining occurrence of
                ' the matched phrase. That is why one iteration per match rewrites each occurrence
                ' exactly once.
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "0", 1, 1)
                ' The parallel string keeps the marker word and takes only the digit, so "literal
                ' zero" becomes "literal 0" there but "0" in the main text. The two strings
                ' diverge on purpose: one holds what is typed, the other keeps the marker next to
                ' the digit.
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "literal 0", 1, 1)
            Next
            ' Runs on text the previous loop has already rewritten, to catch speech output that
            ' delivered the digit itself after the marker. The trailing boundary means "literal
            ' 05" is not matched, because "0" is followed by another digit.
            strPattern = "\b(literal 0)\b"
            ' In the parallel string the replacement text equals the pattern, so an exact-case
            ' "literal 0" stays the same there. Only a differently cased match such as "Literal 0"
            ' is normalized to lower case.
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "0", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "literal 0", 1, 1)
            Next
            ' Joins a marker that ended the previous drop with a word number that starts this one.
            ' Both sides are lowered before comparing. For example, context "type literal" and
            ' text " zero please" becomes "0 please", and the parallel string gets the same
            ' change. If m_strLastDroppedTextContext is Nothing, ToLower throws here and the
            ' method returns False.
            If m_strLastDroppedTextContext.ToLower.EndsWith("literal") And r_strSubstitutedText.ToLower.StartsWith(" zero") = True Then
                ' CompareMethod.Text makes this Replace case-insensitive, matching the lowered
                ' StartsWith test above, so " Zero" is replaced as well. Because the test
                ' confirmed the prefix, the first occurrence is the one at the start.
                r_strSubstitutedText = Replace(r_strSubstitutedText, " zero", "0", 1, 1, CompareMethod.Text)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, " zero", "0", 1, 1, CompareMethod.Text)
                ' Seven is the length of the word "literal", the marker already on screen from the
                ' previous drop. The digit produced here has no leading space, so it sits where
                ' the marker stood.
                r_shtCharactersToBackSpace = 7
            End If
            ' Handles a word number that arrives right after a digit already dropped, with no
            ' leading space. Any context ending in "literal 0" also ends in "0", so the outer test
            ' is met by any context ending in that digit. The inner test is what separates the two
            ' cases. This step cannot fire together with the one above: that step needs a leading
            ' space, and it leaves the text starting with "0".
            If (m_strLastDroppedTextContext.ToLower.EndsWith("literal 0") Or m_strLastDroppedTextContext.ToLower.EndsWith("0")) And r_strSubstitutedText.ToLower.StartsWith("zero") = True Then
                ' When the context ends in a bare "0" that is not preceded by the marker, for
                ' example "room 10", the removal depends on the entry flag rather than happening
                ' unconditionally.
                If m_strLastDroppedTextContext.ToLower.EndsWith("literal 0") = False Then
                    ' If the caller asked for a backspace on entry, the word is kept and the
                    ' caller's count stays untouched. Only when no backspace was requested is the
                    ' repeated word dropped.
                    If blnPerformSymbolAutopunctuationBackspace = False Then
                        ' Removes only the first "zero", which the prefix test proved is at the
                        ' start. For example, text "zero next" becomes " next" and keeps its
                        ' space.
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "zero", "", 1, 1, CompareMethod.Text)
                        r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "zero", "", 1, 1, CompareMethod.Text)
                        ' With the word removed, nothing on screen has to be erased before the
                        ' rest of the text is dropped.
                        r_shtCharactersToBackSpace = 0
                    End If
                Else
                    ' After "literal 0" the removal is unconditional: the entry flag is ignored
                    ' and the word is cut from both strings. For example, context "literal 0" with
                    ' text "Zero" leaves an empty text and a count of 0.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "zero", "", 1, 1, CompareMethod.Text)
                    r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "zero", "", 1, 1, CompareMethod.Text)
                    r_shtCharactersToBackSpace = 0
                End If
            End If

            'if previous dropped text = numeric and current dropped text starts with " zero", the set to "0"
            'rule expects a space between numeric and zero. so determine whether the character before zero is space instead of using "\\sig(\\s)*numeric(\\s)+zero\\b" expression
            strPattern = "\b(numeric zero)\b"
            ' The numeric rules for zero run after the literal ones, on text those rules may
            ' already have changed. For example, "numeric zero and literal zero" has its literal
            ' part rewritten first, then this loop turns the rest into "0 and 0".
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "0", 1, 1)
                ' As in the literal case, the parallel string keeps the marker, here as "numeric
                ' 0". This lets that string tell the two markers apart after the main text has
                ' lost both.
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "numeric 0", 1, 1)
            Next
            strPattern = "\b(numeric 0)\b"
            ' Catches "numeric 0" when the speech output already gave the digit. Both strings then
            ' hold the bare "0" in the main text and "numeric 0" in the parallel copy.
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "0", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "numeric 0", 1, 1)
            Next
            ' Context "code numeric" with text " zero" becomes "0", and the count becomes 7. Seven
            ' is also the length of "numeric", so the same count serves both markers.
            If m_strLastDroppedTextContext.ToLower.EndsWith("numeric") And r_strSubstitutedText.ToLower.StartsWith(" zero") = True Then
                r_strSubstitutedText = Replace(r_strSubstitutedText, " zero", "0", 1, 1, CompareMethod.Text)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, " zero", "0", 1, 1, CompareMethod.Text)
                r_shtCharactersToBackSpace = 7
            End If
            ' Context "numeric 0" or any context ending in "0", followed by text starting "zero",
            ' triggers the removal. A context ending in "numeric 0" cannot also end in "literal
            ' 0", so at most one of the two zero-removal steps finds the marker form.
            If (m_strLastDroppedTextContext.ToLower.EndsWith("numeric 0") Or m_strLastDroppedTextContext.ToLower.EndsWith("0")) And r_strSubstitutedText.ToLower.StartsWith("zero") = True Then
                If m_strLastDroppedTextContext.ToLower.EndsWith("numeric 0") = False Then
                    ' The bare-digit case again respects the backspace requested on entry. A
                    ' context like "50" followed by "zero" keeps the word when the caller passed a
                    ' positive count.
                    If blnPerformSymbolAutopunctuationBackspace = False Then
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "zero", "", 1, 1, CompareMethod.Text)
                        r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "zero", "", 1, 1, CompareMethod.Text)
                        r_shtCharactersToBackSpace = 0
                    End If
                Else
                    ' Unconditional removal after "numeric 0". Text "zero, then" becomes ", then"
                    ' with a backspace of 0.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "zero", "", 1, 1, CompareMethod.Text)
                    r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "zero", "", 1, 1, CompareMethod.Text)
                    r_shtCharactersToBackSpace = 0
                End If
            End If


            'if previous dropped text = literal and current dropped text starts with " one", the set to "1"
            'rule expects a space between literal and one. so determine whether the character before one is space instead of using "\\sig(\\s)*literal(\\s)+one\\b" expression
            strPattern = "\b(literal one)\b"
            ' The digit one follows the zero pattern. Here "literal one" in "say literal one now"
            ' gives "say 1 now" in the main text and "say literal 1 now" in the parallel copy.
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "1", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "literal 1", 1, 1)
            Next
            strPattern = "\b(literal 1)\b"
            ' Digits already rewritten by the zero rules are not touched here, because this
            ' pattern needs the digit 1 right after the marker and a word boundary after it.
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "1", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "literal 1", 1, 1)
            Next
            ' Context ending "literal" and text " one two" becomes "1 two", with a count of 7. The
            ' rest of the text is still checked by the rules for two that follow.
            If m_strLastDroppedTextContext.ToLower.EndsWith("literal") And r_strSubstitutedText.ToLower.StartsWith(" one") = True Then
                r_strSubstitutedText = Replace(r_strSubstitutedText, " one", "1", 1, 1, CompareMethod.Text)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, " one", "1", 1, 1, CompareMethod.Text)
                r_shtCharactersToBackSpace = 7
            End If
            ' Context ending "1", such as "page 1" or "literal 1", with text starting "one" is the
            ' repeated-word case. The marker form removes the word outright, while a bare digit
            ' defers to the entry flag.
            If (m_strLastDroppedTextContext.ToLower.EndsWith("literal 1") Or m_strLastDroppedTextContext.ToLower.EndsWith("1")) And r_strSubstitutedText.ToLower.StartsWith("one") = True Then
                If m_strLastDroppedTextContext.ToLower.EndsWith("literal 1") = False Then
                    If blnPerformSymbolAutopunctuationBackspace = False Then
                        ' Case-insensitive removal of the first "one", which the prefix test has
                        ' placed at the start of the text.
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "one", "", 1, 1, CompareMethod.Text)
                        r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "one", "", 1, 1, CompareMethod.Text)
                        r_shtCharactersToBackSpace = 0
                    End If
                Else
                    ' After "literal 1", text "one." becomes "." and the count 0, whatever the
                    ' caller passed.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "one", "", 1, 1, CompareMethod.Text)
                    r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "one", "", 1, 1, CompareMethod.Text)
                    r_shtCharactersToBackSpace = 0
                End If
            End If


            'if previous dropped text = numeric and current dropped text starts with " one", the set to "1"
            'rule expects a space between numeric and one. so determine whether the character before one is space instead of using "\\sig(\\s)*numeric(\\s)+one\\b" expression
            strPattern = "\b(numeric one)\b"
            ' Numeric one rules run only after every literal one rule has finished. For example,
            ' "numeric one" in "numeric one x" gives "1 x" and "numeric 1 x".
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "1", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "numeric 1", 1, 1)
            Next
            strPattern = "\b(numeric 1)\b"
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "1", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "numeric 1", 1, 1)
            Next
            ' Context "numeric" with text " one" becomes "1" with a count of 7. This overwrites
            ' any count set earlier in the same call.
            If m_strLastDroppedTextContext.ToLower.EndsWith("numeric") And r_strSubstitutedText.ToLower.StartsWith(" one") = True Then
                r_strSubstitutedText = Replace(r_strSubstitutedText, " one", "1", 1, 1, CompareMethod.Text)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, " one", "1", 1, 1, CompareMethod.Text)
                r_shtCharactersToBackSpace = 7
            End If
            ' The bare-digit removal for one again depends on the entry flag. The marker form
            ' "numeric 1" always removes the word.
            If (m_strLastDroppedTextContext.ToLower.EndsWith("numeric 1") Or m_strLastDroppedTextContext.ToLower.EndsWith("1")) And r_strSubstitutedText.ToLower.StartsWith("one") = True Then
                If m_strLastDroppedTextContext.ToLower.EndsWith("numeric 1") = False Then
                    If blnPerformSymbolAutopunctuationBackspace = False Then
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "one", "", 1, 1, CompareMethod.Text)
                        r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "one", "", 1, 1, CompareMethod.Text)
                        r_shtCharactersToBackSpace = 0
                    End If
                Else
                    ' After "numeric 1", text "one more" becomes " more" with a backspace of 0.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "one", "", 1, 1, CompareMethod.Text)
                    r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "one", "", 1, 1, CompareMethod.Text)
                    r_shtCharactersToBackSpace = 0
                End If
            End If

            'if previous dropped text = literal and current dropped text starts with " two", the set to "2"
            'rule expects a space between literal and two. so determine whether the character before two is space instead of using "\\sig(\\s)*literal(\\s)+two\\b" expression
            strPattern = "\b(literal two)\b"
            ' The digit two follows the same structure. "literal two" becomes "2" in the main text
            ' and "literal 2" in the parallel copy.
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "2", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "literal 2", 1, 1)
            Next
            strPattern = "\b(literal 2)\b"
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "2", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "literal 2", 1, 1)
            Next
            ' Context "literal" with text " two" becomes "2" and the count 7. After this the text
            ' no longer starts with " t", so the numeric homophone rule for " to" further down
            ' cannot also fire on it.
            If m_strLastDroppedTextContext.ToLower.EndsWith("literal") And r_strSubstitutedText.ToLower.StartsWith(" two") = True Then
                r_strSubstitutedText = Replace(r_strSubstitutedText, " two", "2", 1, 1, CompareMethod.Text)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, " two", "2", 1, 1, CompareMethod.Text)
                r_shtCharactersToBackSpace = 7
            End If
            ' A context ending "2", or "literal 2", followed by text starting "two" is handled as
            ' a repeated word. The bare-digit branch again consults the entry flag.
            If (m_strLastDroppedTextContext.ToLower.EndsWith("literal 2") Or m_strLastDroppedTextContext.ToLower.EndsWith("2")) And r_strSubstitutedText.ToLower.StartsWith("two") = True Then
                If m_strLastDroppedTextContext.ToLower.EndsWith("literal 2") = False Then
                    If blnPerformSymbolAutopunctuationBackspace = False Then
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "two", "", 1, 1, CompareMethod.Text)
                        r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "two", "", 1, 1, CompareMethod.Text)
                        r_shtCharactersToBackSpace = 0
                    End If
                Else
                    ' After "literal 2", text "two" is removed outright, leaving "" for that drop
                    ' and a count of 0.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "two", "", 1, 1, CompareMethod.Text)
                    r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "two", "", 1, 1, CompareMethod.Text)
                    r_shtCharactersToBackSpace = 0
                End If
            End If

            'if previous dropped text = numeric and current dropped text starts with " two", the set to "2"
            'rule expects a space between numeric and two. so determine whether the character before two is space instead of using "\\sig(\\s)*numeric(\\s)+two\\b" expression
            strPattern = "\b(numeric two)\b"
            ' Numeric rules for two. "numeric two three" becomes "2 three" in the main text and
            ' "numeric 2 three" in the parallel copy.
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "2", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "numeric 2", 1, 1)
            Next
            strPattern = "\b(numeric 2)\b"
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "2", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "numeric 2", 1, 1)
            Next
            ' Context "numeric" with text " two" becomes "2" and the count 7. This runs before the
            ' " to" homophone rule below, so a true " two" is converted here first.
            If m_strLastDroppedTextContext.ToLower.EndsWith("numeric") And r_strSubstitutedText.ToLower.StartsWith(" two") = True Then
                r_strSubstitutedText = Replace(r_strSubstitutedText, " two", "2", 1, 1, CompareMethod.Text)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, " two", "2", 1, 1, CompareMethod.Text)
                r_shtCharactersToBackSpace = 7
            End If
            ' Bare-digit or "numeric 2" context followed by "two" at the start, with the same
            ' split on the entry flag as the other digits.
            If (m_strLastDroppedTextContext.ToLower.EndsWith("numeric 2") Or m_strLastDroppedTextContext.ToLower.EndsWith("2")) And r_strSubstitutedText.ToLower.StartsWith("two") = True Then
                If m_strLastDroppedTextContext.ToLower.EndsWith("numeric 2") = False Then
                    If blnPerformSymbolAutopunctuationBackspace = False Then
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "two", "", 1, 1, CompareMethod.Text)
                        r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "two", "", 1, 1, CompareMethod.Text)
                        r_shtCharactersToBackSpace = 0
                    End If
                Else
                    ' After "numeric 2", text "two." becomes "." with no backspace.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "two", "", 1, 1, CompareMethod.Text)
                    r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "two", "", 1, 1, CompareMethod.Text)
                    r_shtCharactersToBackSpace = 0
                End If
            End If

            'even though "two", "too" and "to" are all pronounced the same, the STT engine should return "two" as "two" and "too" as "too" but it sometimes return "two" as "to" so look for it
            'if previous dropped text = numeric and current dropped text starts with " to", the set to "2"
            'rule expects a space between numeric and to. so determine whether the character before to is space instead of using "\\sig(\\s)*numeric(\\s)+to\\b" expression
            strPattern = "\b(numeric to)\b"
            ' The homophone rule exists only for the numeric marker, so "literal to" is not turned
            ' into a digit. Here "numeric to" becomes "2" in the main text and "numeric 2" in the
            ' parallel copy.
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "2", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "numeric 2", 1, 1)
            Next
            ' Context "numeric" with text " to" becomes "2" and the count 7, the same outcome as a
            ' spoken " two" after the marker.
            If m_strLastDroppedTextContext.ToLower.EndsWith("numeric") And r_strSubstitutedText.ToLower.StartsWith(" to") = True Then
                r_strSubstitutedText = Replace(r_strSubstitutedText, " to", "2", 1, 1, CompareMethod.Text)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, " to", "2", 1, 1, CompareMethod.Text)
                r_shtCharactersToBackSpace = 7
            End If
            'if previous dropped text = numeric 2 and current dropped text starts with "to", remove it
            If (m_strLastDroppedTextContext.ToLower.EndsWith("numeric 2") Or m_strLastDroppedTextContext.ToLower.EndsWith("2")) And Regex.IsMatch(r_strSubstitutedText, "^to\b", RegexOptions.IgnoreCase) = True Then
                ' CompareMethod.Text lets this remove a capitalized "To" as well, matching the
                ' case-insensitive regex test above.
                r_strSubstitutedText = Replace(r_strSubstitutedText, "to", "", 1, 1, CompareMethod.Text)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "to", "", 1, 1, CompareMethod.Text)
                ' The count is cleared here even when the context ended in a bare digit and the
                ' caller had requested a backspace.
                r_shtCharactersToBackSpace = 0
            End If

            'if previous dropped text = literal and current dropped text starts with " three", the set to "3"
            'rule expects a space between literal and three. so determine whether the character before three is space instead of using "\\sig(\\s)*literal(\\s)+three\\b" expression
            strPattern = "\b(literal three)\b"
            ' The digit three follows the same structure. "literal three" becomes "3" in the main
            ' text and "literal 3" in the parallel copy.
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "3", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "literal 3", 1, 1)
            Next
            strPattern = "\b(literal 3)\b"
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "3", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "literal 3", 1, 1)
            Next
            ' Context "literal" with text " three apples" becomes "3 apples" and the count 7.
            If m_strLastDroppedTextContext.ToLower.EndsWith("literal") And r_strSubstitutedText.ToLower.StartsWith(" three") = True Then
                r_strSubstitutedText = Replace(r_strSubstitutedText, " three", "3", 1, 1, CompareMethod.Text)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, " three", "3", 1, 1, CompareMethod.Text)
                r_shtCharactersToBackSpace = 7
            End If
            ' Context ending "3" followed by text starting "three" is treated as a repeated number
            ' word. The marker form "literal 3" always removes it.
            If (m_strLastDroppedTextContext.ToLower.EndsWith("literal 3") Or m_strLastDroppedTextContext.ToLower.EndsWith("3")) And r_strSubstitutedText.ToLower.StartsWith("three") = True Then
                If m_strLastDroppedTextContext.ToLower.EndsWith("literal 3") = False Then
                    If blnPerformSymbolAutopunctuationBackspace = False Then
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "three", "", 1, 1, CompareMethod.Text)
                        r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "three", "", 1, 1, CompareMethod.Text)
                        r_shtCharactersToBackSpace = 0
                    End If
                Else
                    ' After "literal 3", text "three" is removed from both strings and the count
                    ' set to 0.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "three", "", 1, 1, CompareMethod.Text)
                    r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "three", "", 1, 1, CompareMethod.Text)
                    r_shtCharactersToBackSpace = 0
                End If
            End If


            'if previous dropped text = numeric and current dropped text starts with " three", the set to "3"
            'rule expects a space between numeric and three. so determine whether the character before three is space instead of using "\\sig(\\s)*numeric(\\s)+three\\b" expression
            strPattern = "\b(numeric three)\b"
            ' Numeric rules for three. "numeric three" becomes "3" in the main text and "numeric
            ' 3" in the parallel copy.
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "3", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "numeric 3", 1, 1)
            Next
            strPattern = "\b(numeric 3)\b"
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "3", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "numeric 3", 1, 1)
            Next
            ' Context "numeric" with text " three" becomes "3" with a backspace of 7.
            If m_strLastDroppedTextContext.ToLower.EndsWith("numeric") And r_strSubstitutedText.ToLower.StartsWith(" three") = True Then
                r_strSubstitutedText = Replace(r_strSubstitutedText, " three", "3", 1, 1, CompareMethod.Text)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, " three", "3", 1, 1, CompareMethod.Text)
                r_shtCharactersToBackSpace = 7
            End If
            ' Context "numeric 3" or any context ending in "3", followed by "three", removes the
            ' word. For a bare digit it does so only if no backspace was requested on entry.
            If (m_strLastDroppedTextContext.ToLower.EndsWith("numeric 3") Or m_strLastDroppedTextContext.ToLower.EndsWith("3")) And r_strSubstitutedText.ToLower.StartsWith("three") = True Then
                If m_strLastDroppedTextContext.ToLower.EndsWith("numeric 3") = False Then
                    If blnPerformSymbolAutopunctuationBackspace = False Then
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "three", "", 1, 1, CompareMethod.Text)
                        r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "three", "", 1, 1, CompareMethod.Text)
                        r_shtCharactersToBackSpace = 0
                    End If
                Else
                    ' After "numeric 3", text "three, four" becomes ", four" with a count of 0.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "three", "", 1, 1, CompareMethod.Text)
                    r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "three", "", 1, 1, CompareMethod.Text)
                    r_shtCharactersToBackSpace = 0
                End If
            End If

            'if previous dropped text = literal and current dropped text starts with " four", the set to "4"
            'rule expects a space between literal and four. so determine whether the character before four is space instead of using "\\sig(\\s)*literal(\\s)+four\\b" expression
            strPattern = "\b(literal four)\b"
            ' The digit four follows the same structure. "literal four" becomes "4" in the main
            ' text and "literal 4" in the parallel copy.
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "4", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "literal 4", 1, 1)
            Next
            strPattern = "\b(literal 4)\b"
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "4", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "literal 4", 1, 1)
            Next
            ' Context "literal" with text " four" becomes "4" with a count of 7.
            If m_strLastDroppedTextContext.ToLower.EndsWith("literal") And r_strSubstitutedText.ToLower.StartsWith(" four") = True Then
                r_strSubstitutedText = Replace(r_strSubstitutedText, " four", "4", 1, 1, CompareMethod.Text)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, " four", "4", 1, 1, CompareMethod.Text)
                r_shtCharactersToBackSpace = 7
            End If
            ' Context ending "4" followed by text starting "four" takes the same two-way removal,
            ' split on whether the marker is present.
            If (m_strLastDroppedTextContext.ToLower.EndsWith("literal 4") Or m_strLastDroppedTextContext.ToLower.EndsWith("4")) And r_strSubstitutedText.ToLower.StartsWith("four") = True Then
                If m_strLastDroppedTextContext.ToLower.EndsWith("literal 4") = False Then
                    If blnPerformSymbolAutopunctuationBackspace = False Then
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "four", "", 1, 1, CompareMethod.Text)
                        r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "four", "", 1, 1, CompareMethod.Text)
                        r_shtCharactersToBackSpace = 0
                    End If
                Else
                    ' After "literal 4", text "four" is removed outright.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "four", "", 1, 1, CompareMethod.Text)
                    r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "four", "", 1, 1, CompareMethod.Text)
                    r_shtCharactersToBackSpace = 0
                End If
            End If


            'if previous dropped text = numeric and current dropped text starts with " four", the set to "4"
            'rule expects a space between numeric and four. so determine whether the character before four is space instead of using "\\sig(\\s)*numeric(\\s)+four\\b" expression
            strPattern = "\b(numeric four)\b"
            ' Numeric rules for four run before the "for" homophone rule. "numeric four" becomes
            ' "4" in the main text and "numeric 4" in the parallel copy.
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "4", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "numeric 4", 1, 1)
            Next
            strPattern = "\b(numeric 4)\b"
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "4", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "numeric 4", 1, 1)
            Next
            ' Context "numeric" with text " four" becomes "4" with a count of 7. The text then
            ' starts with "4", so the " for" rule below no longer matches it.
            If m_strLastDroppedTextContext.ToLower.EndsWith("numeric") And r_strSubstitutedText.ToLower.StartsWith(" four") = True Then
                r_strSubstitutedText = Replace(r_strSubstitutedText, " four", "4", 1, 1, CompareMethod.Text)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, " four", "4", 1, 1, CompareMethod.Text)
                r_shtCharactersToBackSpace = 7
            End If
            ' Removal after "numeric 4" or a bare "4", with the entry flag guarding the bare-digit
            ' case.
            If (m_strLastDroppedTextContext.ToLower.EndsWith("numeric 4") Or m_strLastDroppedTextContext.ToLower.EndsWith("4")) And r_strSubstitutedText.ToLower.StartsWith("four") = True Then
                If m_strLastDroppedTextContext.ToLower.EndsWith("numeric 4") = False Then
                    If blnPerformSymbolAutopunctuationBackspace = False Then
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "four", "", 1, 1, CompareMethod.Text)
                        r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "four", "", 1, 1, CompareMethod.Text)
                        r_shtCharactersToBackSpace = 0
                    End If
                Else
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "four", "", 1, 1, CompareMethod.Text)
                    r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "four", "", 1, 1, CompareMethod.Text)
                    r_shtCharactersToBackSpace = 0
                End If
            End If

            'even though "four" and "for" are pronounced the same, the STT engine sometimes returns "four" as "for" so look for it
            'if previous dropped text = numeric and current dropped text starts with " for", the set to "4"
            'rule expects a space between numeric and for. so determine whether the character before for is space instead of using "\\sig(\\s)*numeric(\\s)+for\\b" expression
            strPattern = "\b(numeric for)\b"
            ' As with "to", only the numeric marker has a homophone rule for four. Here "numeric
            ' for" becomes "4" and "numeric 4".
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "4", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "numeric 4", 1, 1)
            Next
            ' Context "numeric" with text " for" becomes "4" and the count 7.
            If m_strLastDroppedTextContext.ToLower.EndsWith("numeric") And r_strSubstitutedText.ToLower.StartsWith(" for") = True Then
                r_strSubstitutedText = Replace(r_strSubstitutedText, " for", "4", 1, 1, CompareMethod.Text)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, " for", "4", 1, 1, CompareMethod.Text)
                r_shtCharactersToBackSpace = 7
            End If
            'if previous dropped text = numeric 4 and current dropped text starts with "for", remove it
            If (m_strLastDroppedTextContext.ToLower.EndsWith("numeric 4") Or m_strLastDroppedTextContext.ToLower.EndsWith("4")) And Regex.IsMatch(r_strSubstitutedText, "^for\b", RegexOptions.IgnoreCase) = True Then
                ' Removes the first "for" regardless of case. With context "numeric 4", text "for
                ' now" becomes " now".
                r_strSubstitutedText = Replace(r_strSubstitutedText, "for", "", 1, 1, CompareMethod.Text)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "for", "", 1, 1, CompareMethod.Text)
                r_shtCharactersToBackSpace = 0
            End If

            'if previous dropped text = literal and current dropped text starts with " five", the set to "5"
            'rule expects a space between literal and five. so determine whether the character before five is space instead of using "\\sig(\\s)*literal(\\s)+five\\b" expression
            strPattern = "\b(literal five)\b"
            ' The digit five follows the same structure. "literal five" becomes "5" in the main
            ' text and "literal 5" in the parallel copy.
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "5", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "literal 5", 1, 1)
            Next
            strPattern = "\b(literal 5)\b"
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "5", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "literal 5", 1, 1)
            Next
            ' Context "literal" with text " five" becomes "5" and the count 7.
            If m_strLastDroppedTextContext.ToLower.EndsWith("literal") And r_strSubstitutedText.ToLower.StartsWith(" five") = True Then
                r_strSubstitutedText = Replace(r_strSubstitutedText, " five", "5", 1, 1, CompareMethod.Text)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, " five", "5", 1, 1, CompareMethod.Text)
                r_shtCharactersToBackSpace = 7
            End If
            ' Context ending "5" followed by text starting "five" is the repeated-word case.
            If (m_strLastDroppedTextContext.ToLower.EndsWith("literal 5") Or m_strLastDroppedTextContext.ToLower.EndsWith("5")) And r_strSubstitutedText.ToLower.StartsWith("five") = True Then
                If m_strLastDroppedTextContext.ToLower.EndsWith("literal 5") = False Then
                    If blnPerformSymbolAutopunctuationBackspace = False Then
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "five", "", 1, 1, CompareMethod.Text)
                        r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "five", "", 1, 1, CompareMethod.Text)
                        r_shtCharactersToBackSpace = 0
                    End If
                Else
                    ' After "literal 5", text "five" is removed and no backspace is needed.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "five", "", 1, 1, CompareMethod.Text)
                    r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "five", "", 1, 1, CompareMethod.Text)
                    r_shtCharactersToBackSpace = 0
                End If
            End If


            'if previous dropped text = numeric and current dropped text starts with " five", the set to "5"
            'rule expects a space between numeric and five. so determine whether the character before five is space instead of using "\\sig(\\s)*numeric(\\s)+five\\b" expression
            strPattern = "\b(numeric five)\b"
            ' Numeric rules for five. "numeric five" becomes "5" in the main text and "numeric 5"
            ' in the parallel copy.
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "5", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "numeric 5", 1, 1)
            Next
            strPattern = "\b(numeric 5)\b"
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "5", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "numeric 5", 1, 1)
            Next
            ' Context "numeric" with text " five" becomes "5" with a count of 7.
            If m_strLastDroppedTextContext.ToLower.EndsWith("numeric") And r_strSubstitutedText.ToLower.StartsWith(" five") = True Then
                r_strSubstitutedText = Replace(r_strSubstitutedText, " five", "5", 1, 1, CompareMethod.Text)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, " five", "5", 1, 1, CompareMethod.Text)
                r_shtCharactersToBackSpace = 7
            End If
            ' Removal after "numeric 5" or a bare "5", with the entry flag checked only in the
            ' bare-digit case.
            If (m_strLastDroppedTextContext.ToLower.EndsWith("numeric 5") Or m_strLastDroppedTextContext.ToLower.EndsWith("5")) And r_strSubstitutedText.ToLower.StartsWith("five") = True Then
                If m_strLastDroppedTextContext.ToLower.EndsWith("numeric 5") = False Then
                    If blnPerformSymbolAutopunctuationBackspace = False Then
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "five", "", 1, 1, CompareMethod.Text)
                        r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "five", "", 1, 1, CompareMethod.Text)
                        r_shtCharactersToBackSpace = 0
                    End If
                Else
                    ' After "numeric 5", text "five" is cut from both strings and the count set to
                    ' 0.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "five", "", 1, 1, CompareMethod.Text)
                    r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "five", "", 1, 1, CompareMethod.Text)
                    r_shtCharactersToBackSpace = 0
                End If
            End If


            'if previous dropped text = literal and current dropped text starts with " six", the set to "6"
            'rule expects a space between literal and six. so determine whether the character before six is space instead of using "\\sig(\\s)*literal(\\s)+six\\b" expression
            strPattern = "\b(literal six)\b"
            ' The digit six follows the same structure. "literal six" becomes "6" in the main text
            ' and "literal 6" in the parallel copy.
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "6", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "literal 6", 1, 1)
            Next
            strPattern = "\b(literal 6)\b"
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "6", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "literal 6", 1, 1)
            Next
            ' Context "literal" with text " six" becomes "6" with a count of 7.
            If m_strLastDroppedTextContext.ToLower.EndsWith("literal") And r_strSubstitutedText.ToLower.StartsWith(" six") = True Then
                r_strSubstitutedText = Replace(r_strSubstitutedText, " six", "6", 1, 1, CompareMethod.Text)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, " six", "6", 1, 1, CompareMethod.Text)
                r_shtCharactersToBackSpace = 7
            End If
            ' Context ending "6" followed by text starting "six" is treated as a repeated word.
            If (m_strLastDroppedTextContext.ToLower.EndsWith("literal 6") Or m_strLastDroppedTextContext.ToLower.EndsWith("6")) And r_strSubstitutedText.ToLower.StartsWith("six") = True Then
                If m_strLastDroppedTextContext.ToLower.EndsWith("literal 6") = False Then
                    If blnPerformSymbolAutopunctuationBackspace = False Then
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "six", "", 1, 1, CompareMethod.Text)
                        r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "six", "", 1, 1, CompareMethod.Text)
                        r_shtCharactersToBackSpace = 0
                    End If
                Else
                    ' After "literal 6", text "six" is removed with a backspace of 0.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "six", "", 1, 1, CompareMethod.Text)
                    r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "six", "", 1, 1, CompareMethod.Text)
                    r_shtCharactersToBackSpace = 0
                End If
            End If


            'if previous dropped text = numeric and current dropped text starts with " six", the set to "6"
            'rule expects a space between numeric and six. so determine whether the character before six is space instead of using "\\sig(\\s)*numeric(\\s)+six\\b" expression
            strPattern = "\b(numeric six)\b"
            ' Numeric rules for six. "numeric six" becomes "6" in the main text and "numeric 6" in
            ' the parallel copy.
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "6", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "numeric 6", 1, 1)
            Next
            strPattern = "\b(numeric 6)\b"
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "6", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "numeric 6", 1, 1)
            Next
            ' Context "numeric" with text " six" becomes "6" and the count 7.
            If m_strLastDroppedTextContext.ToLower.EndsWith("numeric") And r_strSubstitutedText.ToLower.StartsWith(" six") = True Then
                r_strSubstitutedText = Replace(r_strSubstitutedText, " six", "6", 1, 1, CompareMethod.Text)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, " six", "6", 1, 1, CompareMethod.Text)
                r_shtCharactersToBackSpace = 7
            End If
            ' Removal after "numeric 6" or a bare "6", with the entry flag guarding the bare form.
            If (m_strLastDroppedTextContext.ToLower.EndsWith("numeric 6") Or m_strLastDroppedTextContext.ToLower.EndsWith("6")) And r_strSubstitutedText.ToLower.StartsWith("six") = True Then
                If m_strLastDroppedTextContext.ToLower.EndsWith("numeric 6") = False Then
                    If blnPerformSymbolAutopunctuationBackspace = False Then
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "six", "", 1, 1, CompareMethod.Text)
                        r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "six", "", 1, 1, CompareMethod.Text)
                        r_shtCharactersToBackSpace = 0
                    End If
                Else
                    ' After "numeric 6", text "six" is removed outright.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "six", "", 1, 1, CompareMethod.Text)
                    r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "six", "", 1, 1, CompareMethod.Text)
                    r_shtCharactersToBackSpace = 0
                End If
            End If


            'if previous dropped text = literal and current dropped text starts with " seven", the set to "7"
            'rule expects a space between literal and seven. so determine whether the character before seven is space instead of using "\\sig(\\s)*literal(\\s)+seven\\b" expression
            strPattern = "\b(literal seven)\b"
            ' The digit seven follows the same structure. "literal seven" becomes "7" in the main
            ' text and "literal 7" in the parallel copy.
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "7", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "literal 7", 1, 1)
            Next
            strPattern = "\b(literal 7)\b"
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "7", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "literal 7", 1, 1)
            Next
            ' Context "literal" with text " seven" becomes "7" with a count of 7.
            If m_strLastDroppedTextContext.ToLower.EndsWith("literal") And r_strSubstitutedText.ToLower.StartsWith(" seven") = True Then
                r_strSubstitutedText = Replace(r_strSubstitutedText, " seven", "7", 1, 1, CompareMethod.Text)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, " seven", "7", 1, 1, CompareMethod.Text)
                r_shtCharactersToBackSpace = 7
            End If
            ' Context ending "7" followed by text starting "seven" triggers the repeated-word
            ' removal.
            If (m_strLastDroppedTextContext.ToLower.EndsWith("literal 7") Or m_strLastDroppedTextContext.ToLower.EndsWith("7")) And r_strSubstitutedText.ToLower.StartsWith("seven") = True Then
                If m_strLastDroppedTextContext.ToLower.EndsWith("literal 7") = False Then
                    If blnPerformSymbolAutopunctuationBackspace = False Then
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "seven", "", 1, 1, CompareMethod.Text)
                        r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "seven", "", 1, 1, CompareMethod.Text)
                        r_shtCharactersToBackSpace = 0
                    End If
                Else
                    ' After "literal 7", text "seven" is removed and the count cleared.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "seven", "", 1, 1, CompareMethod.Text)
                    r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "seven", "", 1, 1, CompareMethod.Text)
                    r_shtCharactersToBackSpace = 0
                End If
            End If


            'if previous dropped text = numeric and current dropped text starts with " seven", the set to "7"
            'rule expects a space between numeric and seven. so determine whether the character before seven is space instead of using "\\sig(\\s)*numeric(\\s)+seven\\b" expression
            strPattern = "\b(numeric seven)\b"
            ' Numeric rules for seven. "numeric seven" becomes "7" in the main text and "numeric
            ' 7" in the parallel copy.
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "7", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "numeric 7", 1, 1)
            Next
            strPattern = "\b(numeric 7)\b"
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "7", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "numeric 7", 1, 1)
            Next
            ' Context "numeric" with text " seven" becomes "7" with a count of 7.
            If m_strLastDroppedTextContext.ToLower.EndsWith("numeric") And r_strSubstitutedText.ToLower.StartsWith(" seven") = True Then
                r_strSubstitutedText = Replace(r_strSubstitutedText, " seven", "7", 1, 1, CompareMethod.Text)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, " seven", "7", 1, 1, CompareMethod.Text)
                r_shtCharactersToBackSpace = 7
            End If
            ' Removal after "numeric 7" or a bare "7", split on the entry flag in the bare case.
            If (m_strLastDroppedTextContext.ToLower.EndsWith("numeric 7") Or m_strLastDroppedTextContext.ToLower.EndsWith("7")) And r_strSubstitutedText.ToLower.StartsWith("seven") = True Then
                If m_strLastDroppedTextContext.ToLower.EndsWith("numeric 7") = False Then
                    If blnPerformSymbolAutopunctuationBackspace = False Then
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "seven", "", 1, 1, CompareMethod.Text)
                        r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "seven", "", 1, 1, CompareMethod.Text)
                        r_shtCharactersToBackSpace = 0
                    End If
                Else
                    ' After "numeric 7", text "seven" is removed with a backspace of 0.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "seven", "", 1, 1, CompareMethod.Text)
                    r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "seven", "", 1, 1, CompareMethod.Text)
                    r_shtCharactersToBackSpace = 0
                End If
            End If

            'if previous dropped text = literal and current dropped text starts with " eight", the set to "8"
            'rule expects a space between literal and eight. so determine whether the character before eight is space instead of using "\\sig(\\s)*literal(\\s)+eight\\b" expression
            strPattern = "\b(literal eight)\b"
            ' The digit eight follows the same structure. "literal eight" becomes "8" in the main
            ' text and "literal 8" in the parallel copy.
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "8", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "literal 8", 1, 1)
            Next
            strPattern = "\b(literal 8)\b"
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "8", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "literal 8", 1, 1)
            Next
            ' Context "literal" with text " eight" becomes "8" and the count 7.
            If m_strLastDroppedTextContext.ToLower.EndsWith("literal") And r_strSubstitutedText.ToLower.StartsWith(" eight") = True Then
                r_strSubstitutedText = Replace(r_strSubstitutedText, " eight", "8", 1, 1, CompareMethod.Text)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, " eight", "8", 1, 1, CompareMethod.Text)
                r_shtCharactersToBackSpace = 7
            End If
            ' Context ending "8" followed by text starting "eight" is the repeated-word case.
            If (m_strLastDroppedTextContext.ToLower.EndsWith("literal 8") Or m_strLastDroppedTextContext.ToLower.EndsWith("8")) And r_strSubstitutedText.ToLower.StartsWith("eight") = True Then
                If m_strLastDroppedTextContext.ToLower.EndsWith("literal 8") = False Then
                    If blnPerformSymbolAutopunctuationBackspace = False Then
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "eight", "", 1, 1, CompareMethod.Text)
                        r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "eight", "", 1, 1, CompareMethod.Text)
                        r_shtCharactersToBackSpace = 0
                    End If
                Else
                    ' After "literal 8", text "eight" is removed outright.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "eight", "", 1, 1, CompareMethod.Text)
                    r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "eight", "", 1, 1, CompareMethod.Text)
                    r_shtCharactersToBackSpace = 0
                End If
            End If


            'if previous dropped text = numeric and current dropped text starts with " eight", the set to "8"
            'rule expects a space between numeric and eight. so determine whether the character before eight is space instead of using "\\sig(\\s)*numeric(\\s)+eight\\b" expression
            strPattern = "\b(numeric eight)\b"
            ' Numeric rules for eight. "numeric eight" becomes "8" in the main text and "numeric
            ' 8" in the parallel copy.
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "8", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "numeric 8", 1, 1)
            Next
            strPattern = "\b(numeric 8)\b"
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "8", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "numeric 8", 1, 1)
            Next
            ' Context "numeric" with text " eight" becomes "8" with a count of 7.
            If m_strLastDroppedTextContext.ToLower.EndsWith("numeric") And r_strSubstitutedText.ToLower.StartsWith(" eight") = True Then
                r_strSubstitutedText = Replace(r_strSubstitutedText, " eight", "8", 1, 1, CompareMethod.Text)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, " eight", "8", 1, 1, CompareMethod.Text)
                r_shtCharactersToBackSpace = 7
            End If
            ' Removal after "numeric 8" or a bare "8", with the entry flag checked in the bare
            ' case.
            If (m_strLastDroppedTextContext.ToLower.EndsWith("numeric 8") Or m_strLastDroppedTextContext.ToLower.EndsWith("8")) And r_strSubstitutedText.ToLower.StartsWith("eight") = True Then
                If m_strLastDroppedTextContext.ToLower.EndsWith("numeric 8") = False Then
                    If blnPerformSymbolAutopunctuationBackspace = False Then
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "eight", "", 1, 1, CompareMethod.Text)
                        r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "eight", "", 1, 1, CompareMethod.Text)
                        r_shtCharactersToBackSpace = 0
                    End If
                Else
                    ' After "numeric 8", text "eight" is cut and the count set to 0.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "eight", "", 1, 1, CompareMethod.Text)
                    r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "eight", "", 1, 1, CompareMethod.Text)
                    r_shtCharactersToBackSpace = 0
                End If
            End If


            'if previous dropped text = literal and current dropped text starts with " nine", the set to "9"
            'rule expects a space between literal and nine. so determine whether the character before nine is space instead of using "\\sig(\\s)*literal(\\s)+nine\\b" expression
            strPattern = "\b(literal nine)\b"
            ' The digit nine, last in the sequence, follows the same structure. "literal nine"
            ' becomes "9" in the main text and "literal 9" in the parallel copy.
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "9", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "literal 9", 1, 1)
            Next
            strPattern = "\b(literal 9)\b"
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "9", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "literal 9", 1, 1)
            Next
            ' Context "literal" with text " nine" becomes "9" with a count of 7.
            If m_strLastDroppedTextContext.ToLower.EndsWith("literal") And r_strSubstitutedText.ToLower.StartsWith(" nine") = True Then
                r_strSubstitutedText = Replace(r_strSubstitutedText, " nine", "9", 1, 1, CompareMethod.Text)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, " nine", "9", 1, 1, CompareMethod.Text)
                r_shtCharactersToBackSpace = 7
            End If
            ' Context ending "9" followed by text starting "nine" takes the same two-way removal.
            If (m_strLastDroppedTextContext.ToLower.EndsWith("literal 9") Or m_strLastDroppedTextContext.ToLower.EndsWith("9")) And r_strSubstitutedText.ToLower.StartsWith("nine") = True Then
                If m_strLastDroppedTextContext.ToLower.EndsWith("literal 9") = False Then
                    If blnPerformSymbolAutopunctuationBackspace = False Then
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "nine", "", 1, 1, CompareMethod.Text)
                        r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "nine", "", 1, 1, CompareMethod.Text)
                        r_shtCharactersToBackSpace = 0
                    End If
                Else
                    ' After "literal 9", text "nine" is removed and no backspace is needed.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "nine", "", 1, 1, CompareMethod.Text)
                    r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "nine", "", 1, 1, CompareMethod.Text)
                    r_shtCharactersToBackSpace = 0
                End If
            End If

            'if previous dropped text = numeric and current dropped text starts with " nine", the set to "9"
            'rule expects a space between numeric and nine. so determine whether the character before nine is space instead of using "\\sig(\\s)*numeric(\\s)+nine\\b" expression
            strPattern = "\b(numeric nine)\b"
            ' Numeric rules for nine. "numeric nine" becomes "9" in the main text and "numeric 9"
            ' in the parallel copy.
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "9", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "numeric 9", 1, 1)
            Next
            strPattern = "\b(numeric 9)\b"
            For Each NextMatch As Match In Regex.Matches(r_strSubstitutedText, strPattern, RegexOptions.IgnoreCase)
                r_strSubstitutedText = Replace(r_strSubstitutedText, NextMatch.Groups(0).Value, "9", 1, 1)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, NextMatch.Groups(0).Value, "numeric 9", 1, 1)
            Next
            ' Context "numeric" with text " nine" becomes "9" and the count 7.
            If m_strLastDroppedTextContext.ToLower.EndsWith("numeric") And r_strSubstitutedText.ToLower.StartsWith(" nine") = True Then
                r_strSubstitutedText = Replace(r_strSubstitutedText, " nine", "9", 1, 1, CompareMethod.Text)
                r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, " nine", "9", 1, 1, CompareMethod.Text)
                r_shtCharactersToBackSpace = 7
            End If
            ' Removal after "numeric 9" or a bare "9", with the entry flag guarding the bare form.
            If (m_strLastDroppedTextContext.ToLower.EndsWith("numeric 9") Or m_strLastDroppedTextContext.ToLower.EndsWith("9")) And r_strSubstitutedText.ToLower.StartsWith("nine") = True Then
                If m_strLastDroppedTextContext.ToLower.EndsWith("numeric 9") = False Then
                    If blnPerformSymbolAutopunctuationBackspace = False Then
                        r_strSubstitutedText = Replace(r_strSubstitutedText, "nine", "", 1, 1, CompareMethod.Text)
                        r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "nine", "", 1, 1, CompareMethod.Text)
                        r_shtCharactersToBackSpace = 0
                    End If
                Else
                    ' After "numeric 9", text "nine" is removed with a backspace of 0.
                    r_strSubstitutedText = Replace(r_strSubstitutedText, "nine", "", 1, 1, CompareMethod.Text)
                    r_strSubstitutedTextLiteralSmallNumber = Replace(r_strSubstitutedTextLiteralSmallNumber, "nine", "", 1, 1, CompareMethod.Text)
                    r_shtCharactersToBackSpace = 0
                End If
            End If

            'if there are sequence of literal numbers then the character to backspace before UIA drops a literal number must be 8 or 9 instead of 7 b/c for literal numbers, UIA would still add a space between the numbers
            If (m_strLastDroppedTextContext.ToLower.EndsWith("literal") Or m_strLastDroppedTextContext.ToLower.EndsWith(" literal")) And (r_strSubstitutedText.ToLower.StartsWith(" 0") Or r_strSubstitutedText.ToLower.StartsWith(" 1") Or r_strSubstitutedText.ToLower.StartsWith(" 2") Or r_strSubstitutedText.ToLower.StartsWith(" 3") Or r_strSubstitutedText.ToLower.StartsWith(" 4") Or r_strSubstitutedText.ToLower.StartsWith(" 5") Or r_strSubstitutedText.ToLower.StartsWith(" 6") Or r_strSubstitutedText.ToLower.StartsWith(" 7") Or r_strSubstitutedText.ToLower.StartsWith(" 8") Or r_strSubstitutedText.ToLower.StartsWith(" 9")) = True Then
                If m_strLastDroppedTextContext.ToLower.EndsWith("literal") Then
                    ' Eight is one more than the 7 used when the digit replaced a spoken word, and
                    ' it replaces any count set by earlier rules in this call.
                    r_shtCharactersToBackSpace = 8
                Else
                    r_shtCharactersToBackSpace = 9
                End If
            End If

            'if there are sequence of numeric numbers then the character to backspace before UIA drops a numeric number must be 8 or 9 instead of 7 b/c for numeric numbers, UIA would still add a space between the numbers
            If (m_strLastDroppedTextContext.ToLower.EndsWith("numeric") Or m_strLastDroppedTextContext.ToLower.EndsWith(" numeric")) And (r_strSubstitutedText.ToLower.StartsWith(" 0") Or r_strSubstitutedText.ToLower.StartsWith(" 1") Or r_strSubstitutedText.ToLower.StartsWith(" 2") Or r_strSubstitutedText.ToLower.StartsWith(" 3") Or r_strSubstitutedText.ToLower.StartsWith(" 4") Or r_strSubstitutedText.ToLower.StartsWith(" 5") Or r_strSubstitutedText.ToLower.StartsWith(" 6") Or r_strSubstitutedText.ToLower.StartsWith(" 7") Or r_strSubstitutedText.ToLower.StartsWith(" 8") Or r_strSubstitutedText.ToLower.StartsWith(" 9")) = True Then
                ' The same adjustment for the numeric marker. Context "numeric" with text " 3"
                ' ends with a count of 8, even if the caller passed another value.
                If m_strLastDroppedTextContext.ToLower.EndsWith("numeric") Then
                    r_shtCharactersToBackSpace = 8
                Else
                    r_shtCharactersToBackSpace = 9
                End If
            End If

            ' Reached only when every rule ran without an exception.
            m_clsMXLogging.UpdateActivityLog(922236, "Exit", MXLogging.MXLogging.eSeverity.Information, 4)
            ' True means all three ByRef arguments hold their final values for the caller, whether
            ' or not any rule changed them.
            Return True
        Catch ex As Exception
            ' The exception is logged with its message and passed to the logger, at exception
            ' severity, before the exit entry.
            m_clsMXLogging.UpdateActivityLog(922237, "Error occurred processing literal small numbers. " & ex.Message.ToString, MXLogging.MXLogging.eSeverity.Exception1, ex, 4)
            m_clsMXLogging.UpdateActivityLog(922238, "Exit", MXLogging.MXLogging.eSeverity.Information, 4)
            ' False tells the caller the rewrite stopped partway. The ByRef strings and count may
            ' hold a mix of rewritten and original values.
            Return False
        End Try
    End Function

End Class
