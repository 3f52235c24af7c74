Imports Newtonsoft.Json
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports MXLOGGING

Partial Public Class clsCommunicationInterface

    'Module-level variable declarations
#Region "Module-Level Variables"


    'Dictation-related variables

#End Region
    Private Function RealTimeDictationPullIncrementalTranscript() As TranscribedText

        'Goal: Get transcribed text available from nVoq, sending back new transcript.
        m_clsMXLogging.UpdateActivityLog(921020, "Enter", MXLOGGING.clsLogging.enumLevels.Detail, 4)

        Dim objGet As HttpWebRequest
        Dim webResponseGet As HttpWebResponse = Nothing
        Dim strRealTimeDictationTextPollPreliminary As String = ""
        Dim objTheseTranscripts As New TranscribedText

        'Diagnostic Logging
        Dim blnDone As Boolean = False
        Dim blnSendAvailableText As Boolean = False
        ' -1 means no overlap match has been found.
        Dim intWindowStartPosition As Integer = -1
        Dim shtAvailableWords As Short = 0

        'Trap error.
        Try

            'If account issue detected, a 401 was previously encountered and either the password is incorrect,
            'or the account has not been authorized for this application
            If m_blnAccountIssueDetected Then

                ' No request is sent while an account problem is flagged, and the caller gets an
                ' empty transcript.
                Return New TranscribedText

            End If

            'Lock non-dictated keys
            m_clsMXLogging.UpdateActivityLog(921150, "Unlocking Dictation", MXLOGGING.clsLogging.enumLevels.Verbose, 4)
            ' The lock is set before any request. The return for no active instance leaves it set.
            m_blnRealTimeDictationLocked = True

            'Check if main dictation instance is active
            If Not m_clsRealTimeDictationInstanceOne.InstanceActive And Not m_clsRealTimeDictationInstanceTwo.InstanceActive Then

                'Inactive dictation instance, so no text available.
                objTheseTranscripts.strDroppedText = ""
                objTheseTranscripts.strPreliminaryText = ""
                m_clsMXLogging.UpdateActivityLog(921021, "Neither instance active, returning from function.", MXLOGGING.clsLogging.enumLevels.Detail, 4)
                m_clsMXLogging.UpdateActivityLog(921024, "Exit", MXLOGGING.clsLogging.enumLevels.Detail, 4)
                Return objTheseTranscripts

            Else

                'Assumes only one dictation instance is active at any given time.  This may need
                'to be revised as usage patterns are examined and real-time/finalization functionality
                'changes.

                'Set dictation text location
                Dim strTextDictationTranscriptLoc As String = ""

                ' Only the active instance marked as main is polled. If neither active instance is
                ' main, the URL stays empty and creating the request throws into the general
                ' handler.
                If m_clsRealTimeDictationInstanceOne.InstanceActive And m_clsRealTimeDictationInstanceOne.IsMain Then

                    strTextDictationTranscriptLoc = m_clsRealTimeDictationInstanceOne.RealTimeDictationLocation & "/text"
                    m_clsMXLogging.UpdateActivityLog(920204, "Instance One Text Dictation Location URL: " & m_clsRealTimeDictationInstanceOne.RealTimeDictationLocation, MXLOGGING.clsLogging.enumLevels.Debug, 4)

                ElseIf m_clsRealTimeDictationInstanceTwo.InstanceActive And m_clsRealTimeDictationInstanceTwo.IsMain Then

                    strTextDictationTranscriptLoc = m_clsRealTimeDictationInstanceTwo.RealTimeDictationLocation & "/text"
                    m_clsMXLogging.UpdateActivityLog(920205, "Instance Two Text Dictation Location URL: " & m_clsRealTimeDictationInstanceTwo.RealTimeDictationLocation, MXLOGGING.clsLogging.enumLevels.Debug, 4)

                End If

                'Pull dictation transcript from nVoq.
                objGet = WebRequest.Create(strTextDictationTranscriptLoc)
                objGet.Method = "GET"

                'Create username and password string and convert to base 64
                'Check if we have an SSO auth token. If so, use it rather than username/password
                If m_strBearerToken <> "" Then

                    ' The bearer token is sent after the user ID and a colon, and it is not base
                    ' 64 encoded, unlike the Basic form below.
                    objGet.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)

                Else

                    ' Encoding.ASCII turns any non-ASCII character in the user ID or password into
                    ' "?" before base 64 encoding.
                    objGet.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))

                End If

                ' Seconds are converted to milliseconds, for example 30 becomes 30000.
                objGet.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                objGet.Accept = "text/xml"
                ' The whole transcript is requested on every poll. The overlap search below needs
                ' the full text. When the server has nothing at this range, it answers 416,
                ' handled in the exception handler.
                objGet.Headers.Add("X-Range", "bytes=0-") 'Retrieve all text from beginning
                m_clsMXLogging.UpdateActivityLog(921022, "Executing GET for transcribed text from nVoq", MXLOGGING.clsLogging.enumLevels.Detail, 4)

                'Send the request
                webResponseGet = objGet.GetResponse

                'Check the response.
                m_clsMXLogging.UpdateActivityLog(921023, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(webResponseGet.StatusCode), MXLOGGING.clsLogging.enumLevels.Detail, 4)

                ' Any other success status skips processing and returns the transcript object with
                ' nothing set.
                If webResponseGet.StatusCode = HttpStatusCode.OK Then

                    'GET is successful!  Convert to XML.
                    Dim Reader As New StreamReader(webResponseGet.GetResponseStream, System.Text.Encoding.UTF8) 'Ensures UTF8
                    Dim strTheseDroppedWords As String = Reader.ReadToEnd()
                    Reader.Close()
                    Reader = Nothing

                    m_clsMXLogging.UpdateActivityLog(920642, "DEBUG - Text received from nVoq server:=" & strTheseDroppedWords, MXLOGGING.clsLogging.enumLevels.Verbose, 4)

                    'Process dropped words to send back to routing and comparison for potential dictation.
                    'Also check if we received a chunk with the index of the final text (currently relevant only for Dictaphone).

                    'Check if done flag has been set
                    m_bytRealTimeTextPollingNoTextChangeCurrent += 1
                    ' The header text is converted with the language's string-to-Boolean rules,
                    ' where "true" or "false" in any case is accepted and a nonzero number is
                    ' True.
                    blnDone = webResponseGet.Headers.Get("X-nvoq-done")
                    m_clsMXLogging.UpdateActivityLog(921025, "X-nvoq-done:=" & blnDone, MXLOGGING.clsLogging.enumLevels.Detail, 4)

                    If m_bytRealTimeTextPollingNoTextChangeCurrent > m_bytRealTimeTextPollingNoTextChangeThreshold Or blnDone Then

                        blnSendAvailableText = True
                        m_clsMXLogging.UpdateActivityLog(920188, "Must drop remaining text. Polling Finished:=" & blnDone, MXLOGGING.clsLogging.enumLevels.Debug, 4)

                    End If

                    'Check if window size has been met

                    'Get current word length
                    Dim strCurrentWordList() As String = strTheseDroppedWords.Split(" "c)
                    ' The baseline must hold a string, empty before the first drop, because Split
                    ' on Nothing throws.
                    Dim strPreviousWordList() As String = m_strTextFromServerDuringLastDrop.Split(" "c)

                    ' Splitting an empty string yields one empty element. That is how the state
                    ' before the first drop is recognised, and then every current token counts as
                    ' new.
                    If strPreviousWordList.Count = 1 AndAlso strPreviousWordList(0) = "" Then

                        shtAvailableWords = strCurrentWordList.Count

                    Else

                        ' New words are counted as the difference in space-separated tokens.
                        ' Example: 10 tokens already delivered and 14 now on the server gives 4
                        ' available. A shorter server text gives a negative count, which never
                        ' meets the drop test.
                        shtAvailableWords = strCurrentWordList.Count - strPreviousWordList.Count

                    End If


                    m_clsMXLogging.UpdateActivityLog(920189, "Available Words To Process:=" & shtAvailableWords, MXLOGGING.clsLogging.enumLevels.Debug, 4)

                    ' And binds tighter than Or, so text is dropped in two cases: a drop is forced
                    ' and at least one new word exists, or the new words fill the window. Example:
                    ' window 4, 3 new words, not done and under the threshold gives no drop, and
                    ' those words go out as preliminary text instead.
                    If (blnSendAvailableText And shtAvailableWords > 0) Or shtAvailableWords >= m_bytTranscriptPollingWordWindowSize Then

                        'Dropped words exceed window size, or polling sequence has completed.
                        'Take dropped text and trim appropriately.

                        'Reset no change clock
                        m_bytRealTimeTextPollingNoTextChangeCurrent = 0

                        'Take all characters after last sentence dropped in the previous round and apply regular expression to make sure we only
                        'replace transcribed text from the server with new output
                        If m_strTextFromServerDuringLastDrop = "" Then

                            'First window has been reached
                            ReDim m_strLastWordsDropped(shtAvailableWords - 1)
                            ' The first drop delivers the full transcript as received, and the
                            ' remembered words are all its tokens.
                            strRealTimeDictationTextPollPreliminary = strTheseDroppedWords

                            For intWordCounter As Short = 0 To shtAvailableWords - 1

                                m_strLastWordsDropped(intWordCounter) = strCurrentWordList(strCurrentWordList.Count - (shtAvailableWords - intWordCounter))

                            Next

                            ' The delivered text becomes the baseline for the next word count and
                            ' for the spacing decisions.
                            m_strTextFromServerDuringLastDrop = strRealTimeDictationTextPollPreliminary

                            m_clsMXLogging.UpdateActivityLog(920624, "First text received meeting window size, dropping text", MXLOGGING.clsLogging.enumLevels.Debug, 4)
                            m_clsMXLogging.UpdateActivityLog(920633, "DEBUG - First Text Dropped:=" & strRealTimeDictationTextPollPreliminary, MXLOGGING.clsLogging.enumLevels.Verbose, 4)


                        Else

                            'Get last window size words. May have to truncate to total number available.
                            Dim shtWordsToParse As Short = 0

                            ' The window is capped at the number of words remembered from the last
                            ' drop. Patterns are built only for 1 to 4 words, so the window size
                            ' must stay within that range.
                            If m_strLastWordsDropped.Count >= m_bytTranscriptPollingWordWindowSize Then

                                shtWordsToParse = m_bytTranscriptPollingWordWindowSize

                            Else

                                shtWordsToParse = m_strLastWordsDropped.Count

                            End If

                            m_clsMXLogging.UpdateActivityLog(920625, "Word count for regex matching:=" & shtWordsToParse, MXLOGGING.clsLogging.enumLevels.Debug, 4)

                            'Redimension regex patterns
                            Dim strRegExPatterns(0) As String

                            'Put words in order from largest to smallest so that when only one or two words match,
                            'we get the first occurrence of those words.  If only one word matches, we attempt
                            'to match for the minimum number of words.  Don't use the minimum if we have a full window
                            'size available.
                            If shtWordsToParse = 1 Then

                                'Set pattern array size
                                ReDim strRegExPatterns(1)

                                'Attempt to match on full window size of words, working down to the minimum number of desired words
                                strRegExPatterns(0) = "((" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 1)) & ")\b)"
                                ' This fallback matches any word, so with a single remembered word
                                ' the rightmost word of the transcript is taken whenever the
                                ' literal word is absent.
                                strRegExPatterns(1) = "((\w+)\b)" 'For extreme cases of small numbers of words dropped

                            ElseIf shtWordsToParse = 2 Then

                                'Set pattern array size
                                ReDim strRegExPatterns(3)

                                'Attempt to match on full window size of words, working down to the minimum number of desired words
                                strRegExPatterns(0) = "((" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 2)) & ")\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 1)) & ")\b)"
                                ' Each pattern keeps some remembered words literal and replaces
                                ' the rest with \w+. If a word no longer matches exactly, the
                                ' overlap can still be located. Patterns with more literal words
                                ' come first, and the all-wildcard one is last.
                                strRegExPatterns(1) = "((" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 2)) & ")\s+(\w+)\b)"
                                strRegExPatterns(2) = "((\w+)\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 1)) & ")\b)"
                                strRegExPatterns(3) = "((\w+)\s+(\w+)\b)" 'For extreme cases of small numbers of words dropped

                            ElseIf shtWordsToParse = 3 Then

                                'Set pattern array size
                                ReDim strRegExPatterns(7)

                                'Attempt to match on full window size of words, working down to the minimum number of desired words
                                strRegExPatterns(0) = "((" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 3)) & ")\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 2)) & ")\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 1)) & ")\b)"
                                strRegExPatterns(1) = "((" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 3)) & ")\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 2)) & ")\s+(\w+)\b)"
                                strRegExPatterns(2) = "((" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 3)) & ")\s+(\w+)\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 1)) & ")\b)"
                                strRegExPatterns(3) = "((\w+)\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 2)) & ")\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 1)) & ")\b)"
                                strRegExPatterns(4) = "((\w+)\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 2)) & ")\s+(\w+)\b)"
                                strRegExPatterns(5) = "((" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 3)) & ")\s+(\w+)\s+(\w+)\b)"
                                strRegExPatterns(6) = "((\w+)\s+(\w+)\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 1)) & ")\b)"
                                strRegExPatterns(7) = "((\w+)\s+(\w+)\s+(\w+)\b)" 'For extreme cases of small numbers of words dropped

                            ElseIf shtWordsToParse = 4 Then

                                'Set pattern array size
                                ReDim strRegExPatterns(15)

                                'Attempt to match on full window size of words, working down to the minimum number of desired words
                                strRegExPatterns(0) = "((" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 4)) & ")\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 3)) & ")\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 2)) & ")\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 1)) & ")\b)"
                                strRegExPatterns(1) = "((" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 4)) & ")\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 3)) & ")\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 2)) & ")\s+(\w+)\b)"
                                strRegExPatterns(2) = "((" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 4)) & ")\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 3)) & ")\s+(\w+)\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 1)) & ")\b)"
                                strRegExPatterns(3) = "((" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 4)) & ")\s+(\w+)\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 2)) & ")\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 1)) & ")\b)"
                                strRegExPatterns(4) = "((\w+)\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 3)) & ")\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 2)) & ")\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 1)) & ")\b)"
                                strRegExPatterns(5) = "((\w+)\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 3)) & ")\s+(\w+)\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 1)) & ")\b)"
                                strRegExPatterns(6) = "((" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 4)) & ")\s+(\w+)\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 2)) & ")\s+(\w+)\b)"
                                strRegExPatterns(7) = "((\w+)\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 3)) & ")\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 2)) & ")\s+(\w+)\b)"
                                strRegExPatterns(8) = "((" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 4)) & ")\s+(\w+)\s+(\w+)\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 1)) & ")\b)"
                                strRegExPatterns(9) = "((" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 4)) & ")\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 3)) & ")\s+(\w+)\s+(\w+)\b)"
                                strRegExPatterns(10) = "((\w+)\s+(\w+)\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 2)) & ")\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 1)) & ")\b)"
                                strRegExPatterns(11) = "((\w+)\s+(\w+)\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 2)) & ")\s+(\w+)\b)"
                                strRegExPatterns(12) = "((\w+)\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 3)) & ")\s+(\w+)\s+(\w+)\b)"
                                strRegExPatterns(13) = "((" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 4)) & ")\s+(\w+)\s+(\w+)\s+(\w+)\b)"
                                strRegExPatterns(14) = "((\w+)\s+(\w+)\s+(\w+)\s+(" & Regex.Escape(m_strLastWordsDropped(m_strLastWordsDropped.Count - 1)) & ")\b)"
                                strRegExPatterns(15) = "((\w+)\s+(\w+)\s+(\w+)\s+(\w+)\b)" 'For extreme cases of small numbers of words dropped

                            End If

                            'Run a regular expression match on previous transcript text to see where to start parsing the newest 
                            'data pulled from the nVoq server
                            Dim intNewWordLength As Integer = 0
                            Dim strIdentifiedRegEx As String = ""
                            Dim strThisMatchValue As String = ""

                            ' The first pattern that matches anywhere decides, and later, looser
                            ' patterns are not tried.
                            For shtNumberOfPatterns As Short = 0 To strRegExPatterns.Count - 1

                                ' Matching ignores case, and the trailing \b stops the last word
                                ' matching only the start of a longer word.
                                For Each objMatch As Match In Regex.Matches(strTheseDroppedWords, strRegExPatterns(shtNumberOfPatterns), RegexOptions.IgnoreCase)

                                    'If two matches on the same pattern occur, get the last one
                                    If objMatch.Index > intWindowStartPosition Then

                                        ' Start at -1 means any match wins. Within one pattern the
                                        ' rightmost non-overlapping match is kept, because Matches
                                        ' scans left to right.
                                        intWindowStartPosition = objMatch.Index
                                        intNewWordLength = objMatch.Length
                                        strThisMatchValue = objMatch.Value
                                        strIdentifiedRegEx = strRegExPatterns(shtNumberOfPatterns)

                                    End If


                                Next

                                If intWindowStartPosition > -1 Then

                                    m_clsMXLogging.UpdateActivityLog(920626, "RegEx match found using pattern:=" & strRegExPatterns(shtNumberOfPatterns), MXLOGGING.clsLogging.enumLevels.Debug, 4)
                                    Exit For

                                End If

                            Next


                            'Restart window last dropped word arrays for all drops except the first one
                            'Only set the start word array if we have found a match
                            'If we haven't found a match, keep comparing the longest possible arrays
                            'until we find a match. The intWindowStartPosition must be greater than -1 to execute this code
                            If intWindowStartPosition > -1 And intWindowStartPosition + intNewWordLength <> strTheseDroppedWords.Length Then

                                'Get text minus overlap
                                Dim strContinuedText As String = strTheseDroppedWords.Substring(intWindowStartPosition + intNewWordLength)

                                'Assumes the first character following the regular expression match is a space.
                                'Add or remove a space as appropriate
                                If Not m_strTextFromServerDuringLastDrop.EndsWith(" ") Then

                                    'Previous text does not end in a space. A space is needed when starting a new sentence, if applicable
                                    If Asc(strContinuedText.Substring(0, 1)) >= Asc("A") And Asc(strContinuedText.Substring(0, 1)) <= Asc("Z") _
                                        Or Asc(strContinuedText.Substring(0, 1)) >= Asc("a") And Asc(strContinuedText.Substring(0, 1)) <= Asc("z") Then

                                        ' The continued text has at least one character here,
                                        ' because the match did not end at the text end. Only an
                                        ' ASCII letter gets a leading space. A digit, accented
                                        ' letter or punctuation is appended as is.
                                        strRealTimeDictationTextPollPreliminary = " " & strContinuedText

                                    Else

                                        strRealTimeDictationTextPollPreliminary = strContinuedText

                                    End If

                                Else

                                    'Previous text ends in a space and new text will have a space before it.
                                    strRealTimeDictationTextPollPreliminary = strContinuedText

                                End If

                                'Remove space before punctuation following a period.
                                'Assumes m_strTextFromServerDuringLastDrop does not contain trailing blank
                                If (m_strTextFromServerDuringLastDrop.EndsWith(":") Or m_strTextFromServerDuringLastDrop.EndsWith(";") _
                                    Or m_strTextFromServerDuringLastDrop.EndsWith(".") Or m_strTextFromServerDuringLastDrop.EndsWith("?") _
                                    Or m_strTextFromServerDuringLastDrop.EndsWith("!") Or m_strTextFromServerDuringLastDrop.EndsWith(",")) _
                                    And (strRealTimeDictationTextPollPreliminary.StartsWith(":") Or strRealTimeDictationTextPollPreliminary.StartsWith(";") _
                                    Or strRealTimeDictationTextPollPreliminary.StartsWith(".") Or strRealTimeDictationTextPollPreliminary.StartsWith("?") _
                                    Or strRealTimeDictationTextPollPreliminary.StartsWith("!") Or strRealTimeDictationTextPollPreliminary.StartsWith(",")) Then

                                    ' Only the first character is removed. Example: baseline
                                    ' ending "done." and new text ", then" gives " then".
                                    strRealTimeDictationTextPollPreliminary = strRealTimeDictationTextPollPreliminary.Substring(1)

                                End If


                                'Restart last word array
                                Dim strLastWordsStrings As String() = strRealTimeDictationTextPollPreliminary.Trim.Split(" "c)
                                ' Trim then Split of whitespace-only text gives a single empty
                                ' element. In that case the remembered words and the baseline stay
                                ' as they were.
                                If strLastWordsStrings.Length = 1 AndAlso strLastWordsStrings(0) = "" Then

                                    'If no new text exists, do not rebuild last words dropped from the server
                                    'This can occur if the X-Range transcript length matches the length from last read from nVoq

                                Else

                                    ' The remembered words are only those of this drop. A drop
                                    ' shorter than the window shrinks the next overlap search to
                                    ' that many words, for example 2 words with window 4 gives the
                                    ' 2-word patterns next time.
                                    ReDim m_strLastWordsDropped(strLastWordsStrings.Count - 1)
                                    Array.Copy(strLastWordsStrings, 0, m_strLastWordsDropped, 0, strLastWordsStrings.Length)

                                    ' The baseline accumulates exactly what was delivered, so its
                                    ' token count is what the next poll subtracts from the
                                    ' server's count.
                                    m_strTextFromServerDuringLastDrop = m_strTextFromServerDuringLastDrop & strRealTimeDictationTextPollPreliminary

                                End If

                                m_clsMXLogging.UpdateActivityLog(920093, "DEBUG - Continued Text Dropped:=" & strRealTimeDictationTextPollPreliminary, MXLOGGING.clsLogging.enumLevels.Verbose, 4)


                            Else

                                'No real-time dictation text polled from nVoq server
                                objTheseTranscripts.strDroppedText = ""

                                'Here, the regexp did not match. Restart last words to those found in current text window sizes
                                Dim strLastWordsInfoNoMatch As String = strTheseDroppedWords.Trim
                                ' This branch is reached both when no pattern matched and when the
                                ' match ends exactly at the end of the transcript. The remembered
                                ' words become every word of the current transcript. The baseline
                                ' text is left unchanged, and nothing is dropped.
                                Dim strInfoParseNoMatch() As String = strLastWordsInfoNoMatch.Split(" "c)

                                'Resize array for the word count
                                ReDim m_strLastWordsDropped(strInfoParseNoMatch.Count - 1)

                                Array.Copy(strInfoParseNoMatch, 0, m_strLastWordsDropped, 0, strInfoParseNoMatch.Length)

                                m_clsMXLogging.UpdateActivityLog(920627, "RegEx match not found, setting last words dropped to last window size", MXLOGGING.clsLogging.enumLevels.Debug, 4)

                            End If


                        End If


                    Else

                        'Window size isn't met, send getXrange anyway in order to keep the polling window open
                        'Pick up numbers from where word window was previously last met
                        m_clsMXLogging.UpdateActivityLog(920628, "Window size not met, building preliminary text", MXLOGGING.clsLogging.enumLevels.Debug, 4)

                        Try

                            'Subtract number of words dropped from number of words available to obtain the number of new words
                            Dim intNumberOfNewWords As Int16 = strCurrentWordList.Count - strPreviousWordList.Count

                            If strPreviousWordList.Count = 1 AndAlso strPreviousWordList(0) = "" Then

                                ' The empty baseline counted as one token, so it is added back to
                                ' treat every current word as new.
                                intNumberOfNewWords += 1

                            End If

                            ' Example: baseline of 10 tokens and 12 on the server gives tokens at
                            ' index 10 and 11, each followed by a space. On the first round every
                            ' token is used. A zero or negative difference adds nothing.
                            Dim intNewWordStartPosition As Int16 = strCurrentWordList.Count - intNumberOfNewWords

                            For intWordCounter As Int16 = 0 To intNumberOfNewWords - 1

                                objTheseTranscripts.strPreliminaryText += strCurrentWordList(intNewWordStartPosition + intWordCounter) & " "

                            Next

                        Catch ex As Exception

                            'No preliminary text. Set to empty string
                            objTheseTranscripts.strPreliminaryText = ""
                            ' A failure here leaves only the preliminary text empty. The poll
                            ' still reports done and lock state below.
                            m_clsMXLogging.UpdateActivityLog(920102, "Error occurred while processing preliminary text. " & ex.Message.ToString, MXLOGGING.clsLogging.enumLevels.Err, ex, 4)

                        End Try

                    End If

                End If

                'Always call this so that it sets the previous done check value on the currently active instance
                RealTimeDictationCheckForPendingInstanceAndWrapUp(blnDone)

                'If there's not a final dictation transcript, keep dictation locked. Else, unlock and process keyed text
                If Not m_blnRealTimeDictationTranscriptionCompleted Then

                    If m_clsRealTimeDictationInstanceOne.InstanceActive And m_clsRealTimeDictationInstanceTwo.InstanceActive Then

                        'Intermediate transcript pulling for the 1st dictaphone work code
                        m_clsMXLogging.UpdateActivityLog(921151, "Locking Dictation", MXLOGGING.clsLogging.enumLevels.Verbose, 4)
                        m_blnRealTimeDictationLocked = True

                    Else

                        'Single-dictation
                        m_clsMXLogging.UpdateActivityLog(921152, "Unlocking Dictation", MXLOGGING.clsLogging.enumLevels.Verbose, 4)
                        m_blnRealTimeDictationLocked = False

                    End If


                End If

                'Return current words
                objTheseTranscripts.strDroppedText = strRealTimeDictationTextPollPreliminary
                webResponseGet.Close()
                webResponseGet = Nothing
                objGet = Nothing
                m_clsMXLogging.UpdateActivityLog(921028, "Exit from OK", MXLOGGING.clsLogging.enumLevels.Detail, 4)

            End If


        Catch objWebException As WebException

            ' Detection reads the exception status and the reply's status code (a TLS channel
            ' failure or a 401). Once the flag is set, every later poll returns an empty
            ' transcript at the top of this function without sending a request.
            If IsAccountIssue(objWebException) Then
                'Bad password or account hasn't been provisioned yet
                If objWebException.Response IsNot Nothing Then objWebException.Response.Close()
                m_blnAccountIssueDetected = True
                RaiseEvent UnauthorizedException()
                ' Unlike the other exits, this returns Nothing, so callers must check for it. The
                ' lock keeps the True value set at the start of the poll.
                Return Nothing

            Else

                ' Other web errors are rethrown out of this function. An exception raised inside a
                ' Catch block is not handled by the sibling Catch clauses of the same Try, so the
                ' general handler below does not run for them; the dictation is unlocked before
                ' the rethrow instead.
                If objWebException.Message.Contains("416") Then
                    'Webrequest is out of range; new text is not available.

                    'Check if done flag has been set
                    blnDone = objWebException.Response.Headers.Get("X-nvoq-done")
                    objWebException.Response.Close()
                    m_clsMXLogging.UpdateActivityLog(921026, "X-nvoq-done:=" & blnDone, MXLOGGING.clsLogging.enumLevels.Detail, 4)

                    'Check if instance must be wrapped up. Last transcript pulled.
                    RealTimeDictationCheckForPendingInstanceAndWrapUp(blnDone)

                    'If there's not a final dictation transcript, keep dictation locked. Else, unlock and process keyed text
                    If Not m_blnRealTimeDictationTranscriptionCompleted Then

                        If m_clsRealTimeDictationInstanceOne.InstanceActive And m_clsRealTimeDictationInstanceTwo.InstanceActive Then

                            'If both dictation instances are active, keep dictation locked until an instance is completed.
                            m_clsMXLogging.UpdateActivityLog(921153, "Locking Dictation", MXLOGGING.clsLogging.enumLevels.Verbose, 4)
                            m_blnRealTimeDictationLocked = True

                        Else

                            'Single-dictation
                            m_clsMXLogging.UpdateActivityLog(921154, "Unlocking Dictation", MXLOGGING.clsLogging.enumLevels.Verbose, 4)
                            m_blnRealTimeDictationLocked = False

                        End If

                    End If

                    'Empty text
                    objTheseTranscripts.strDroppedText = ""
                    objTheseTranscripts.strPreliminaryText = ""
                    m_clsMXLogging.UpdateActivityLog(921027, "Exit from 416", MXLOGGING.clsLogging.enumLevels.Detail, 4)
                    Return objTheseTranscripts

                Else

                    'Some other web error exception
                    If objWebException.Response IsNot Nothing Then objWebException.Response.Close()
                    m_blnRealTimeDictationLocked = False
                    Throw objWebException

                End If

            End If

        Catch ex As Exception

            'Unlock dictation and log error
            m_clsMXLogging.UpdateActivityLog(921155, "Unlocking Dictation", MXLOGGING.clsLogging.enumLevels.Err, ex, 4)
            ' Errors are logged and swallowed, and the dictation is unlocked. The partly filled
            ' object is returned. The dropped text is assigned only at the end of the OK path, so
            ' it keeps its initial value.
            m_blnRealTimeDictationLocked = False

        Finally

            If webResponseGet IsNot Nothing Then webResponseGet.Close()

        End Try

        Return objTheseTranscripts

    End Function

End Class
