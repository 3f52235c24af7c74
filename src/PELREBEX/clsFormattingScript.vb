' Rewrites text chunks so that spelled-out small numbers next to month names or repeated digits
' become digits, and so that word sequences such as "before to canine" become letter-number codes
' such as "B4-K9". Both rewriting methods look at the chunk they are given and at the preceding
' text held in LastDroppedText, so a phrase split across two chunks can still be recognised. When
' a rewrite restates characters that already end LastDroppedText, the method records how many in
' CharactersToBackSpace for the caller to read after the call. SmallNumberSpelledOut and
' ReplaceTextNumberWithNumeric are context-free converters between digits and number words.
' IsVersionCompatible checks a version string against the class's own version constant.
Imports System.Text.RegularExpressions

''' <summary>
''' All state lives in instance fields, so a result depends on what earlier calls and the caller
''' left in LastDroppedText and CharactersToBackSpace.
''' </summary>
Public Class clsFormattingScript
    Inherits Object

    ' IMPORTANT: if a Rule Set variable (or related class variable) is added or removed,
    ' change the FORMATTING_SCRIPT_VERSION constant value,
    ' and if the new version would break backward compatibility to previous versions,
    ' also consider changing the VB_ProcessMinRequiredVersions.ini file appropriately.
    Private Const FORMATTING_SCRIPT_VERSION As String = "4.0.0.1"

    Private m_blnFinalFlag As Boolean
    Private m_strCurrentText As String = ""
    ''' <summary>
    ''' Preceding text that SmallNumberProcessDates and PathLetterNumberMissRecognitions test with
    ''' EndsWith, mostly after ToLower, to decide whether the chunk completes something begun there.
    ''' It starts as "", so those tests simply fail until a caller sets it. Setting it to Nothing
    ''' makes the ToLower and EndsWith calls throw NullReferenceException.
    ''' </summary>
    Private m_strLastDroppedText As String = ""
    ''' <summary>
    ''' Written only by the two rewriting methods: 1 when a spelled digit repeats the digit ending
    ''' LastDroppedText, 0 when a repeated "N." is removed, and 6, 8, 9, 10 or 14 for the
    ''' letter-number codes. Neither method resets it at the start of a call, so when no branch
    ''' fires it still holds the value from an earlier call.
    ''' </summary>
    Private m_shtCharactersToBackSpace As Short
    Private m_blnProcessBeforeEmbedded As Boolean
    Private m_shtProcessOrder As Short

    Public Property FinalFlag() As Boolean
        Get
            Return m_blnFinalFlag
        End Get
        Set(ByVal Value As Boolean)
            m_blnFinalFlag = Value
        End Set
    End Property

    ''' <summary>
    ''' The rewriting methods take their chunk as an argument and neither read nor update this
    ''' value.
    ''' </summary>
    Public Property CurrentText() As String
        Get
            Return m_strCurrentText
        End Get
        Set(ByVal Value As String)
            m_strCurrentText = Value
        End Set
    End Property

    Public Property LastDroppedText() As String
        Get
            Return m_strLastDroppedText
        End Get
        Set(ByVal Value As String)
            m_strLastDroppedText = Value
        End Set
    End Property

    ''' <summary>
    ''' A Short, so the shown methods' values of 0 to 14 fit comfortably.
    ''' </summary>
    Public Property CharactersToBackSpace() As Short
        Get
            Return m_shtCharactersToBackSpace
        End Get
        Set(ByVal Value As Short)
            m_shtCharactersToBackSpace = Value
        End Set
    End Property

    Public Property ProcessBeforeEmbedded() As Boolean
        Get
            Return m_blnProcessBeforeEmbedded
        End Get
        Set(ByVal Value As Boolean)
            m_blnProcessBeforeEmbedded = Value
        End Set
    End Property

    Public Property ProcessOrder() As Short
        Get
            Return m_shtProcessOrder
        End Get
        Set(ByVal Value As Short)
            m_shtProcessOrder = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns True when v_strVersion is the same as or newer than FORMATTING_SCRIPT_VERSION.
    ''' System.Version orders by major, then minor, build and revision. Any string the Version
    ''' constructor rejects, such as Nothing, "abc" or the one-part "4", throws inside the Try and
    ''' yields False rather than an exception.
    ''' </summary>
    Public Function IsVersionCompatible(ByVal v_strVersion As String) As Boolean

        Try
            Dim v_CurrentVersion As System.Version = New System.Version(FORMATTING_SCRIPT_VERSION)
            Dim v_TargetVersion As System.Version = New System.Version(v_strVersion)

            ' check if the target version is compatible with the interface version in this class
            If v_TargetVersion >= v_CurrentVersion Then Return True

            Return False
        Catch ex As Exception
            ' Argument, format and overflow exceptions from either constructor all end here. The
            ' caller therefore cannot tell a malformed string from an older version; both give
            ' False.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs four passes in a fixed order, each seeing the output of the one before. First, spelled
    ''' digits after a month name inside the chunk. Second, a spelled digit opening the chunk when
    ''' LastDroppedText ends with a month name. Third, a spelled digit repeating the digit after a
    ''' month at the end of LastDroppedText. Fourth, a spelled "N." repeating an "N." that ends
    ''' LastDroppedText. Only one to nine are handled; zero and larger numbers stay as words. A
    ''' Nothing chunk makes Regex.Matches throw ArgumentNullException.
    ''' </summary>
    Public Function SmallNumberProcessDates(ByVal v_strCurrentText As String) As String

        ' A month name, exactly one whitespace character, then a digit word;
        ' RegexOptions.IgnoreCase below applies to both halves of the pattern.
        Dim v_strFind As String = "(January|February|March|April|May|June|July|August|September|October|November|December)\s(one|two|three|four|five|six|seven|eight|nine)"
        Dim v_strReplace As String
        Dim v_objMatch As Match

        ' Regex.Matches runs against the chunk as passed in. Reassigning v_strCurrentText inside
        ' the loop does not change which matches are visited, because the collection is tied to
        ' the original string object.
        For Each v_objMatch In Regex.Matches(v_strCurrentText, v_strFind, RegexOptions.IgnoreCase)
            ' No month name contains any of the digit words, so chaining String.Replace over the
            ' whole match only rewrites the number part: "June four" becomes "June 4".
            v_strReplace = v_objMatch.Value.Replace("one", "1").Replace("two", "2").Replace("three", "3").Replace("four", "4").Replace("five", "5").Replace("six", "6").Replace("seven", "7").Replace("eight", "8").Replace("nine", "9")
            ' With Start 1 and Count 1 only the first remaining occurrence of the matched text
            ' changes. When the same phrase appears twice, the two matches rewrite the two
            ' occurrences in turn: "May two and May two" becomes "May 2 and May 2".
            v_strCurrentText = Replace(v_strCurrentText, v_objMatch.Value, v_strReplace, 1, 1, CompareMethod.Binary)
        Next

        ' Covers a month name that ended the previous text while its number opens this chunk. For
        ' example, LastDroppedText "due March" and chunk " five days" gives " 5 days". The month
        ' test lowercases LastDroppedText, but the StartsWith tests below are case-sensitive. No
        ' backspace count is set, because nothing in LastDroppedText is restated.
        If (m_strLastDroppedText.ToLower.EndsWith("january")) Or (m_strLastDroppedText.ToLower.EndsWith("february")) Or (m_strLastDroppedText.ToLower.EndsWith("march")) Or (m_strLastDroppedText.ToLower.EndsWith("april")) Or (m_strLastDroppedText.ToLower.EndsWith("may")) Or (m_strLastDroppedText.ToLower.EndsWith("june")) Or (m_strLastDroppedText.ToLower.EndsWith("july")) Or (m_strLastDroppedText.ToLower.EndsWith("august")) Or (m_strLastDroppedText.ToLower.EndsWith("september")) Or (m_strLastDroppedText.ToLower.EndsWith("october")) Or (m_strLastDroppedText.ToLower.EndsWith("november")) Or (m_strLastDroppedText.ToLower.EndsWith("december")) Then
            ' The forms with a leading space are tried before the bare forms. Because StartsWith
            ' has already placed the word at the start, the first-occurrence Replace rewrites
            ' exactly that word and nothing later in the chunk.
            If v_strCurrentText.StartsWith(" one") Then
                v_strCurrentText = Replace(v_strCurrentText, " one", " 1", 1, 1, CompareMethod.Binary)
            ElseIf v_strCurrentText.StartsWith(" two") Then
                v_strCurrentText = Replace(v_strCurrentText, " two", " 2", 1, 1, CompareMethod.Binary)
            ElseIf v_strCurrentText.StartsWith(" three") Then
                v_strCurrentText = Replace(v_strCurrentText, " three", " 3", 1, 1, CompareMethod.Binary)
            ElseIf v_strCurrentText.StartsWith(" four") Then
                v_strCurrentText = Replace(v_strCurrentText, " four", " 4", 1, 1, CompareMethod.Binary)
            ElseIf v_strCurrentText.StartsWith(" five") Then
                v_strCurrentText = Replace(v_strCurrentText, " five", " 5", 1, 1, CompareMethod.Binary)
            ElseIf v_strCurrentText.StartsWith(" six") Then
                v_strCurrentText = Replace(v_strCurrentText, " six", " 6", 1, 1, CompareMethod.Binary)
            ElseIf v_strCurrentText.StartsWith(" seven") Then
                v_strCurrentText = Replace(v_strCurrentText, " seven", " 7", 1, 1, CompareMethod.Binary)
            ElseIf v_strCurrentText.StartsWith(" eight") Then
                v_strCurrentText = Replace(v_strCurrentText, " eight", " 8", 1, 1, CompareMethod.Binary)
            ElseIf v_strCurrentText.StartsWith(" nine") Then
                v_strCurrentText = Replace(v_strCurrentText, " nine", " 9", 1, 1, CompareMethod.Binary)
            ElseIf v_strCurrentText.StartsWith("one") Then
                v_strCurrentText = Replace(v_strCurrentText, "one", "1", 1, 1, CompareMethod.Binary)
            ElseIf v_strCurrentText.StartsWith("two") Then
                v_strCurrentText = Replace(v_strCurrentText, "two", "2", 1, 1, CompareMethod.Binary)
            ElseIf v_strCurrentText.StartsWith("three") Then
                v_strCurrentText = Replace(v_strCurrentText, "three", "3", 1, 1, CompareMethod.Binary)
            ElseIf v_strCurrentText.StartsWith("four") Then
                v_strCurrentText = Replace(v_strCurrentText, "four", "4", 1, 1, CompareMethod.Binary)
            ElseIf v_strCurrentText.StartsWith("five") Then
                v_strCurrentText = Replace(v_strCurrentText, "five", "5", 1, 1, CompareMethod.Binary)
            ElseIf v_strCurrentText.StartsWith("six") Then
                v_strCurrentText = Replace(v_strCurrentText, "six", "6", 1, 1, CompareMethod.Binary)
            ElseIf v_strCurrentText.StartsWith("seven") Then
                v_strCurrentText = Replace(v_strCurrentText, "seven", "7", 1, 1, CompareMethod.Binary)
            ElseIf v_strCurrentText.StartsWith("eight") Then
                v_strCurrentText = Replace(v_strCurrentText, "eight", "8", 1, 1, CompareMethod.Binary)
            ElseIf v_strCurrentText.StartsWith("nine") Then
                v_strCurrentText = Replace(v_strCurrentText, "nine", "9", 1, 1, CompareMethod.Binary)
            End If
        End If

        ' The second pattern has a single digit where the first had a word, and it is run against
        ' LastDroppedText rather than the chunk.
        v_strFind = "(January|February|March|April|May|June|July|August|September|October|November|December)\s(1|2|3|4|5|6|7|8|9)"

        For Each v_objMatch In Regex.Matches(m_strLastDroppedText, v_strFind, RegexOptions.IgnoreCase)
            ' Only a match that is the very end of LastDroppedText counts. For "March 12" the
            ' regex finds "March 1", but "March 12" does not end with it, so the chunk is left
            ' alone.
            If m_strLastDroppedText.EndsWith(v_objMatch.Value) Then
                ' The digit that ends the match decides which word to look for. The chunk must
                ' start with that same number spelled out, in any case, with or without one
                ' leading space. For example, LastDroppedText "on March 3" and chunk " Three"
                ' gives " 3", and CharactersToBackSpace becomes 1, the width of the digit "3" that
                ' the chunk now repeats.
                If v_objMatch.Value.EndsWith("1") Then
                    If v_strCurrentText.ToLower.StartsWith("one") Or v_strCurrentText.ToLower.StartsWith(" one") Then
                        ' CompareMethod.Text keeps this Replace as case-insensitive as the lowered
                        ' StartsWith test above it. The first occurrence it finds is the word at
                        ' the start of the chunk.
                        v_strCurrentText = Replace(v_strCurrentText, "one", "1", 1, 1, CompareMethod.Text)
                        m_shtCharactersToBackSpace = 1
                    End If
                ElseIf v_objMatch.Value.EndsWith("2") Then
                    If v_strCurrentText.ToLower.StartsWith("two") Or v_strCurrentText.ToLower.StartsWith(" two") Then
                        v_strCurrentText = Replace(v_strCurrentText, "two", "2", 1, 1, CompareMethod.Text)
                        m_shtCharactersToBackSpace = 1
                    End If
                ElseIf v_objMatch.Value.EndsWith("3") Then
                    If v_strCurrentText.ToLower.StartsWith("three") Or v_strCurrentText.ToLower.StartsWith(" three") Then
                        v_strCurrentText = Replace(v_strCurrentText, "three", "3", 1, 1, CompareMethod.Text)
                        m_shtCharactersToBackSpace = 1
                    End If
                ElseIf v_objMatch.Value.EndsWith("4") Then
                    If v_strCurrentText.ToLower.StartsWith("four") Or v_strCurrentText.ToLower.StartsWith(" four") Then
                        v_strCurrentText = Replace(v_strCurrentText, "four", "4", 1, 1, CompareMethod.Text)
                        m_shtCharactersToBackSpace = 1
                    End If
                ElseIf v_objMatch.Value.EndsWith("5") Then
                    If v_strCurrentText.ToLower.StartsWith("five") Or v_strCurrentText.ToLower.StartsWith(" five") Then
                        v_strCurrentText = Replace(v_strCurrentText, "five", "5", 1, 1, CompareMethod.Text)
                        m_shtCharactersToBackSpace = 1
                    End If
                ElseIf v_objMatch.Value.EndsWith("6") Then
                    If v_strCurrentText.ToLower.StartsWith("six") Or v_strCurrentText.ToLower.StartsWith(" six") Then
                        v_strCurrentText = Replace(v_strCurrentText, "six", "6", 1, 1, CompareMethod.Text)
                        m_shtCharactersToBackSpace = 1
                    End If
                ElseIf v_objMatch.Value.EndsWith("7") Then
                    If v_strCurrentText.ToLower.StartsWith("seven") Or v_strCurrentText.ToLower.StartsWith(" seven") Then
                        v_strCurrentText = Replace(v_strCurrentText, "seven", "7", 1, 1, CompareMethod.Text)
                        m_shtCharactersToBackSpace = 1
                    End If
                ElseIf v_objMatch.Value.EndsWith("8") Then
                    If v_strCurrentText.ToLower.StartsWith("eight") Or v_strCurrentText.ToLower.StartsWith(" eight") Then
                        v_strCurrentText = Replace(v_strCurrentText, "eight", "8", 1, 1, CompareMethod.Text)
                        m_shtCharactersToBackSpace = 1
                    End If
                ElseIf v_objMatch.Value.EndsWith("9") Then
                    If v_strCurrentText.ToLower.StartsWith("nine") Or v_strCurrentText.ToLower.StartsWith(" nine") Then
                        v_strCurrentText = Replace(v_strCurrentText, "nine", "9", 1, 1, CompareMethod.Text)
                        m_shtCharactersToBackSpace = 1
                    End If
                End If
            End If
        Next

        ' Each digit has two branches, and the exact-equality branch must stay ahead of the
        ' StartsWith branch. A chunk of just "one." also starts with "one.", and in the other
        ' order it would be deleted down to an empty string.
        If (m_strLastDroppedText.EndsWith("1.")) And (v_strCurrentText.ToLower = "one.") Then
            ' The whole chunk is the spelled form, so it is replaced outright by "1.".
            ' CharactersToBackSpace keeps whatever it held before.
            v_strCurrentText = "1."
        ElseIf (m_strLastDroppedText.EndsWith("1.")) And (v_strCurrentText.ToLower.StartsWith("one.")) Then
            ' In a longer chunk the spelled "one." is removed instead, first occurrence and in any
            ' case, and the count is set to 0. For example, LastDroppedText "item 1." and chunk
            ' "one. Next" gives " Next".
            v_strCurrentText = Replace(v_strCurrentText, "one.", "", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 0
        ElseIf (m_strLastDroppedText.EndsWith("2.")) And (v_strCurrentText.ToLower = "two.") Then
            v_strCurrentText = "2."
        ElseIf (m_strLastDroppedText.EndsWith("2.")) And (v_strCurrentText.ToLower.StartsWith("two.")) Then
            v_strCurrentText = Replace(v_strCurrentText, "two.", "", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 0
        ElseIf (m_strLastDroppedText.EndsWith("3.")) And (v_strCurrentText.ToLower = "three.") Then
            v_strCurrentText = "3."
        ElseIf (m_strLastDroppedText.EndsWith("3.")) And (v_strCurrentText.ToLower.StartsWith("three.")) Then
            v_strCurrentText = Replace(v_strCurrentText, "three.", "", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 0
        ElseIf (m_strLastDroppedText.EndsWith("4.")) And (v_strCurrentText.ToLower = "four.") Then
            v_strCurrentText = "4."
        ElseIf (m_strLastDroppedText.EndsWith("4.")) And (v_strCurrentText.ToLower.StartsWith("four.")) Then
            v_strCurrentText = Replace(v_strCurrentText, "four.", "", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 0
        ElseIf (m_strLastDroppedText.EndsWith("5.")) And (v_strCurrentText.ToLower = "five.") Then
            v_strCurrentText = "5."
        ElseIf (m_strLastDroppedText.EndsWith("5.")) And (v_strCurrentText.ToLower.StartsWith("five.")) Then
            v_strCurrentText = Replace(v_strCurrentText, "five.", "", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 0
        ElseIf (m_strLastDroppedText.EndsWith("6.")) And (v_strCurrentText.ToLower = "six.") Then
            v_strCurrentText = "6."
        ElseIf (m_strLastDroppedText.EndsWith("6.")) And (v_strCurrentText.ToLower.StartsWith("six.")) Then
            v_strCurrentText = Replace(v_strCurrentText, "six.", "", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 0
        ElseIf (m_strLastDroppedText.EndsWith("7.")) And (v_strCurrentText.ToLower = "seven.") Then
            v_strCurrentText = "7."
        ElseIf (m_strLastDroppedText.EndsWith("7.")) And (v_strCurrentText.ToLower.StartsWith("seven.")) Then
            v_strCurrentText = Replace(v_strCurrentText, "seven.", "", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 0
        ElseIf (m_strLastDroppedText.EndsWith("8.")) And (v_strCurrentText.ToLower = "eight.") Then
            v_strCurrentText = "8."
        ElseIf (m_strLastDroppedText.EndsWith("8.")) And (v_strCurrentText.ToLower.StartsWith("eight.")) Then
            v_strCurrentText = Replace(v_strCurrentText, "eight.", "", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 0
        ElseIf (m_strLastDroppedText.EndsWith("9.")) And (v_strCurrentText.ToLower = "nine.") Then
            v_strCurrentText = "9."
        ElseIf (m_strLastDroppedText.EndsWith("9.")) And (v_strCurrentText.ToLower.StartsWith("nine.")) Then
            v_strCurrentText = Replace(v_strCurrentText, "nine.", "", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 0
        End If

        Return v_strCurrentText

    End Function

    ''' <summary>
    ''' Uses no context and never touches CharactersToBackSpace. String.Replace is case-sensitive
    ''' and changes every occurrence, including those inside longer words. So "seventeen" becomes
    ''' "7teen" and "someone" becomes "some1", while "Nine" is left as it is.
    ''' </summary>
    Public Function ReplaceTextNumberWithNumeric(ByVal v_strText As String) As String

        ' IMPORTANT: KEEP THE ORDER OF REPLACEMENT OF THESE VALUES SO THAT IT WORKS PROPERLY FROM GREATER TO LOWER.
        ' THAT IS, 9 -> 8 -> 7 -> 6 -> AND SO ON.  
        ' IT MUST NOT BE DONE IN ANY OTHER ORDER SINCE IT WILL OVER-REPLACE SOME VALUES AND IT WILL SCREW UP BIGTIME
        v_strText = v_strText.Replace("nine", "9")
        v_strText = v_strText.Replace("eight", "8")
        v_strText = v_strText.Replace("seven", "7")
        v_strText = v_strText.Replace("six", "6")
        v_strText = v_strText.Replace("five", "5")
        v_strText = v_strText.Replace("four", "4")
        v_strText = v_strText.Replace("three", "3")
        ' Because each word is replaced before any smaller one, overlapping runs resolve toward
        ' the larger digit: "twone" becomes "2ne", not "tw1".
        v_strText = v_strText.Replace("two", "2")
        v_strText = v_strText.Replace("one", "1")

        Return v_strText

    End Function

    ''' <summary>
    ''' v_strType picks one of three tables. "LD1" turns a digit into its word; "LD2" passes a digit
    ''' followed by a period through unchanged; "MAIN" handles a digit followed by nothing, a space,
    ''' ", " or ".". Any other type, or an input that matches no case, returns "". Only leading
    ''' whitespace is trimmed, so anything trailing decides which case applies.
    ''' </summary>
    Public Function SmallNumberSpelledOut(ByVal v_strInput As String, ByVal v_strType As String) As String

        Dim v_strReturn As String = ""

        If v_strType = "LD1" Then

            ' These Case values are Integers compared with a String, which Visual Basic does by
            ' converting the string to a number. So "1" and "1 " both select "one". A string that
            ' will not convert, such as "" or "a", makes the first comparison raise
            ' InvalidCastException instead of falling through to "".
            Select Case v_strInput.TrimStart()
                Case 0
                    v_strReturn = "zero"
                Case 1
                    v_strReturn = "one"
                Case 2
                    v_strReturn = "two"
                Case 3
                    v_strReturn = "three"
                Case 4
                    v_strReturn = "four"
                Case 5
                    v_strReturn = "five"
                Case 6
                    v_strReturn = "six"
                Case 7
                    v_strReturn = "seven"
                Case 8
                    v_strReturn = "eight"
                Case 9
                    v_strReturn = "nine"
            End Select

        ElseIf v_strType = "LD2" Then

            ' String comparisons only: "1." returns "1.", while "1. " with a trailing space, or a
            ' bare "1", returns "".
            Select Case v_strInput.TrimStart
                Case "0."
                    v_strReturn = "0."
                Case "1."
                    v_strReturn = "1."
                Case "2."
                    v_strReturn = "2."
                Case "3."
                    v_strReturn = "3."
                Case "4."
                    v_strReturn = "4."
                Case "5."
                    v_strReturn = "5."
                Case "6."
                    v_strReturn = "6."
                Case "7."
                    v_strReturn = "7."
                Case "8."
                    v_strReturn = "8."
                Case "9."
                    v_strReturn = "9."
            End Select

        ElseIf v_strType = "MAIN" Then

            ' Cases are tried top to bottom within each digit's group. A digit followed by a
            ' period keeps its digit, so "1." and "1. " both give "1. ". A digit followed by ", "
            ' or a space is spelled out, keeping that separator: "1, " gives "one, " and "1 "
            ' gives "one ".
            Select Case v_strInput.TrimStart
                Case "0.", "0. "
                    v_strReturn = "0. "
                Case "0, "
                    v_strReturn = "zero, "
                ' The bare numeric Case compares by conversion, so inputs that pass the string
                ' cases reach it. For example, "07" converts to 7 and returns "seven ". An input
                ' such as "abc", which misses "0.", "0. " and "0, ", raises InvalidCastException
                ' here.
                Case 0, "0 "
                    v_strReturn = "zero "
                Case "1.", "1. "
                    v_strReturn = "1. "
                Case "1, "
                    v_strReturn = "one, "
                Case 1, "1 "
                    v_strReturn = "one "
                Case "2.", "2. "
                    v_strReturn = "2. "
                Case "2, "
                    v_strReturn = "two, "
                Case 2, "2 "
                    v_strReturn = "two "
                Case "3.", "3. "
                    v_strReturn = "3. "
                Case "3, "
                    v_strReturn = "three, "
                Case 3, "3 "
                    v_strReturn = "three "
                Case "4.", "4. "
                    v_strReturn = "4. "
                Case "4, "
                    v_strReturn = "four, "
                Case 4, "4 "
                    v_strReturn = "four "
                Case "5.", "5. "
                    v_strReturn = "5. "
                Case "5, "
                    v_strReturn = "five, "
                Case 5, "5 "
                    v_strReturn = "five "
                Case "6.", "6. "
                    v_strReturn = "6. "
                Case "6, "
                    v_strReturn = "six, "
                Case 6, "6 "
                    v_strReturn = "six "
                Case "7.", "7. "
                    v_strReturn = "7. "
                Case "7, "
                    v_strReturn = "seven, "
                Case 7, "7 "
                    v_strReturn = "seven "
                Case "8.", "8. "
                    v_strReturn = "8. "
                Case "8, "
                    v_strReturn = "eight, "
                Case 8, "8 "
                    v_strReturn = "eight "
                Case "9.", "9. "
                    v_strReturn = "9. "
                Case "9, "
                    v_strReturn = "nine, "
                Case 9, "9 "
                    v_strReturn = "nine "
            End Select
        End If

        Return v_strReturn

    End Function

    ''' <summary>
    ''' Works in two stages. First, whole three-word phrases inside the chunk are rewritten to B4,
    ''' K9 or B9 codes; the phrases are made of "before", "canine" or "benign" joined by "to", "2",
    ''' "through" or "and". The first three joiners become a hyphen, while "and" is kept as a spaced
    ''' word. Second, when a phrase was split, with its leading words already in LastDroppedText and
    ''' the rest opening the chunk, the rest becomes the full code and CharactersToBackSpace gets
    ''' the length of the restated words.
    ''' </summary>
    Public Function PathLetterNumberMissRecognitions(ByVal v_strCurrentText As String) As String

        ' Each Replace uses Start 1, Count 1 and CompareMethod.Text, so only the first occurrence
        ' of each phrase, in any letter case, is rewritten. The rules run in listed order over the
        ' accumulated result, so "Before to Canine and before to canine" gives "B4-K9 and before
        ' to canine".
        Dim v_strReturnText As String = v_strCurrentText
        'BEFORE TO
        v_strReturnText = Replace(v_strReturnText, "before to canine", "B4-K9", 1, 1, CompareMethod.Text)
        v_strReturnText = Replace(v_strReturnText, "before to before", "B4-B4", 1, 1, CompareMethod.Text)
        v_strReturnText = Replace(v_strReturnText, "before to benign", "B4-B9", 1, 1, CompareMethod.Text)
        'CANINE TO
        v_strReturnText = Replace(v_strReturnText, "canine to canine", "K9-K9", 1, 1, CompareMethod.Text)
        v_strReturnText = Replace(v_strReturnText, "canine to before", "K9-B4", 1, 1, CompareMethod.Text)
        v_strReturnText = Replace(v_strReturnText, "canine to benign", "K9-B9", 1, 1, CompareMethod.Text)
        'BENIGN TO
        v_strReturnText = Replace(v_strReturnText, "benign to canine", "B9-K9", 1, 1, CompareMethod.Text)
        v_strReturnText = Replace(v_strReturnText, "benign to before", "B9-B4", 1, 1, CompareMethod.Text)
        v_strReturnText = Replace(v_strReturnText, "benign to benign", "B9-B9", 1, 1, CompareMethod.Text)
        'BEFORE 2
        v_strReturnText = Replace(v_strReturnText, "before 2 canine", "B4-K9", 1, 1, CompareMethod.Text)
        v_strReturnText = Replace(v_strReturnText, "before 2 before", "B4-B4", 1, 1, CompareMethod.Text)
        v_strReturnText = Replace(v_strReturnText, "before 2 benign", "B4-B9", 1, 1, CompareMethod.Text)
        'CANINE 2
        v_strReturnText = Replace(v_strReturnText, "canine 2 canine", "K9-K9", 1, 1, CompareMethod.Text)
        v_strReturnText = Replace(v_strReturnText, "canine 2 before", "K9-B4", 1, 1, CompareMethod.Text)
        v_strReturnText = Replace(v_strReturnText, "canine 2 benign", "K9-B9", 1, 1, CompareMethod.Text)
        'BENIGN 2
        v_strReturnText = Replace(v_strReturnText, "benign 2 canine", "B9-K9", 1, 1, CompareMethod.Text)
        v_strReturnText = Replace(v_strReturnText, "benign 2 before", "B9-B4", 1, 1, CompareMethod.Text)
        v_strReturnText = Replace(v_strReturnText, "benign 2 benign", "B9-B9", 1, 1, CompareMethod.Text)
        'BEFORE THROUGH
        v_strReturnText = Replace(v_strReturnText, "before through canine", "B4-K9", 1, 1, CompareMethod.Text)
        v_strReturnText = Replace(v_strReturnText, "before through before", "B4-B4", 1, 1, CompareMethod.Text)
        v_strReturnText = Replace(v_strReturnText, "before through benign", "B4-B9", 1, 1, CompareMethod.Text)
        'CANINE THROUGH
        v_strReturnText = Replace(v_strReturnText, "canine through canine", "K9-K9", 1, 1, CompareMethod.Text)
        v_strReturnText = Replace(v_strReturnText, "canine through before", "K9-B4", 1, 1, CompareMethod.Text)
        v_strReturnText = Replace(v_strReturnText, "canine through benign", "K9-B9", 1, 1, CompareMethod.Text)
        'BENIGN THROUGH
        v_strReturnText = Replace(v_strReturnText, "benign through canine", "B9-K9", 1, 1, CompareMethod.Text)
        v_strReturnText = Replace(v_strReturnText, "benign through before", "B9-B4", 1, 1, CompareMethod.Text)
        v_strReturnText = Replace(v_strReturnText, "benign through benign", "B9-B9", 1, 1, CompareMethod.Text)
        'BEFORE AND
        v_strReturnText = Replace(v_strReturnText, "before and canine", "B4 and K9", 1, 1, CompareMethod.Text)
        v_strReturnText = Replace(v_strReturnText, "before and before", "B4 and B4", 1, 1, CompareMethod.Text)
        v_strReturnText = Replace(v_strReturnText, "before and benign", "B4 and B9", 1, 1, CompareMethod.Text)
        'CANINE AND
        v_strReturnText = Replace(v_strReturnText, "canine and canine", "K9 and K9", 1, 1, CompareMethod.Text)
        v_strReturnText = Replace(v_strReturnText, "canine and before", "K9 and B4", 1, 1, CompareMethod.Text)
        v_strReturnText = Replace(v_strReturnText, "canine and benign", "K9 and B9", 1, 1, CompareMethod.Text)
        'BENIGN AND
        v_strReturnText = Replace(v_strReturnText, "benign and canine", "B9 and K9", 1, 1, CompareMethod.Text)
        v_strReturnText = Replace(v_strReturnText, "benign and before", "B9 and B4", 1, 1, CompareMethod.Text)
        v_strReturnText = Replace(v_strReturnText, "benign and benign", "B9 and B9", 1, 1, CompareMethod.Text)
        ' Replace returns Nothing for an empty chunk, so an empty chunk is kept as it is.
        If v_strReturnText IsNot Nothing Then v_strCurrentText = v_strReturnText

        'BEFORE TO
        If (m_strLastDroppedText.ToLower.EndsWith("before")) And (v_strCurrentText.StartsWith(" to canine")) Then
            ' From here on v_strCurrentText holds the text after the rewrites above, so a span
            ' already rewritten is not matched again. StartsWith is case-sensitive while the Replace
            ' calls are not. Only the form with a leading space is checked. At most one of the
            ' following blocks can fire per call, because LastDroppedText cannot end with two of
            ' the tested words and the chunk cannot start with two of the tested prefixes.
            v_strReturnText = Replace(v_strReturnText, " to canine", "B4-K9", 1, 1, CompareMethod.Text)
            ' The count is the length of "before", 6 characters. The replacement drops the chunk's
            ' leading space and restates that word as "B4". So "lesion before" followed by " to
            ' canine tooth" yields the chunk "B4-K9 tooth" with CharactersToBackSpace 6.
            m_shtCharactersToBackSpace = 6
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("before")) And (v_strCurrentText.StartsWith(" to before")) Then
            v_strReturnText = Replace(v_strReturnText, " to before", "B4-B4", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("before")) And (v_strCurrentText.StartsWith(" to benign")) Then
            v_strReturnText = Replace(v_strReturnText, " to benign", "B4-B9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        End If
        ' LastDroppedText already holds the first word and the joiner, so the chunk carries only
        ' the last word. The count covers "before to", which is 9 characters.
        If (m_strLastDroppedText.ToLower.EndsWith("before to")) And (v_strCurrentText.StartsWith(" canine")) Then
            v_strReturnText = Replace(v_strReturnText, " canine", "B4-K9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 9
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("before to")) And (v_strCurrentText.StartsWith(" before")) Then
            v_strReturnText = Replace(v_strReturnText, " before", "B4-B4", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 9
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("before to")) And (v_strCurrentText.StartsWith(" benign")) Then
            v_strReturnText = Replace(v_strReturnText, " benign", "B4-B9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 9
        End If
        'BEFORE 2
        If (m_strLastDroppedText.ToLower.EndsWith("before")) And (v_strCurrentText.StartsWith(" 2 canine")) Then
            ' "2" is the joiner in digit form here. The count stays 6 because only "before" lies
            ' in LastDroppedText.
            v_strReturnText = Replace(v_strReturnText, " 2 canine", "B4-K9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("before")) And (v_strCurrentText.StartsWith(" 2 before")) Then
            v_strReturnText = Replace(v_strReturnText, " 2 before", "B4-B4", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("before")) And (v_strCurrentText.StartsWith(" 2 benign")) Then
            v_strReturnText = Replace(v_strReturnText, " 2 benign", "B4-B9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        End If
        ' "before 2" is 8 characters, one fewer than "before to", because the digit joiner is one
        ' character shorter.
        If (m_strLastDroppedText.ToLower.EndsWith("before 2")) And (v_strCurrentText.StartsWith(" canine")) Then
            v_strReturnText = Replace(v_strReturnText, " canine", "B4-K9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 8
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("before 2")) And (v_strCurrentText.StartsWith(" before")) Then
            v_strReturnText = Replace(v_strReturnText, " before", "B4-B4", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 8
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("before 2")) And (v_strCurrentText.StartsWith(" benign")) Then
            v_strReturnText = Replace(v_strReturnText, " benign", "B4-B9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 8
        End If
        'BEFORE THROUGH
        If (m_strLastDroppedText.ToLower.EndsWith("before")) And (v_strCurrentText.StartsWith(" through canine")) Then
            ' "through" is the longest joiner, but the count is still 6: only the leading word is
            ' in LastDroppedText, and the joiner is consumed from the chunk.
            v_strReturnText = Replace(v_strReturnText, " through canine", "B4-K9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("before")) And (v_strCurrentText.StartsWith(" through before")) Then
            v_strReturnText = Replace(v_strReturnText, " through before", "B4-B4", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("before")) And (v_strCurrentText.StartsWith(" through benign")) Then
            v_strReturnText = Replace(v_strReturnText, " through benign", "B4-B9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        End If
        ' "before through" spans 14 characters, the longest trailing text any branch of this
        ' method restates.
        If (m_strLastDroppedText.ToLower.EndsWith("before through")) And (v_strCurrentText.StartsWith(" canine")) Then
            v_strReturnText = Replace(v_strReturnText, " canine", "B4-K9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 14
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("before through")) And (v_strCurrentText.StartsWith(" before")) Then
            v_strReturnText = Replace(v_strReturnText, " before", "B4-B4", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 14
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("before through")) And (v_strCurrentText.StartsWith(" benign")) Then
            v_strReturnText = Replace(v_strReturnText, " benign", "B4-B9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 14
        End If
        'BEFORE AND
        If (m_strLastDroppedText.ToLower.EndsWith("before")) And (v_strCurrentText.StartsWith(" and canine")) Then
            ' For "and", the replacement keeps the joiner as a spaced word. "B4 and K9" restates
            ' "before" (6 characters) and replaces the rest of the chunk's phrase.
            v_strReturnText = Replace(v_strReturnText, " and canine", "B4 and K9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("before")) And (v_strCurrentText.StartsWith(" and before")) Then
            v_strReturnText = Replace(v_strReturnText, " and before", "B4 and B4", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("before")) And (v_strCurrentText.StartsWith(" and benign")) Then
            v_strReturnText = Replace(v_strReturnText, " and benign", "B4 and B9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        End If
        ' "before and" is 10 characters. For example, LastDroppedText "teeth before and" with
        ' chunk " benign" yields "B4 and B9" and a count of 10.
        If (m_strLastDroppedText.ToLower.EndsWith("before and")) And (v_strCurrentText.StartsWith(" canine")) Then
            v_strReturnText = Replace(v_strReturnText, " canine", "B4 and K9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 10
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("before and")) And (v_strCurrentText.StartsWith(" before")) Then
            v_strReturnText = Replace(v_strReturnText, " before", "B4 and B4", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 10
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("before and")) And (v_strCurrentText.StartsWith(" benign")) Then
            v_strReturnText = Replace(v_strReturnText, " benign", "B4 and B9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 10
        End If
        'CANINE TO
        If (m_strLastDroppedText.ToLower.EndsWith("canine")) And (v_strCurrentText.StartsWith(" to canine")) Then
            ' The canine groups mirror the before groups with K9 as the leading code. "canine" is
            ' also 6 characters long, so each count equals the matching before count.
            v_strReturnText = Replace(v_strReturnText, " to canine", "K9-K9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("canine")) And (v_strCurrentText.StartsWith(" to before")) Then
            v_strReturnText = Replace(v_strReturnText, " to before", "K9-B4", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("canine")) And (v_strCurrentText.StartsWith(" to benign")) Then
            v_strReturnText = Replace(v_strReturnText, " to benign", "K9-B9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        End If
        ' "canine to" is 9 characters, the same as "before to"; the leading-space check on "
        ' canine" still requires the chunk to begin with a space.
        If (m_strLastDroppedText.ToLower.EndsWith("canine to")) And (v_strCurrentText.StartsWith(" canine")) Then
            v_strReturnText = Replace(v_strReturnText, " canine", "K9-K9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 9
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("canine to")) And (v_strCurrentText.StartsWith(" before")) Then
            v_strReturnText = Replace(v_strReturnText, " before", "K9-B4", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 9
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("canine to")) And (v_strCurrentText.StartsWith(" benign")) Then
            v_strReturnText = Replace(v_strReturnText, " benign", "K9-B9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 9
        End If
        'CANINE 2
        If (m_strLastDroppedText.ToLower.EndsWith("canine")) And (v_strCurrentText.StartsWith(" 2 canine")) Then
            v_strReturnText = Replace(v_strReturnText, " 2 canine", "K9-K9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("canine")) And (v_strCurrentText.StartsWith(" 2 before")) Then
            v_strReturnText = Replace(v_strReturnText, " 2 before", "K9-B4", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("canine")) And (v_strCurrentText.StartsWith(" 2 benign")) Then
            v_strReturnText = Replace(v_strReturnText, " 2 benign", "K9-B9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        End If
        ' "canine 2" is 8 characters. The chunk " before" gives "K9-B4", so the second word can be
        ' any of the three, not only "canine".
        If (m_strLastDroppedText.ToLower.EndsWith("canine 2")) And (v_strCurrentText.StartsWith(" canine")) Then
            v_strReturnText = Replace(v_strReturnText, " canine", "K9-K9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 8
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("canine 2")) And (v_strCurrentText.StartsWith(" before")) Then
            v_strReturnText = Replace(v_strReturnText, " before", "K9-B4", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 8
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("canine 2")) And (v_strCurrentText.StartsWith(" benign")) Then
            v_strReturnText = Replace(v_strReturnText, " benign", "K9-B9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 8
        End If
        'CANINE THROUGH
        If (m_strLastDroppedText.ToLower.EndsWith("canine")) And (v_strCurrentText.StartsWith(" through canine")) Then
            v_strReturnText = Replace(v_strReturnText, " through canine", "K9-K9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("canine")) And (v_strCurrentText.StartsWith(" through before")) Then
            v_strReturnText = Replace(v_strReturnText, " through before", "K9-B4", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("canine")) And (v_strCurrentText.StartsWith(" through benign")) Then
            v_strReturnText = Replace(v_strReturnText, " through benign", "K9-B9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        End If
        ' "canine through" is 14 characters, matching the before through group.
        If (m_strLastDroppedText.ToLower.EndsWith("canine through")) And (v_strCurrentText.StartsWith(" canine")) Then
            v_strReturnText = Replace(v_strReturnText, " canine", "K9-K9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 14
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("canine through")) And (v_strCurrentText.StartsWith(" before")) Then
            v_strReturnText = Replace(v_strReturnText, " before", "K9-B4", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 14
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("canine through")) And (v_strCurrentText.StartsWith(" benign")) Then
            v_strReturnText = Replace(v_strReturnText, " benign", "K9-B9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 14
        End If
        'CANINE AND
        If (m_strLastDroppedText.ToLower.EndsWith("canine")) And (v_strCurrentText.StartsWith(" and canine")) Then
            v_strReturnText = Replace(v_strReturnText, " and canine", "K9 and K9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("canine")) And (v_strCurrentText.StartsWith(" and before")) Then
            v_strReturnText = Replace(v_strReturnText, " and before", "K9 and B4", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("canine")) And (v_strCurrentText.StartsWith(" and benign")) Then
            v_strReturnText = Replace(v_strReturnText, " and benign", "K9 and B9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        End If
        ' "canine and" is 10 characters; chunk " benign" after it yields "K9 and B9".
        If (m_strLastDroppedText.ToLower.EndsWith("canine and")) And (v_strCurrentText.StartsWith(" canine")) Then
            v_strReturnText = Replace(v_strReturnText, " canine", "K9 and K9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 10
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("canine and")) And (v_strCurrentText.StartsWith(" before")) Then
            v_strReturnText = Replace(v_strReturnText, " before", "K9 and B4", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 10
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("canine and")) And (v_strCurrentText.StartsWith(" benign")) Then
            v_strReturnText = Replace(v_strReturnText, " benign", "K9 and B9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 10
        End If
        'BENIGN TO
        If (m_strLastDroppedText.ToLower.EndsWith("benign")) And (v_strCurrentText.StartsWith(" to canine")) Then
            ' The benign groups are the third mirror, with B9 as the leading code. "benign" is 6
            ' characters too, so the counts again run 6, 9, 8, 14 and 10.
            v_strReturnText = Replace(v_strReturnText, " to canine", "B9-K9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("benign")) And (v_strCurrentText.StartsWith(" to before")) Then
            v_strReturnText = Replace(v_strReturnText, " to before", "B9-B4", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("benign")) And (v_strCurrentText.StartsWith(" to benign")) Then
            v_strReturnText = Replace(v_strReturnText, " to benign", "B9-B9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        End If
        ' "benign to" is 9 characters; the chunk " canine" becomes "B9-K9".
        If (m_strLastDroppedText.ToLower.EndsWith("benign to")) And (v_strCurrentText.StartsWith(" canine")) Then
            v_strReturnText = Replace(v_strReturnText, " canine", "B9-K9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 9
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("benign to")) And (v_strCurrentText.StartsWith(" before")) Then
            v_strReturnText = Replace(v_strReturnText, " before", "B9-B4", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 9
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("benign to")) And (v_strCurrentText.StartsWith(" benign")) Then
            v_strReturnText = Replace(v_strReturnText, " benign", "B9-B9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 9
        End If
        'BENIGN 2
        If (m_strLastDroppedText.ToLower.EndsWith("benign")) And (v_strCurrentText.StartsWith(" 2 canine")) Then
            v_strReturnText = Replace(v_strReturnText, " 2 canine", "B9-K9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("benign")) And (v_strCurrentText.StartsWith(" 2 before")) Then
            v_strReturnText = Replace(v_strReturnText, " 2 before", "B9-B4", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("benign")) And (v_strCurrentText.StartsWith(" 2 benign")) Then
            v_strReturnText = Replace(v_strReturnText, " 2 benign", "B9-B9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        End If
        ' "benign 2" is 8 characters.
        If (m_strLastDroppedText.ToLower.EndsWith("benign 2")) And (v_strCurrentText.StartsWith(" canine")) Then
            v_strReturnText = Replace(v_strReturnText, " canine", "B9-K9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 8
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("benign 2")) And (v_strCurrentText.StartsWith(" before")) Then
            v_strReturnText = Replace(v_strReturnText, " before", "B9-B4", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 8
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("benign 2")) And (v_strCurrentText.StartsWith(" benign")) Then
            v_strReturnText = Replace(v_strReturnText, " benign", "B9-B9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 8
        End If
        'BENIGN THROUGH
        If (m_strLastDroppedText.ToLower.EndsWith("benign")) And (v_strCurrentText.StartsWith(" through canine")) Then
            v_strReturnText = Replace(v_strReturnText, " through canine", "B9-K9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("benign")) And (v_strCurrentText.StartsWith(" through before")) Then
            v_strReturnText = Replace(v_strReturnText, " through before", "B9-B4", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("benign")) And (v_strCurrentText.StartsWith(" through benign")) Then
            v_strReturnText = Replace(v_strReturnText, " through benign", "B9-B9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        End If
        ' "benign through" is 14 characters.
        If (m_strLastDroppedText.ToLower.EndsWith("benign through")) And (v_strCurrentText.StartsWith(" canine")) Then
            v_strReturnText = Replace(v_strReturnText, " canine", "B9-K9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 14
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("benign through")) And (v_strCurrentText.StartsWith(" before")) Then
            v_strReturnText = Replace(v_strReturnText, " before", "B9-B4", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 14
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("benign through")) And (v_strCurrentText.StartsWith(" benign")) Then
            v_strReturnText = Replace(v_strReturnText, " benign", "B9-B9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 14
        End If
        'BENIGN AND
        If (m_strLastDroppedText.ToLower.EndsWith("benign")) And (v_strCurrentText.StartsWith(" and canine")) Then
            v_strReturnText = Replace(v_strReturnText, " and canine", "B9 and K9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("benign")) And (v_strCurrentText.StartsWith(" and before")) Then
            v_strReturnText = Replace(v_strReturnText, " and before", "B9 and B4", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("benign")) And (v_strCurrentText.StartsWith(" and benign")) Then
            v_strReturnText = Replace(v_strReturnText, " and benign", "B9 and B9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 6
        End If
        ' "benign and" is 10 characters. For example, chunk " before" after it yields "B9 and B4".
        If (m_strLastDroppedText.ToLower.EndsWith("benign and")) And (v_strCurrentText.StartsWith(" canine")) Then
            v_strReturnText = Replace(v_strReturnText, " canine", "B9 and K9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 10
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("benign and")) And (v_strCurrentText.StartsWith(" before")) Then
            v_strReturnText = Replace(v_strReturnText, " before", "B9 and B4", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 10
        ElseIf (m_strLastDroppedText.ToLower.EndsWith("benign and")) And (v_strCurrentText.StartsWith(" benign")) Then
            v_strReturnText = Replace(v_strReturnText, " benign", "B9 and B9", 1, 1, CompareMethod.Text)
            m_shtCharactersToBackSpace = 10
        End If

        ' The result is v_strReturnText, not v_strCurrentText. So for an empty chunk, where the
        ' Replace calls leave v_strReturnText as Nothing, the method returns Nothing.
        Return v_strReturnText

    End Function

    ''' <summary>
    ''' Regex.Escape prefixes regular-expression metacharacters and white space with a backslash so
    ''' the text matches literally, e.g. "1.5" becomes "1\.5". A Nothing argument throws
    ''' ArgumentNullException.
    ''' </summary>
    Public Function EscapeStringForRegularExpressionPattern(ByVal v_strText As String) As String

        Return Regex.Escape(v_strText)

    End Function

End Class
