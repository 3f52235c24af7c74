Imports System.Net
Imports System.IO
Imports System.Xml


Partial Public Class clsCommunicationInterface

#Region "Class Variables"

    'host address and port

    'retry attempts in the event of an internet connection issue or an invalid token

    'real time dictation

    'class references

    'Variables for HTTP 

#End Region

#Region "Custom Events"

    'custom events

#End Region

#Region "HTTP Dictation"

    ''' <summary>
    ''' Splits the transcribed text into text and command segments.
    ''' </summary>
    ''' <param name="v_strTranscribedText">String - Transcribed text.</param>
    Private Sub SegmentTranscribedTextHTTPDictation(ByVal v_strTranscribedText As String)

        ' This start value is above any position in a text shorter than 9999999 characters, so the
        ' first accepted command always replaces it.
        Dim intFirstCommandPosition As Integer = 9999999
        Dim strCommand As String = ""
        Dim intCommandPosition As Integer = 0
        Dim strTranscribedTextLower As String = v_strTranscribedText.ToLower
        Dim strTextBefore As String = ""
        Dim strTextAfter As String = ""

        Try
            'sort the commands with the longest first
            m_lstRecordingCommandList = m_lstRecordingCommandList.OrderByDescending(Function(strCommandText) strCommandText.Count).ToList

            If m_lstRecordingCommandList.Count > 0 And v_strTranscribedText <> "" Then
                For intCommandCounter As Integer = 0 To m_lstRecordingCommandList.Count - 1
                    ' Only the first occurrence of each command is tested. If that occurrence sits
                    ' inside a word, later occurrences of the same command are not looked at in
                    ' this pass.
                    intCommandPosition = strTranscribedTextLower.IndexOf(m_lstRecordingCommandList(intCommandCounter).ToLower)

                    If intCommandPosition >= 0 Then
                        'the command must start a word
                        If intCommandPosition = 0 OrElse strTranscribedTextLower.Substring(intCommandPosition - 1, 1) = " " OrElse strTranscribedTextLower.Substring(intCommandPosition - 1, 1) = vbLf OrElse strTranscribedTextLower.Substring(intCommandPosition - 1, 1) = "(" OrElse strTranscribedTextLower.Substring(intCommandPosition - 1, 1) = vbCr Then
                            'the command must end a word
                            If strTranscribedTextLower.Length <> intCommandPosition + m_lstRecordingCommandList(intCommandCounter).Length AndAlso Not ",:.) ".Contains(strTranscribedTextLower.Substring(intCommandPosition + m_lstRecordingCommandList(intCommandCounter).Length, 1)) AndAlso strTranscribedTextLower.Substring(intCommandPosition + m_lstRecordingCommandList(intCommandCounter).Length, 1) <> vbCr AndAlso strTranscribedTextLower.Substring(intCommandPosition + m_lstRecordingCommandList(intCommandCounter).Length, 1) <> vbLf Then
                                m_clsMXLogging.UpdateActivityLog(921897, "Possible command ignored since part of a word", Enums.MessageLogTypes.INFORMATION, Enums.Severity.Medium)
                                intCommandPosition = -1
                            End If
                        Else
                            m_clsMXLogging.UpdateActivityLog(921898, "Possible command ignored since part of a word", Enums.MessageLogTypes.INFORMATION, Enums.Severity.Medium)
                            intCommandPosition = -1
                        End If
                    End If

                    'keep the command found first in the text
                    If intCommandPosition >= 0 Then
                        ' The strict "<" keeps the earlier list entry when two commands start at
                        ' the same position. Since the list is sorted longest first, "new line"
                        ' wins over "new" at the same spot.
                        If intCommandPosition < intFirstCommandPosition Then
                            intFirstCommandPosition = intCommandPosition
                            strCommand = m_lstRecordingCommandList(intCommandCounter)
                        End If
                    End If
                Next

                ' When no whole-word command was found, the text is added unchanged as a single
                ' segment.
                If strCommand <> "" Then
                    Dim intCommandLength As Integer = 0
                    Dim blnSpaceMovedToCommand As Boolean = False

                    If intFirstCommandPosition >= 0 Then
                        strTextBefore = v_strTranscribedText.Substring(0, intFirstCommandPosition)
                        ' Only one space is moved into the command, even though TrimEnd drops
                        ' every trailing space from the text before it.
                        If strTextBefore.EndsWith(" ") Then
                            strTextBefore = strTextBefore.TrimEnd(" "c)
                            strCommand = " " & strCommand
                            blnSpaceMovedToCommand = True
                        End If

                        intCommandLength = strCommand.Length

                        ' In bracketed commands, brackets and underscores become spaces inside the
                        ' marker, so "[new_line]" becomes " {{ new line }}". Plain "new line" also
                        ' gives " {{ new line }}". A moved leading space adds one more space after
                        ' the braces in either form.
                        If strCommand.Trim.StartsWith("[") And strCommand.Trim.EndsWith("]") Then
                            strCommand = " {{" & strCommand.Replace("[", " ").Replace("]", " ").Replace("_", " ") & "}}"
                        Else
                            strCommand = " {{ " & strCommand & " }}"
                        End If

                        ' Each command found appends two entries: the text before it (empty when
                        ' the command starts the text) and the marker.
                        m_lstTranscribedTextSegments.Add(strTextBefore)
                        m_lstTranscribedTextSegments.Add(strCommand)
                    Else
                        strTextBefore = ""
                    End If

                    If blnSpaceMovedToCommand Then
                        ' When a space was moved into the command, intCommandLength counts it but
                        ' intFirstCommandPosition does not, hence the minus one. Example: in
                        ' "hello new line world", "new line" is at 6, becomes " new line" (length
                        ' 9), and the rest starts at index 14, giving " world".
                        strTextAfter = v_strTranscribedText.Substring(intFirstCommandPosition + intCommandLength - 1)
                    Else
                        strTextAfter = v_strTranscribedText.Substring(intFirstCommandPosition + intCommandLength)
                    End If

                    If m_lstTranscribedTextSegments.Count = 3 Then
                        If m_lstTranscribedTextSegments(0).EndsWith(vbLf) Or m_lstTranscribedTextSegments(0).EndsWith(vbCr) Or m_lstTranscribedTextSegments(0).EndsWith(vbCrLf) Then
                            strTextAfter = strTextAfter.TrimStart(" "c)
                        End If
                    End If

                    'segment the rest of the text
                    SegmentTranscribedText(strTextAfter)
                Else
                    m_lstTranscribedTextSegments.Add(v_strTranscribedText)
                End If
            Else
                m_lstTranscribedTextSegments.Add(v_strTranscribedText)
            End If
        Catch ex As Exception
            ' Any error discards every entry in the list, including entries added before this
            ' call, and leaves the whole input as the only entry.
            m_lstTranscribedTextSegments.Clear()
            m_lstTranscribedTextSegments.Add(v_strTranscribedText)
            m_clsMXLogging.UpdateActivityLog(922200, "Error occurred segmenting transcribed text for HTTP dictation. (Segment Text:=" & GetLogText(v_strTranscribedText) & ") Error:=" & ex.Message.ToString, Enums.MessageLogTypes.ERROR_MESSAGE, ex, Enums.Severity.Medium)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the text with its line breaks made visible for the log.
    ''' </summary>
    ''' <param name="v_strText">String - Text.</param>
    ''' <returns>String - Text for the log.</returns>
    Private Function GetLogText(ByVal v_strText As String) As String

        ' CRLF must be replaced before lone CR and LF, or each pair would log as "<CR><LF>". For
        ' example, "a", CRLF, "b" logs as "a<RETURN>b".
        Dim strLogText As String = v_strText.Replace(vbCrLf, "<RETURN>")
        strLogText = strLogText.Replace(vbCr, "<CR>")
        strLogText = strLogText.Replace(vbLf, "<LF>")
        Return strLogText

    End Function

    ''' <summary>
    ''' Pulls the stable transcribed text of the active real time dictation.
    ''' </summary>
    ''' <returns>TranscribedText.</returns>
    Private Function RealTimeDictationPullStableTranscript() As TranscribedText

        m_clsMXLogging.UpdateActivityLog(921081, "Enter", Enums.MessageLogTypes.DETAIL, Enums.Severity.Medium)

        Dim wreTextResponse As HttpWebResponse = Nothing
        Dim wreTextRequest As HttpWebRequest
        Dim strDroppedText As String = ""
        Dim ttTranscribedText As New TranscribedText
        Dim blnFinalText As Boolean = False

        Try
            ' Once an account issue is flagged, this returns Nothing rather than an empty result,
            ' and it leaves the lock untouched.
            If m_blnAccountIssueDetected = True Then
                Return Nothing
            End If

            m_clsMXLogging.UpdateActivityLog(921156, "Locking Dictation", Enums.MessageLogTypes.DEBUG_MESSAGE, Enums.Severity.Medium)
            ' The lock is set before any request. It is cleared when neither instance is active,
            ' on a general error, or after a successful or 416 pull unless both instances are
            ' active.
            m_blnRealTimeDictationLocked = True

            ' The preview is pulled before the stable text on purpose. Both requests send the same
            ' X-Range offset, and only the stable pull advances it, so pulling the preview
            ' afterwards would ask for text beyond what was just received.
            ttTranscribedText.strPreliminaryText = RealTimeDictationPullStablePreviewTranscript()

            ' With no active instance, an empty result is returned, which also discards the
            ' preview just fetched.
            If Not m_clsRealTimeDictationInstanceOne.InstanceActive And Not m_clsRealTimeDictationInstanceTwo.InstanceActive Then
                ttTranscribedText.strDroppedText = ""
                ttTranscribedText.strPreliminaryText = ""
                m_blnRealTimeDictationLocked = False
                m_clsMXLogging.UpdateActivityLog(921082, "Neither instance active, returning from function.", Enums.MessageLogTypes.DETAIL, Enums.Severity.Medium)
                m_clsMXLogging.UpdateActivityLog(921083, "Exit", Enums.MessageLogTypes.DETAIL, Enums.Severity.Medium)
                Return ttTranscribedText
            End If

            Dim strURL As String = ""
            ' Only the instance marked main is read. If neither active instance is main, strURL
            ' stays empty and creating the request fails into the general handler.
            If m_clsRealTimeDictationInstanceOne.InstanceActive And m_clsRealTimeDictationInstanceOne.IsMain Then
                strURL = m_clsRealTimeDictationInstanceOne.RealTimeDictationLocation & "/stableText"
                m_clsMXLogging.UpdateActivityLog(921084, "Instance One Text Dictation Location URL: " & m_clsRealTimeDictationInstanceOne.RealTimeDictationLocation, Enums.MessageLogTypes.INFORMATION, Enums.Severity.Medium)
                ' The dictation ID is the part after the last "/", so ".../dictations/abc" gives
                ' "abc".
                ttTranscribedText.strDictationID = m_clsRealTimeDictationInstanceOne.RealTimeDictationLocation.Substring(m_clsRealTimeDictationInstanceOne.RealTimeDictationLocation.LastIndexOf("/") + 1, m_clsRealTimeDictationInstanceOne.RealTimeDictationLocation.Length - m_clsRealTimeDictationInstanceOne.RealTimeDictationLocation.LastIndexOf("/") - 1)
            ElseIf m_clsRealTimeDictationInstanceTwo.InstanceActive And m_clsRealTimeDictationInstanceTwo.IsMain Then
                strURL = m_clsRealTimeDictationInstanceTwo.RealTimeDictationLocation & "/stableText"
                m_clsMXLogging.UpdateActivityLog(921085, "Instance Two Text Dictation Location URL: " & m_clsRealTimeDictationInstanceTwo.RealTimeDictationLocation, Enums.MessageLogTypes.INFORMATION, Enums.Severity.Medium)
                ttTranscribedText.strDictationID = m_clsRealTimeDictationInstanceTwo.RealTimeDictationLocation.Substring(m_clsRealTimeDictationInstanceTwo.RealTimeDictationLocation.LastIndexOf("/") + 1, m_clsRealTimeDictationInstanceTwo.RealTimeDictationLocation.Length - m_clsRealTimeDictationInstanceTwo.RealTimeDictationLocation.LastIndexOf("/") - 1)
            End If

            'setup text request
            wreTextRequest = HttpWebRequest.Create(strURL)
            wreTextRequest.Method = "GET"

            If m_strBearerToken <> "" Then
                ' The bearer form still prefixes the user ID, as in "Bearer user:token". Basic
                ' auth encodes "user:password" as ASCII, so characters outside ASCII are sent as
                ' "?".
                wreTextRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
            Else
                wreTextRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
            End If

            ' Seconds become milliseconds, so 30 becomes 30000.
            wreTextRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
            wreTextRequest.Accept = "text/xml"
            ' This requests only text from the stored offset onward. When nothing new exists past
            ' it, the server answers 416, which is handled below.
            wreTextRequest.Headers.Add("X-Range", "bytes=" & m_lngRealTimeDictationLastTextPosition & "-")

            'get text request
            m_clsMXLogging.UpdateActivityLog(921086, "Executing GET for transcribed text from nVoq", Enums.MessageLogTypes.DETAIL, Enums.Severity.Medium)
            wreTextResponse = wreTextRequest.GetResponse
            m_clsMXLogging.UpdateActivityLog(921087, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(wreTextResponse.StatusCode), Enums.MessageLogTypes.DETAIL, Enums.Severity.Medium)

            If wreTextResponse.StatusCode = HttpStatusCode.OK Then
                Dim srdTextReader As New StreamReader(wreTextResponse.GetResponseStream, System.Text.Encoding.UTF8)
                Dim strText As String = srdTextReader.ReadToEnd
                srdTextReader.Close()
                srdTextReader = Nothing

                m_clsMXLogging.UpdateActivityLog(921088, "DEBUG - Text received from nVoq server:=" & strText, Enums.MessageLogTypes.DEBUG_MESSAGE, Enums.Severity.Medium)

                ' The header must hold a value CBool can convert, such as "True" or "False".
                ' Otherwise this line throws and the general handler below unlocks. Because the
                ' offset has not been advanced yet, the same text is requested again on the next
                ' pull.
                blnFinalText = CBool(wreTextResponse.Headers.Get("X-nvoq-done"))
                ttTranscribedText.blnFinalText = blnFinalText
                ' The offset grows by the character count of the decoded UTF-8 text. For example,
                ' offset 120 plus 35 characters received makes the next request send "bytes=155-".
                m_lngRealTimeDictationLastTextPosition += strText.Length
                strDroppedText = strText
            End If

            ' This runs on both the 200 path and the 416 path, so the done flag reaches the
            ' wrap-up whether or not new text arrived.
            RealTimeDictationCheckForPendingInstanceAndWrapUp(blnFinalText)

            If Not m_blnRealTimeDictationTranscriptionCompleted Then
                ' The lock stays set only while both instances are active at once; otherwise it is
                ' released.
                If m_clsRealTimeDictationInstanceOne.InstanceActive And m_clsRealTimeDictationInstanceTwo.InstanceActive Then
                    m_clsMXLogging.UpdateActivityLog(921157, "Locking Dictation", Enums.MessageLogTypes.DEBUG_MESSAGE, Enums.Severity.Medium)
                    m_blnRealTimeDictationLocked = True
                Else
                    m_clsMXLogging.UpdateActivityLog(921158, "Unlocking Dictation", Enums.MessageLogTypes.DEBUG_MESSAGE, Enums.Severity.Medium)
                    m_blnRealTimeDictationLocked = False
                End If
            End If

            ttTranscribedText.strDroppedText = strDroppedText

            'release resources
            wreTextResponse.Close()
            wreTextResponse = Nothing
            wreTextRequest = Nothing

            m_clsMXLogging.UpdateActivityLog(921089, "Exit from OK", Enums.MessageLogTypes.DETAIL, Enums.Severity.Medium)

        Catch exWeb As WebException
            ' Account rejection is recognised by the exception status and the reply's status
            ' code: a TLS channel failure or a 401. The flag set here makes the network methods in
            ' this file return early from then on.
            If IsAccountIssue(exWeb) Then
                'unauthorized account issue detected
                If exWeb.Response IsNot Nothing Then exWeb.Response.Close()
                m_blnAccountIssueDetected = True
                RaiseEvent UnauthorizedException()
                Return Nothing
            End If
            ' A 416 arrives as a WebException. The done header is read from its response, and the
            ' preview already fetched is returned without stable text.
            If exWeb.Message.Contains("416") Then
                'no new text available
                blnFinalText = CBool(exWeb.Response.Headers.Get("X-nvoq-done"))
                exWeb.Response.Close()
                ttTranscribedText.blnFinalText = blnFinalText
                m_clsMXLogging.UpdateActivityLog(921090, "X-nvoq-done:=" & blnFinalText, Enums.MessageLogTypes.DETAIL, Enums.Severity.Medium)

                RealTimeDictationCheckForPendingInstanceAndWrapUp(blnFinalText)

                If Not m_blnRealTimeDictationTranscriptionCompleted Then
                    If m_clsRealTimeDictationInstanceOne.InstanceActive And m_clsRealTimeDictationInstanceTwo.InstanceActive Then
                        m_clsMXLogging.UpdateActivityLog(921159, "Locking Dictation", Enums.MessageLogTypes.DEBUG_MESSAGE, Enums.Severity.Medium)
                        m_blnRealTimeDictationLocked = True
                    Else
                        m_clsMXLogging.UpdateActivityLog(921160, "Unlocking Dictation", Enums.MessageLogTypes.DEBUG_MESSAGE, Enums.Severity.Medium)
                        m_blnRealTimeDictationLocked = False
                    End If
                End If

                ttTranscribedText.strDroppedText = ""
                m_clsMXLogging.UpdateActivityLog(921091, "Exit from 416", Enums.MessageLogTypes.DETAIL, Enums.Severity.Medium)
                Return ttTranscribedText
            End If
            ' A Throw inside a Catch block is not caught by the sibling Catch below, so other web
            ' errors are unlocked here before they reach the caller.
            If exWeb.Response IsNot Nothing Then exWeb.Response.Close()
            m_blnRealTimeDictationLocked = False
            Throw exWeb
        Catch ex As Exception
            ' Any other error unlocks and returns whatever was filled in so far, which is usually
            ' only the preview.
            m_clsMXLogging.UpdateActivityLog(921161, "Unlocking Dictation", Enums.MessageLogTypes.ERROR_MESSAGE, ex, Enums.Severity.Medium)
            m_blnRealTimeDictationLocked = False
        Finally
            If wreTextResponse IsNot Nothing Then wreTextResponse.Close()
        End Try

        Return ttTranscribedText

    End Function

    ''' <summary>
    ''' Pulls the stable preview text of the active real time dictation.
    ''' </summary>
    ''' <returns>String - Preview text.</returns>
    Private Function RealTimeDictationPullStablePreviewTranscript() As String

        Dim wreTextResponse As HttpWebResponse = Nothing
        Dim wreTextRequest As HttpWebRequest
        Dim strPreviewText As String = ""
        Dim strURL As String = ""

        ' Returns "" once an account issue is flagged.
        If m_blnAccountIssueDetected = True Then
            Return ""
        End If

        Try
            If m_clsRealTimeDictationInstanceOne.InstanceActive And m_clsRealTimeDictationInstanceOne.IsMain Then
                strURL = m_clsRealTimeDictationInstanceOne.RealTimeDictationLocation & "/text"
                m_clsMXLogging.UpdateActivityLog(921103, "Instance One Text Dictation Location URL: " & m_clsRealTimeDictationInstanceOne.RealTimeDictationLocation, Enums.MessageLogTypes.INFORMATION, Enums.Severity.Medium)
            ElseIf m_clsRealTimeDictationInstanceTwo.InstanceActive And m_clsRealTimeDictationInstanceTwo.IsMain Then
                strURL = m_clsRealTimeDictationInstanceTwo.RealTimeDictationLocation & "/text"
                m_clsMXLogging.UpdateActivityLog(921120, "Instance Two Text Dictation Location URL: " & m_clsRealTimeDictationInstanceTwo.RealTimeDictationLocation, Enums.MessageLogTypes.INFORMATION, Enums.Severity.Medium)
            End If

            'setup text request
            wreTextRequest = HttpWebRequest.Create(strURL)
            wreTextRequest.Method = "GET"

            If m_strBearerToken <> "" Then
                wreTextRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
            Else
                wreTextRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
            End If

            wreTextRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
            wreTextRequest.Accept = "text/xml"
            ' This uses the same offset as the stable pull and never advances it, so repeated
            ' calls cover the same pending text until the stable pull moves on.
            wreTextRequest.Headers.Add("X-Range", "bytes=" & m_lngRealTimeDictationLastTextPosition & "-")

            'get text request
            m_clsMXLogging.UpdateActivityLog(921113, "Executing GET for transcribed stable preview text from nVoq", Enums.MessageLogTypes.DETAIL, Enums.Severity.Medium)
            wreTextResponse = wreTextRequest.GetResponse
            m_clsMXLogging.UpdateActivityLog(921114, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(wreTextResponse.StatusCode), Enums.MessageLogTypes.DETAIL, Enums.Severity.Medium)

            If wreTextResponse.StatusCode = HttpStatusCode.OK Then
                Dim srdTextReader As New StreamReader(wreTextResponse.GetResponseStream, System.Text.Encoding.UTF8)
                Dim strText As String = srdTextReader.ReadToEnd
                srdTextReader.Close()
                srdTextReader = Nothing

                m_clsMXLogging.UpdateActivityLog(921115, "DEBUG - Stable preview text received from nVoq server:=" & strText, Enums.MessageLogTypes.DEBUG_MESSAGE, Enums.Severity.Medium)
                strPreviewText = strText
            End If

            'release resources
            wreTextResponse.Close()
            wreTextResponse = Nothing

        Catch exWeb As WebException
            If exWeb.Response IsNot Nothing Then exWeb.Response.Close()
            If IsAccountIssue(exWeb) Then
                'unauthorized account issue detected
                m_blnAccountIssueDetected = True
                RaiseEvent UnauthorizedException()
                Return ""
            End If
        Catch ex As Exception
        Finally
            If wreTextResponse IsNot Nothing Then wreTextResponse.Close()
        End Try

        ' Any failure other than account rejection, a 416 included, ends here with an empty
        ' preview.
        Return strPreviewText

    End Function

#End Region

#Region "Shortcuts and Folders"

    ''' <summary>
    ''' Builds a three-character trigger key from a shortcut name. Returns "" when the name is too
    ''' short, when the key is all digits or starts with two digits, or on any error.
    ''' </summary>
    Public Function AutoGenerateQuickKeys(ByVal v_strShortcutName As String) As String

        Dim strName() As String
        Dim strQuickKeys As String = ""

        Try
            'if less than three characters exclcuding hyphens, dashes and apostrophes then do not process
            If v_strShortcutName.Replace("'", "").Replace("-", "").Replace("_", "").Trim.Replace(" ", "").Length < 3 Then
                Return ""
            End If

            'remove double spaces
            Do While v_strShortcutName.Contains("  ") = True
                v_strShortcutName = v_strShortcutName.Replace("  ", " ")
            Loop

            'remove apostrophes and dashes replace with spaces 
            strName = v_strShortcutName.Replace("'", "").Replace("-", "").Replace("_", "").Trim.Split(" ")

            strQuickKeys = ""
            ' Examples: "Letter" gives "Ler", "Chest x" gives "Chx", "Ab pain" gives "Apa", and
            ' "Normal chest exam" gives "Nce".
            If strName.Count = 1 Then
                'single worded name
                'first two letters and last letter
                strQuickKeys = strName(0).Substring(0, 2) & strName(0).Substring(strName(0).Length - 1, 1)

            ElseIf strName.Count = 2 Then
                'two worded name

                'last word is one character long
                If strName(1).Length = 1 Then
                    'first two letters from first word and first letter from last word
                    strQuickKeys = strName(0).Substring(0, 2) & strName(1).Substring(0, 1)
                Else
                    'first letter from first word and first two letters from last word
                    strQuickKeys = strName(0).Substring(0, 1) & strName(1).Substring(0, 2)
                End If
            Else
                'three or more worded name
                'first letter from first three words
                strQuickKeys = strName(0).Substring(0, 1) & strName(1).Substring(0, 1) & strName(2).Substring(0, 1)
            End If

            'check if quick keys have no letters
            Dim blnHasNoLetters = True
            ' Codes 48 to 57 are the digits 0 to 9. Any other character, letter or not, ends the
            ' check, so only an all-digit key such as "123" is rejected.
            For shtQuickKeyCounter As Short = 0 To strQuickKeys.Length - 1
                If Asc(strQuickKeys.Substring(shtQuickKeyCounter, 1)) >= 48 And Asc(strQuickKeys.Substring(shtQuickKeyCounter, 1)) <= 57 Then
                    'do nothing
                Else
                    blnHasNoLetters = False
                    Exit For
                End If
            Next
            If blnHasNoLetters = True Then
                'keyword only contained digits
                Return ""
            End If

            'check if the first two characters are both number
            Dim blnHasFirstTwoNumbers = True
            ' Only the first two characters are tested. "12lead" gives "12d" and is rejected,
            ' while "1 lead ecg" gives "1le" and is kept.
            For shtQuickKeyCounter As Short = 0 To 1
                If Asc(strQuickKeys.Substring(shtQuickKeyCounter, 1)) >= 48 And Asc(strQuickKeys.Substring(shtQuickKeyCounter, 1)) <= 57 Then
                    'digit
                Else
                    blnHasFirstTwoNumbers = False
                End If
            Next
            If blnHasFirstTwoNumbers = True Then
                'first two characters were digits, dictation developer has requested to remove 
                Return ""
            End If

            'This is valid keyword, return it
            Return strQuickKeys
        Catch ex As Exception
            'error generating quick keys
            m_clsMXLogging.UpdateActivityLog(922384, "Error occurred while auto generating quick keys. " & ex.Message.ToString, Enums.MessageLogTypes.ERROR_MESSAGE, ex, Enums.Severity.Medium)
            ' Any error yields "" rather than a partial key.
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Return the ID from the shortcut's spoken form.
    ''' </summary>
    ''' <param name="v_strSpokenForm">String - Shortcut's spoken form.</param>
    ''' <returns>String - Shortcut ID.</returns>
    Public Function GetShortcutIDFromSpokenForm(ByVal v_strSpokenForm As String) As String

        ' Any error from the lookup is turned into "".
        Try
            'get the shortcut ID from the shortcut's speken form
            GetShortcutIDFromSpokenForm = m_clsShortcutsAndFolders.GetShortcutIDFromSpokenForm(v_strSpokenForm)
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Return a Boolean indicating whether a folder with a specified name exists.
    ''' </summary>
    ''' <param name="v_strName">String - Folder name.</param>
    ''' <returns>Boolean - True if the folder name exists and False if it does not.</returns>
    Public Function ShortcutFolderCheckIfNameExist(ByVal v_strName As String) As Boolean

        'return result
        ShortcutFolderCheckIfNameExist = m_clsShortcutsAndFolders.CheckIfFolderNameExists(v_strName)

    End Function

    ''' <summary>
    ''' Returns a Boolean indicating whether a shortcut with a specified spoken form already exists.
    ''' </summary>
    ''' <param name="v_strSpokenForm">String - Shortcut spoken form.</param>
    ''' <returns>Boolean - True if the shortcut's spoken form exists and false if it does not.</returns>
    Public Function ShortcutCheckIfSpokenFormExist(ByVal v_strSpokenForm As String) As Boolean

        'return result
        ShortcutCheckIfSpokenFormExist = m_clsShortcutsAndFolders.CheckIfShortcutNameExists(v_strSpokenForm)

    End Function

    ''' <summary>
    ''' Returns a Boolean indicating whether a personal shortcut with a specified spoken form already exists.
    ''' </summary>
    ''' <param name="v_strSpokenForm">String - Shortcut spoken form.</param>
    ''' <returns>Boolean - True if the shortcut's spoken form exists and false if it does not.</returns>
    Public Function ShortcutCheckIfPersonalSpokenFormExist(ByVal v_strSpokenForm As String) As Boolean

        'return result
        ShortcutCheckIfPersonalSpokenFormExist = m_clsShortcutsAndFolders.CheckIfPersonalShortcutNameExists(v_strSpokenForm)

    End Function

    ''' <summary>
    ''' Returns a List of clsFolder objects.
    ''' </summary>
    ''' <returns>List(Of clsShortcutAndFolder.clsFolder) - list of folders.</returns>
    Public Function ShortcutFoldersGet() As List(Of clsShortcutsAndFolders.clsFolder)

        Return m_clsShortcutsAndFolders.GetShortcutFolders

    End Function

    ''' <summary>
    ''' Returns a list of clsShorcut objects.
    ''' </summary>
    ''' <returns>List(Of clsShortcuts.clsShorcut) - list of shortcuts.</returns>
    Public Function ShortcutsGet() As List(Of clsShortcutsAndFolders.clsShortcut)

        'return list of shortcuts
        Return m_clsShortcutsAndFolders.GetShortcuts

    End Function

    Public Function GetAccountShortcutClass() As clsShortcutsAndFolders
        Return m_clsShortcutsAndFolders
    End Function

    ''' <summary>
    ''' Returns a clsShortcut object for a specified ID.
    ''' </summary>
    ''' <param name="v_strID">String - Shortcut ID.</param>
    ''' <returns>clsShortcut - clsShortcut object</returns>
    Public Function ShortcutsGetByID(ByVal v_strID As String) As clsShortcutsAndFolders.clsShortcut

        'return the shortcut by the ID
        Return m_clsShortcutsAndFolders.GetShortcutByID(v_strID)

    End Function
    ''' <summary>
    ''' Get the Shortcuts and Folders for a user.
    ''' </summary>
    ''' <returns>Boolean - True for success and False for failure.</returns>
    Public Function LoadShortcutsAndFolders() As Boolean

        'log action
        m_clsMXLogging.UpdateActivityLog(920507, "Enter", Enums.MessageLogTypes.DETAIL, Enums.Severity.Medium)
        ' Admin accounts without dictation go through LoadShortcutsAndFoldersNew; this branch
        ' raises no event itself.
        If m_blnIsAdminWithNoDictation Then
            Return LoadShortcutsAndFoldersNew()
        Else
            'get the shortcuts and folders for the user
            If GetShortcuts() = True And GetFolders() = True Then
                'success
                'false - dictation not disabled - it's not supported for FA Account
                'null - no web exception
                RaiseEvent LoadShortcutsAndFoldersCompleted(True, False, Nothing)
                Return True
            Else
                'failure
                'false - dictation not disabled - it's not supported for FA Account
                'null - no web exception
                RaiseEvent LoadShortcutsAndFoldersCompleted(False, False, Nothing)
                Return False
            End If
        End If


    End Function

    ''' <summary>
    ''' The copy runs before the delete, and the delete runs only when the copy succeeded. The
    ''' returned code is the failed copy's, or else the delete's.
    ''' </summary>
    Public Function ShortcutMoveFromFolderToFolder(ByVal v_strID As String, ByVal v_strFromFolderID As String, ByVal v_strToFolderID As String) As ShortcutAndFolderReturnCode

        m_clsMXLogging.UpdateActivityLog(921864, "Enter", Enums.MessageLogTypes.DETAIL, Enums.Severity.Medium)

        Dim sfrcToFolderResults As ShortcutAndFolderReturnCode = ShortcutCopyToFolder(v_strID, v_strToFolderID)
        If sfrcToFolderResults.blnSuccess Then sfrcToFolderResults = ShortcutDeleteFromFolder(v_strID, v_strFromFolderID)

        m_clsMXLogging.UpdateActivityLog(921865, "Exit", Enums.MessageLogTypes.DETAIL, Enums.Severity.Medium)

        Return sfrcToFolderResults

    End Function

    ''' <summary>
    ''' Copies a shortcut from one folder to another.
    ''' </summary>
    ''' <param name="v_strID">String - Shortcut ID.</param>
    ''' <param name="v_strToFolderID">String - Folder ID.</param>
    ''' <returns>ShortcutAndFolderReturnCode.</returns>
    Public Function ShortcutCopyToFolder(ByVal v_strID As String, ByVal v_strToFolderID As String) As ShortcutAndFolderReturnCode
        'Adds an existing shortcut to a folder.
        'V_strFolderID: string.
        'V_strID: GUID - shortcut ID.
        'If successful, then the class level shortcuts and folder container is refreshed to reflect the change.

        m_clsMXLogging.UpdateActivityLog(921852, "Enter", Enums.MessageLogTypes.DETAIL, Enums.Severity.Medium)

        Dim wreShortcutResponse As HttpWebResponse = Nothing
        Dim wreShortcutRequest As HttpWebRequest
        Dim bytRetryCounter As Byte = 0
        Dim sfrcToFolderResults As New ShortcutAndFolderReturnCode

        ' Returns Nothing rather than a result object when an account issue is flagged.
        If m_blnAccountIssueDetected = True Then
            Return Nothing
        End If

        ' The result is preset to success, so any path that returns without changing it reports
        ' success.
        sfrcToFolderResults.blnSuccess = True
        sfrcToFolderResults.blnWebException = False
        sfrcToFolderResults.exException = Nothing
        sfrcToFolderResults.strID = ""

        ' At most m_bytInternetConnectionRetryAttempts + 1 tries are made: a setting of 3 means 4
        ' tries and 3 waits. The counter only grows while below the limit, so the Byte cannot
        ' overflow.
        Do While bytRetryCounter <= m_bytInternetConnectionRetryAttempts
            Try
                'setup shortcut request
                wreShortcutRequest = HttpWebRequest.Create(m_strServerURL & "/SCVmcServices/rest/folders/" & v_strToFolderID & "/shortcuts")
                wreShortcutRequest.Method = "POST"

                If m_strBearerToken <> "" Then
                    wreShortcutRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    wreShortcutRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If

                wreShortcutRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                wreShortcutRequest.ContentType = "application/json"
                wreShortcutRequest.Accept = "application/json" 'use this for request for a list of IDs

                'setup requests data
                Dim settings As New Newtonsoft.Json.JsonSerializerSettings
                settings.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore

                Dim lstIDs As New List(Of String)
                lstIDs.Add(v_strID)
                Dim strJSONText As String = Newtonsoft.Json.JsonConvert.SerializeObject(lstIDs, settings)

                Dim bytData() As Byte = System.Text.Encoding.UTF8.GetBytes(strJSONText)

                'write stream to web request
                Dim requestStream As Stream = wreShortcutRequest.GetRequestStream
                Try
                    requestStream.Write(bytData, 0, bytData.Length)
                Finally
                    requestStream.Close()
                End Try

                'get shortcut request
                m_clsMXLogging.UpdateActivityLog(921853, "Executing POST for add shortcut to a folder nVoq", Enums.MessageLogTypes.DETAIL, Enums.Severity.Medium)
                wreShortcutResponse = wreShortcutRequest.GetResponse
                m_clsMXLogging.UpdateActivityLog(921854, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(wreShortcutResponse.StatusCode), Enums.MessageLogTypes.DETAIL, Enums.Severity.Medium)

                ' Only status 200 updates the local container, so the in-memory copy changes only
                ' after the server accepted the POST.
                If wreShortcutResponse.StatusCode = HttpStatusCode.OK Then
                    m_clsMXLogging.UpdateActivityLog(921855, "Shortcut added to folder.", Enums.MessageLogTypes.DETAIL, Enums.Severity.Medium)

                    sfrcToFolderResults.blnSuccess = True
                    sfrcToFolderResults.blnWebException = False
                    sfrcToFolderResults.exException = Nothing

                    'update folder container
                    If m_clsShortcutsAndFolders.CopyShortcutToFolder(v_strID, v_strToFolderID) = True Then
                        sfrcToFolderResults.blnSuccess = True
                    Else
                        sfrcToFolderResults.blnSuccess = False
                    End If
                End If

                'release resources
                wreShortcutResponse.Close()
                wreShortcutResponse = Nothing

                m_clsMXLogging.UpdateActivityLog(921856, "Exit", Enums.MessageLogTypes.DETAIL, Enums.Severity.Medium)

                Return sfrcToFolderResults

            Catch exWeb As WebException
                If exWeb.Response IsNot Nothing Then exWeb.Response.Close()
                If IsAccountIssue(exWeb) Then
                    'unauthorized account issue detected
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    sfrcToFolderResults.blnSuccess = False
                    Return sfrcToFolderResults
                End If
                ' A 412 is not retried and is not flagged as a web exception, which lets callers
                ' tell it apart from a connection failure.
                If exWeb.Message.ToString.Contains("(412)") Then
                    sfrcToFolderResults.blnSuccess = False
                    sfrcToFolderResults.blnWebException = False
                    sfrcToFolderResults.exException = Nothing

                    m_clsMXLogging.UpdateActivityLog(921857, "Error occurred while adding shortcut to a folder. " & exWeb.Message.ToString, Enums.MessageLogTypes.ERROR_MESSAGE, exWeb, Enums.Severity.Medium)
                    m_clsMXLogging.UpdateActivityLog(921858, "Exit", Enums.MessageLogTypes.DETAIL, Enums.Severity.Medium)

                    Return sfrcToFolderResults
                ElseIf bytRetryCounter = m_bytInternetConnectionRetryAttempts Then
                    'if last retry then update activity log and return false
                    sfrcToFolderResults.blnSuccess = False
                    sfrcToFolderResults.blnWebException = True
                    sfrcToFolderResults.exException = exWeb

                    m_clsMXLogging.UpdateActivityLog(921859, "Network connection issues. All retries failed. " & exWeb.Message.ToString, Enums.MessageLogTypes.ERROR_MESSAGE, exWeb, Enums.Severity.Medium)
                    m_clsMXLogging.UpdateActivityLog(921860, "Exit", Enums.MessageLogTypes.DETAIL, Enums.Severity.Medium)

                    Return sfrcToFolderResults
                Else
                    'wait x miliseconds then try again
                    bytRetryCounter += 1
                    System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds) 'sleep for a period of time specified in milliseconds

                    'update activity log
                    m_clsMXLogging.UpdateActivityLog(921861, "Network connection issue. Starting retry attempt " & bytRetryCounter & " of " & m_bytInternetConnectionRetryAttempts, Enums.MessageLogTypes.DETAIL, Enums.Severity.Medium)
                End If
            Catch ex As Exception

                sfrcToFolderResults.blnSuccess = False
                sfrcToFolderResults.blnWebException = False
                sfrcToFolderResults.exException = ex

                m_clsMXLogging.UpdateActivityLog(921862, "Error occurred while adding shortcut to a folder. " & ex.Message.ToString, Enums.MessageLogTypes.ERROR_MESSAGE, ex, Enums.Severity.Medium)
                m_clsMXLogging.UpdateActivityLog(921863, "Exit", Enums.MessageLogTypes.DETAIL, Enums.Severity.Medium)

                Return sfrcToFolderResults
            Finally
                'release resources
                If wreShortcutResponse IsNot Nothing Then wreShortcutResponse.Close()
                wreShortcutResponse = Nothing
                wreShortcutRequest = Nothing
            End Try
        Loop

        Return sfrcToFolderResults

    End Function

#End Region

End Class
