' Sends recorded shortcut audio to a server-side matching service and turns its XML reply into a
' match event. It also sends vocabulary add, update and remove batches as JSON to the account's
' vocabulary endpoint. PerformMatchingRequest parses the reply, reports usage for literal and
' unmatched results through PostShortcutUsage, and maps an alternate spoken form back to its base
' form with AdjustmentsForAlternate before raising ShortcutMatchingMatchReceived. VocabularyAdd,
' VocabularyModify and VocabularyDelete wrap their input in a one-item or caller-supplied list,
' call PostVocabulary, then either reload the vocabulary or edit the local m_clsVocabularies copy.
' Both network methods use the same retry loop and the shared m_blnAccountIssueDetected flag; once
' an account problem sets it, later calls return at once without contacting the server.
Imports System.Net
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Text.Encoding
Imports System.Xml.XPath

Imports PELREBEX.NMS_XML_FORMAT
Imports PELREBEX.JSONModels.Account
Imports PELREBEX.JSONModels
Imports Newtonsoft.Json
Imports System.Web
Imports System.Threading
Imports PELREBEX.clsCommunicationInterface

Partial Public Class clsCommunicationInterface
#Region "Class Variables"
#End Region


#Region "Class Events"
#End Region

#Region "Manage Shortcut Folders"
    ''' <summary>
    ''' Requests the matching service to process the shortcut audio against the grammar and raises the match result.
    ''' Speech recognition is performed on the server side against shortcut audio and grammar files stored on the server. 
    ''' </summary>
    ''' <param name="v_strExternalID"></param>
    ''' <returns></returns>
    Private Function PerformMatchingRequest(v_strExternalID As String) As Boolean
        m_clsMXLogging.UpdateActivityLog(920643, "Enter", 3, 4)
        ' While the shared account-issue flag is set, no request is sent and no match or error
        ' event is raised; the caller just gets False.
        If (m_blnAccountIssueDetected = True) Then
            Return False
        End If
        Dim tncWebRequest As HttpWebRequest
        Dim tncWebResponse As HttpWebResponse = Nothing
        Dim dictParameters As New Dictionary(Of String, String)
        Dim bytAttempts As Byte = 0
        ' A Byte holds the confidence, so it can only take values from 0 to 255.
        Dim bytConfidence As Byte = 0
        Dim bytMatchType As Byte = 0
        Dim strSpokenForm As String = ""
        Dim blnGrammarMatch As Boolean = False
        Dim strCommandID As String = ""
        Dim strData As String = String.Empty

        ' Runs the retry setting plus one time. With m_bytInternetConnectionRetryAttempts = 2,
        ' attempts 0, 1 and 2 give three requests. Every path in the Try returns except the
        ' WebException retry branch, so the loop only ends through a Return.
        While bytAttempts <= m_bytInternetConnectionRetryAttempts
            Try

                ' The request is rebuilt on every attempt because an HttpWebRequest can be sent
                ' only once.
                tncWebRequest = WebRequest.Create(m_strServerURL & "/matchingwebservice/form")
                tncWebRequest.Method = "POST"

                ' With a token, the header carries the user ID and the token joined by a colon.
                ' Without one, it falls back to Basic auth: the ASCII bytes of "user:password" in
                ' Base64, where ASCII turns any non-ASCII character into '?'.
                If m_strBearerToken <> "" Then
                    tncWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    Dim bytCredentials As Byte() = ASCII.GetBytes(m_strUserID & ":" & m_strPassword)
                    tncWebRequest.Headers.Add("Authorization", "Basic " & System.Convert.ToBase64String(bytCredentials))
                End If

                tncWebRequest.ContentType = "application/x-www-form-urlencoded"
                ' Converts the timeout setting, held in seconds, into the milliseconds
                ' HttpWebRequest.Timeout expects.
                tncWebRequest.Timeout = (m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND)

                ' Rebuilt on each attempt because the Finally block sets dictParameters to
                ' Nothing.
                dictParameters = New Dictionary(Of String, String)
                dictParameters.Add("audio-url", m_strMatchingServiceAudioURL)
                dictParameters.Add("grammar-url", m_strGrammarURLLocation)
                dictParameters.Add("reco-type", "NUANCE")
                ' Asks for only the single best hypothesis. The Integer and Byte values become
                ' strings when added to the String dictionary. The threshold sent here is checked
                ' again locally after parsing.
                dictParameters.Add("n-best", 1)
                dictParameters.Add("confidence-threshold", m_bytShortcutConfidenceThreshold)
                dictParameters.Add("external-id", v_strExternalID)
                ' "en-US" is passed as the default for the recognizerLocale setting.
                Dim recognizerLocal = GetSetting("recognizerLocale", "en-US")
                dictParameters.Add("recognizerLocal", recognizerLocal)
                ' The form-encoded body is sent as ASCII. The Finally block closes the request
                ' stream even if the write throws, so the attempt falls into the catch handlers
                ' below.
                Dim byteData() As Byte = ASCII.GetBytes(m_clsUtility.ToXwwwFromUrlEncoded(dictParameters))
                Dim postStream As Stream = tncWebRequest.GetRequestStream
                Try
                    postStream.Write(byteData, 0, byteData.Length)
                Finally
                    postStream.Close()
                End Try

                Dim sw As New Stopwatch

                m_clsMXLogging.UpdateActivityLog(920644, "Requesting Server to Process Shortcut Audio and Grammar", 2, 4)
                sw.Start()
                ' GetResponse throws a WebException for error statuses such as 4xx and 5xx. The
                ' non-OK branch below therefore only sees statuses that do not throw.
                tncWebResponse = tncWebRequest.GetResponse
                sw.Stop()
                m_clsMXLogging.UpdateActivityLog(920645, "Shortcut Response Received from Server:=" & m_clsUtility.WebResponseStatusCodeToString(tncWebResponse.StatusCode) _
                                                 & ", Processing Time:=" & sw.ElapsedMilliseconds & " milliseconds", 2, 4)
                If tncWebResponse.StatusCode = HttpStatusCode.OK Then
                    ' Kept for PostShortcutUsage. It is Nothing if the header is absent.
                    strCommandID = tncWebResponse.Headers.Get("X-nvoq-command-id")
                    Dim reader As StreamReader = New StreamReader(tncWebResponse.GetResponseStream(), Encoding.UTF8)
                    Dim xmlreadersettings As XmlReaderSettings = New XmlReaderSettings
                    xmlreadersettings.DtdProcessing = DtdProcessing.Parse
                    xmlreadersettings.XmlResolver = Nothing
                    Dim xReader As XmlReader = XmlReader.Create(reader, xmlreadersettings)

                    ' Set when an itg slot is seen. It is cleared at each later start element
                    ' after being tested, so only the very next start element, if it is named
                    ' data, fills strData.
                    Dim blnExpectData As Boolean = False
                    'step through XMl data and extract relevent elements
                    While xReader.Read()
                        ' Only start elements are examined. End elements and text nodes pass
                        ' through the loop untouched.
                        If xReader.IsStartElement Then
                            'First check that this is a grammar match result
                            If xReader.Name = "result" Then
                                ' A result element without a grammar attribute means the grammar
                                ' did not match. Parsing stops, and the confidence and match type
                                ' gathered so far are discarded or reset further down.
                                Dim strGrammarAttr As String = xReader("grammar")
                                If strGrammarAttr IsNot Nothing Then
                                    blnGrammarMatch = "True"
                                Else
                                    blnGrammarMatch = False
                                    Exit While
                                End If
                            End If

                            If blnExpectData Then
                                If xReader.Name = "data" Then
                                    strData = xReader.ReadString()
                                End If

                            End If
                            blnExpectData = False

                            ' The interpretation, input and slot elements are only read after a
                            ' result element with a grammar attribute.
                            If blnGrammarMatch Then
                                'Get Confidence
                                If xReader.Name = "interpretation" Then
                                    Dim strConfidenceAttr As String = xReader("confidence")
                                    If strConfidenceAttr IsNot Nothing Then
                                        ' A numeric attribute such as "72" gives 72. A value above
                                        ' 255 or a non-numeric value throws; the general Exception
                                        ' handler then raises ShortcutMatchingOnError(False) with
                                        ' no retry.
                                        bytConfidence = CByte(strConfidenceAttr)
                                    Else
                                        bytConfidence = 0
                                    End If
                                End If

                                'Get Spoken Form
                                If xReader.Name = "input" Then
                                    ' The input text is the spoken form, and reading it ends the
                                    ' parse. Slot elements that come after input therefore never
                                    ' affect the match type.
                                    strSpokenForm = xReader.ReadString
                                    Exit While
                                End If

                                'get match type (literal or command).
                                If xReader.Name = "slot" Then
                                    Dim strTypeAttr As String = xReader("name")
                                    If strTypeAttr IsNot Nothing Then
                                        ' Precedence across slots: itg sticks once seen, cmd
                                        ' replaces literal, and literal never replaces cmd. Slots
                                        ' SWI_literal then cmd give COMMAND; cmd then SWI_literal
                                        ' give COMMAND; itg then cmd give INSERTTEXTGRAMMAR. A
                                        ' slot without a name resets to NONE unless itg was
                                        ' already seen.
                                        If strTypeAttr = "SWI_literal" And bytMatchType <> MatchTypes.COMMAND Then 'very last command word will be the classifier for the NUACNE grammar.
                                            If bytMatchType <> MatchTypes.INSERTTEXTGRAMMAR Then
                                                bytMatchType = MatchTypes.LITERAL
                                            End If
                                        ElseIf strTypeAttr = "cmd" Then
                                            If bytMatchType <> MatchTypes.INSERTTEXTGRAMMAR Then
                                                bytMatchType = MatchTypes.COMMAND
                                            End If
                                        ElseIf strTypeAttr = "itg" Then
                                            bytMatchType = MatchTypes.INSERTTEXTGRAMMAR
                                            blnExpectData = True
                                        End If
                                    Else
                                        If bytMatchType <> MatchTypes.INSERTTEXTGRAMMAR Then
                                            bytMatchType = MatchTypes.NONE
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End While
                Else
                    ' A non-error status other than OK reports a no-match event with confidence 0
                    ' and returns False, without posting shortcut usage.
                    tncWebResponse.Close()
                    tncWebResponse = Nothing
                    RaiseEvent ShortcutMatchingMatchReceived(0, "<no_match>", MatchTypes.NONE, "", False, m_intLastShortcutAudioLength)
                    m_clsMXLogging.UpdateActivityLog(920646, "Exit", 3, 4)
                    Return False 'No match was found or other codes like grammar unavailable etc
                End If

                tncWebResponse.Close()
                tncWebResponse = Nothing
                ' Only the spoken form is replaced by the no-match marker when confidence is too
                ' low. With a threshold of 60 and a returned 45, the event still carries 45 and
                ' the parsed match type. Without a grammar match, the confidence becomes 0.
                If blnGrammarMatch Then
                    If bytConfidence < m_bytShortcutConfidenceThreshold Then
                        m_clsMXLogging.UpdateActivityLog(920647, "Shortcut confidence threshold not met. Required:=" & m_bytShortcutConfidenceThreshold & "  Returned:=" & bytConfidence, 3, 4)
                        strSpokenForm = "<no_match>"
                    End If
                Else
                    '--- grammar didn't match folder name.No confidence.
                    bytConfidence = 0
                    strSpokenForm = "<no_match>"
                End If
                ' Usage is posted here only for LITERAL and NONE results. A no-match posts "0" for
                ' both shortcut ID arguments.
                If bytMatchType = MatchTypes.LITERAL Or bytMatchType = MatchTypes.NONE Then 'if a local shortcut.
                    If strSpokenForm = "<no_match>" Then
                        PostShortcutUsage(clsCommunicationInterface.ShortcutRecognitionType.SERVER, strCommandID, "0", "0", "", "", "", 0)
                    Else
                        ' The lookup uses the recognized text as returned, before
                        ' AdjustmentsForAlternate maps an alternate to its base form. An unknown
                        ' spoken form is posted with ID "0".
                        Dim strShortcutID As String = m_clsShortcutsAndFolders.GetShortcutIDFromSpokenForm(strSpokenForm)
                        If strShortcutID = "" Then
                            strShortcutID = "0"
                        End If
                        PostShortcutUsage(clsCommunicationInterface.ShortcutRecognitionType.SERVER, strCommandID, strShortcutID, strShortcutID, strSpokenForm, "", "", 0)
                    End If
                End If

                ' The name is built only for the log line. A value outside the four cases logs an
                ' empty type.
                Dim strMatchType As String = ""
                Select Case bytMatchType
                    Case MatchTypes.NONE
                        strMatchType = "NONE"
                    Case MatchTypes.LITERAL
                        strMatchType = "LITERAL"
                    Case MatchTypes.COMMAND
                        strMatchType = "COMMAND"
                    Case MatchTypes.INSERTTEXTGRAMMAR
                        strMatchType = "INSERTTEXTGRAMMAR"
                End Select

                m_clsMXLogging.UpdateActivityLog(920648, "Shortcut spoken form match:=" & strSpokenForm & "  Confidence:=" & bytConfidence & "  Type:=" & strMatchType, 2, 4)

                ' For insert-text-grammar matches the event carries the data element's text
                ' instead of the spoken form. Alternate mapping is applied to whichever text is
                ' sent.
                If bytMatchType = MatchTypes.INSERTTEXTGRAMMAR Then
                    Dim strAlternateSpokenForm As String = ""
                    AdjustmentsForAlternate(strData, strAlternateSpokenForm)
                    RaiseEvent ShortcutMatchingMatchReceived(bytConfidence, strData, bytMatchType, strAlternateSpokenForm, False, m_intLastShortcutAudioLength)
                Else
                    Dim strAlternateSpokenForm As String = ""
                    AdjustmentsForAlternate(strSpokenForm, strAlternateSpokenForm)
                    RaiseEvent ShortcutMatchingMatchReceived(bytConfidence, strSpokenForm, bytMatchType, strAlternateSpokenForm, False, m_intLastShortcutAudioLength)
                End If

                m_clsMXLogging.UpdateActivityLog(920649, "Exit", 3, 4)
                Return True

            Catch exWebError As System.Net.WebException
                ' Closes the error response so its connection is released before a retry.
                If exWebError.Response IsNot Nothing Then exWebError.Response.Close()
                ' Matched on the exception status and HTTP status code. A TLS channel failure or a 401 sets the
                ' account flag and returns at once without retrying, whatever attempt this is.
                If IsAccountIssue(exWebError) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                End If

                ' On the final attempt the error event is raised with True, marking a network
                ' failure. The general handler below passes False.
                If bytAttempts = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(920650, "Network connection issues. All retries failed. " & exWebError.Message.ToString, 1, exWebError, 4)
                    RaiseEvent ShortcutMatchingOnError(True, exWebError)
                    m_clsMXLogging.UpdateActivityLog(920651, "Exit", 3, 4)
                    Return False
                End If

                ' Failures before the last attempt are logged, then the method sleeps for the
                ' retry interval and loops.
                m_clsMXLogging.UpdateActivityLog(920942, "Matching service may be unavailable. Verify grammar URL. Verify no grammar compilation error on admin site for matching dictation job. " & exWebError.Message.ToString, 1, exWebError, 4)

                bytAttempts = bytAttempts + 1
                System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                m_clsMXLogging.UpdateActivityLog(920652, "Network connection issue. Starting retry attempt " & bytAttempts & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)

            Catch ex As Exception
                m_clsMXLogging.UpdateActivityLog(920653, "Error occurred while getting shortcut matching result. " & ex.Message.ToString, 1, ex, 4)
                RaiseEvent ShortcutMatchingOnError(False, ex)
                m_clsMXLogging.UpdateActivityLog(920654, "Exit", 3, 4)
                Return False
            Finally
                ' Runs on every Return path as well. Setting the response to Nothing after each
                ' explicit Close keeps it from being closed twice here.
                If tncWebResponse IsNot Nothing Then
                    tncWebResponse.Close()
                End If
                tncWebResponse = Nothing
                tncWebRequest = Nothing
                dictParameters = Nothing

            End Try
        End While
        Return True
    End Function

    ''' <summary>
    ''' Short cut matching returns the base form of an alternate spoken form.
    ''' Looks for alternate spoken form match against the shortcut that was recognized and returns the base spoken form and recognized alternate spoken form.
    ''' </summary>
    ''' <param name="r_strHypothesis">In out parameter. Initially contains the shortcut base spoken form. When a match against an aternate spoken form that is associated with the recognized shortcut is found the original value passed in is updateed to be the base spoken form.</param>
    ''' <param name="r_strAlternateSpokenForm">When an alternate spoken form match occurs r_strAlternateSpokenForm holds the original value that was recognized by the matching process.</param>
    Private Sub AdjustmentsForAlternate(ByRef r_strHypothesis As String, ByRef r_strAlternateSpokenForm As String)
        'look for a match against the recognized spoken form.
        Dim clsShortcut As clsShortcutsAndFolders.clsShortcut
        ' Scans every shortcut's alternates in order, case-insensitively via ToLower, and the
        ' first match wins. For an alternate "sig block" on the shortcut "signature", the
        ' hypothesis becomes "signature" and the alternate becomes "sig block". If nothing
        ' matches, both ByRef arguments keep their incoming values.
        For Each clsShortcut In m_clsShortcutsAndFolders.GetShortcuts
            For Each clsAlternate In clsShortcut.Alternates
                If clsAlternate.name.ToLower = r_strHypothesis.ToLower Then
                    'Base form
                    r_strHypothesis = clsShortcut.SpokenForm
                    'Alternate form
                    r_strAlternateSpokenForm = clsAlternate.name
                    m_clsMXLogging.UpdateActivityLog(921895, "Alternate spoken form '" & clsAlternate.name & "' recognized for shortcut: " & clsShortcut.SpokenForm, 2, 4)
                    Exit Sub
                End If
            Next
        Next
    End Sub

#End Region

#Region "Manage Vocabulary"
    ''' <summary>
    ''' Loads custom vocabulary from nVoq server. Sets up shortcut and custom grammar (transcribe special grammar) for use. If previous instance of transcribe special 
    ''' grammar is still loaded then that grammar is unloaded before the newly loaded vocabulary is applied to transcribe special grammar.
    ''' </summary>
    ''' <returns></returns>
    Public Function LoadVocabulary() As Boolean
        m_clsMXLogging.UpdateActivityLog(920655, "Enter", 3, 4)
        Try
            ' The thread is started and the method returns True at once. True only means the
            ' thread started, not that the vocabulary loaded.
            Dim thdDownloadUser As New Threading.Thread(AddressOf LoadVocabularyThreaded)
            thdDownloadUser.Start()
            m_clsMXLogging.UpdateActivityLog(920656, "Exit", 3, 4)
            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920657, "Error occurred while starting load vocabulary thread. " & ex.Message.ToString, 1, ex, 4)
            m_clsMXLogging.UpdateActivityLog(920658, "Exit", 3, 4)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Add one or more vocabulary items to the account's vocabulary. Updates the local copy of nVQ server vocabulary and also reloads transcribe special grammar.
    ''' </summary>
    ''' <param name="v_strWrittenForm"></param>
    ''' <param name="v_strSoundsLike"></param>
    ''' <param name="v_lstVocabulary"></param>
    ''' <returns></returns>
    Public Function VocabularyAdd(v_strWrittenForm As String, v_strSoundsLike As String, Optional v_lstVocabulary As List(Of clsVocabularyJSON) = Nothing) As VocabularyReturnCode

        ' If an empty list is passed, nothing is posted and the result carries resultInternal's
        ' initial values.
        Dim resultInternal As New VocabularyReturnInternal

        Dim result As New VocabularyReturnCode

        ' The written and sounds-like arguments are used only when no list is given. A non-empty
        ' list is posted instead and those arguments are ignored.
        If v_lstVocabulary Is Nothing Then
            Dim newVocab As New clsVocabularyJSON
            newVocab.written = v_strWrittenForm
            newVocab.soundsLike = v_strSoundsLike

            Dim vocabularies As New List(Of clsVocabularyJSON)
            vocabularies.Add(newVocab)

            resultInternal = PostVocabulary(vocabularies, New List(Of clsVocabularyJSON), New List(Of String))
        Else
            If v_lstVocabulary.Count > 0 Then
                resultInternal = PostVocabulary(v_lstVocabulary, New List(Of clsVocabularyJSON), New List(Of String))
            End If
        End If

        result.blnSuccess = resultInternal.blnSuccess
        result.blnWebException = resultInternal.blnWebException
        result.exException = resultInternal.exException

        ' Reloads the vocabulary synchronously on the caller's thread, whether or not the post
        ' succeeded. Unlike modify and delete, the add path does not edit the local copy item by
        ' item.
        LoadVocabularyThreaded()
        Return result
    End Function

    ''' <summary>
    ''' Modify an existing vocabulary item or items.
    ''' </summary>
    ''' <param name="v_strID"></param>
    ''' <param name="v_strWrittenForm"></param>
    ''' <param name="v_strSoundsLike"></param>
    ''' <param name="v_lstVocabulary"></param>
    ''' <returns></returns>
    Public Function VocabularyModify(v_strID As String, v_strWrittenForm As String, v_strSoundsLike As String, Optional v_lstVocabulary As List(Of clsVocabularyJSON) = Nothing) As VocabularyReturnCode
        Dim resultInternal As New VocabularyReturnInternal

        Dim result As New VocabularyReturnCode

        If v_lstVocabulary Is Nothing Then

            Dim modifiedVocab As New clsVocabularyJSON
            ' The ID identifies the existing item on the server and in the local copy.
            modifiedVocab.id = v_strID
            modifiedVocab.written = v_strWrittenForm
            modifiedVocab.soundsLike = v_strSoundsLike

            Dim vocabularies As New List(Of clsVocabularyJSON)
            vocabularies.Add(modifiedVocab)

            ' Only the update list is filled. The add and remove lists are sent empty.
            resultInternal = PostVocabulary(New List(Of clsVocabularyJSON), vocabularies, New List(Of String))
            ' The local copy is updated whether or not the server post succeeded; either failure
            ' makes blnSuccess False.
            If m_clsVocabularies.ModifyVocabulary(v_strID, v_strWrittenForm, v_strSoundsLike) AndAlso resultInternal.blnSuccess Then
                resultInternal.blnSuccess = True
            Else
                resultInternal.blnSuccess = False
            End If
        Else
            ' An empty list posts nothing and changes nothing locally.
            If v_lstVocabulary.Count > 0 Then
                resultInternal = PostVocabulary(New List(Of clsVocabularyJSON), v_lstVocabulary, New List(Of String))

                ' The server's result stands, and any failed local update makes the returned
                ' blnSuccess False.
                For Each vocabulary In v_lstVocabulary
                    ' Each item is updated locally by its own ID, even when the server post
                    ' failed.
                    If Not m_clsVocabularies.ModifyVocabulary(vocabulary.id, vocabulary.written, vocabulary.soundsLike) Then
                        resultInternal.blnSuccess = False
                    End If
                Next
            End If
        End If
        result.blnSuccess = resultInternal.blnSuccess
        result.blnWebException = resultInternal.blnWebException
        result.exException = resultInternal.exException

        Return result
    End Function

    ''' <summary>
    ''' delete a custom vocabulary item from nVoq server and local "copy" of vocabulary.
    ''' </summary>
    ''' <param name="v_strID"></param>
    ''' <param name="v_lstVocabularyID"></param>
    ''' <returns></returns>
    Public Function VocabularyDelete(v_strID As String, Optional v_lstVocabularyID As List(Of String) = Nothing) As VocabularyReturnCode
        Dim resultInternal As New VocabularyReturnInternal

        Dim result As New VocabularyReturnCode

        If v_lstVocabularyID Is Nothing Then
            Dim vocabularies As New List(Of String)
            ' The remove list carries item IDs rather than vocabulary objects.
            vocabularies.Add(v_strID)

            resultInternal = PostVocabulary(New List(Of clsVocabularyJSON), New List(Of clsVocabularyJSON), vocabularies)
            ' The local copy is deleted whether or not the server post succeeded; either failure
            ' makes blnSuccess False.
            If m_clsVocabularies.DeleteVocabulary(v_strID) AndAlso resultInternal.blnSuccess Then
                resultInternal.blnSuccess = True
            Else
                resultInternal.blnSuccess = False
            End If
        Else
            If v_lstVocabularyID.Count > 0 Then
                resultInternal = PostVocabulary(New List(Of clsVocabularyJSON), New List(Of clsVocabularyJSON), v_lstVocabularyID)

                ' The server's result stands, and any failed local deletion makes the returned
                ' blnSuccess False.
                For Each vocabularyID In v_lstVocabularyID
                    ' Each ID is removed locally whether or not the server accepted the batch.
                    If Not m_clsVocabularies.DeleteVocabulary(vocabularyID) Then
                        resultInternal.blnSuccess = False
                    End If
                Next
            End If
        End If
        result.blnSuccess = resultInternal.blnSuccess
        result.blnWebException = resultInternal.blnWebException
        result.exException = resultInternal.exException

        Return result
    End Function

    ''' <summary>
    ''' Send vocabulary related instruction to nVoq server. Note that local vocabulary copy is not updated here or a new copy of transcribe special grammar loaded.
    ''' </summary>
    ''' <param name="v_lstVocabularyAdd"></param>
    ''' <param name="v_lstVocabularyUpdate"></param>
    ''' <param name="v_lstVocabularyRemove"></param>
    ''' <returns></returns>
    Private Function PostVocabulary(v_lstVocabularyAdd As List(Of clsVocabularyJSON),
                                    v_lstVocabularyUpdate As List(Of clsVocabularyJSON),
                                    v_lstVocabularyRemove As List(Of String)) As VocabularyReturnInternal

        m_clsMXLogging.UpdateActivityLog(920694, "Enter", 3, 4)
        ' Returns Nothing, not a result object, while the account-issue flag is set.
        If (m_blnAccountIssueDetected = True) Then
            Return Nothing
        End If
        Dim tncWebRequest As HttpWebRequest
        Dim tncWebResponse As HttpWebResponse = Nothing
        Dim bytAttempts As Byte = 0
        ' Starts as a success. Each failure path below overrides the fields before returning.
        Dim returnResult As New VocabularyReturnInternal
        returnResult.blnSuccess = True
        returnResult.blnWebException = False
        returnResult.exException = Nothing
        returnResult.strNoteID = ""

        While bytAttempts <= m_bytInternetConnectionRetryAttempts
            Try
                ' The user ID is escaped for the URL path, so "a b" becomes "a%20b".
                tncWebRequest = WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & Uri.EscapeDataString(m_strUserID) & "/vocabulary")
                tncWebRequest.Method = "POST"

                If m_strBearerToken <> "" Then
                    tncWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    Dim bytCredentials As Byte() = ASCII.GetBytes(m_strUserID & ":" & m_strPassword)
                    tncWebRequest.Headers.Add("Authorization", "Basic " & System.Convert.ToBase64String(bytCredentials))
                End If

                tncWebRequest.Timeout = (m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND)
                tncWebRequest.ContentType = "application/json"
                tncWebRequest.Accept = "application/json"


                Dim settings As New JsonSerializerSettings
                ' Properties left as Nothing are left out of the JSON, so an add item without an
                ' id sends no id field.
                settings.NullValueHandling = NullValueHandling.Ignore

                ' The Add calls below rely on the add, update and remove lists already existing on
                ' this object. All three lists go out in one payload.
                Dim modifyVocabulary As New clsVocabularyModifyJSON

                For Each vocabulary In v_lstVocabularyAdd
                    modifyVocabulary.add.Add(vocabulary)
                Next

                For Each vocabulary In v_lstVocabularyUpdate
                    modifyVocabulary.update.Add(vocabulary)
                Next

                For Each vocabulary In v_lstVocabularyRemove
                    modifyVocabulary.remove.Add(vocabulary)
                Next

                Dim myContent As String = JsonConvert.SerializeObject(modifyVocabulary, settings)
                ' The JSON body is encoded as UTF-8, unlike the ASCII form body of the matching
                ' request.
                Dim myContentBytes = Encoding.UTF8.GetBytes(myContent)
                Dim outputStream As Stream = tncWebRequest.GetRequestStream()
                Try
                    outputStream.Write(myContentBytes, 0, myContentBytes.Length)
                Finally
                    outputStream.Close()
                End Try

                m_clsMXLogging.UpdateActivityLog(920695, "Executing POST for vocabulary add/modify/delete to nVoq", 3, 4)


                tncWebResponse = tncWebRequest.GetResponse
                m_clsMXLogging.UpdateActivityLog(920696, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(tncWebResponse.StatusCode), 3, 4)
                ' The OK response body is kept as it is in strNoteID. A non-error status other
                ' than OK leaves the initial success values in place.
                If tncWebResponse.StatusCode = HttpStatusCode.OK Then
                    Dim tncReader As New StreamReader(tncWebResponse.GetResponseStream, System.Text.Encoding.UTF8)
                    returnResult.strNoteID = tncReader.ReadToEnd
                    tncReader.Close()
                    tncReader = Nothing
                    m_clsMXLogging.UpdateActivityLog(920697, "Vocabulary saved.", 3, 4)
                    returnResult.blnSuccess = True
                    returnResult.blnWebException = False
                    returnResult.exException = Nothing
                End If

                tncWebResponse.Close()
                tncWebResponse = Nothing

                m_clsMXLogging.UpdateActivityLog(920698, "Exit", 3, 4)
                Return returnResult

            Catch exWebError As System.Net.WebException
                ' Closes the error response so the connection is released before any retry or
                ' return.
                If exWebError.Response IsNot Nothing Then exWebError.Response.Close()

                ' Returns without a retry and with the result marked as failed.
                If IsAccountIssue(exWebError) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    returnResult.blnSuccess = False
                    Return returnResult
                End If

                'event code to make 412 non-web error.
                If exWebError.Message.ToString.Contains("(412)") Then
                    returnResult.blnSuccess = False
                    returnResult.blnWebException = False
                    returnResult.exException = Nothing
                    m_clsMXLogging.UpdateActivityLog(920699, "Error occurred while saving vocabulary. Possible duplicate spoken/written form. " & exWebError.Message.ToString, 1, exWebError, 4)
                    m_clsMXLogging.UpdateActivityLog(920700, "Exit", 3, 4)
                    Return returnResult
                End If

                ' Only the final failed attempt marks a web exception and attaches the exception
                ' to the result.
                If bytAttempts = m_bytInternetConnectionRetryAttempts Then
                    'This was our last attempt.
                    returnResult.blnSuccess = False
                    returnResult.blnWebException = True
                    returnResult.exException = exWebError
                    m_clsMXLogging.UpdateActivityLog(920701, "Network connection issues. All retries failed. " & exWebError.Message.ToString, 1, exWebError, 4)
                    m_clsMXLogging.UpdateActivityLog(920702, "Exit", 3, 4)
                    Return returnResult
                End If

                ' Failures before the last attempt sleep for the retry interval and then build a
                ' new request.
                bytAttempts = bytAttempts + 1
                System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                m_clsMXLogging.UpdateActivityLog(920703, "Network connection issue. Starting retry attempt " & bytAttempts & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)

            Catch ex As Exception
                returnResult.blnSuccess = False
                returnResult.blnWebException = False
                returnResult.exException = ex
                m_clsMXLogging.UpdateActivityLog(920704, "Error occurred while saving vocabulary. " & ex.Message.ToString, 1, ex, 4)
                m_clsMXLogging.UpdateActivityLog(920705, "Exit", 3, 4)
                Return returnResult
            Finally
                ' Runs on every Return as well. A response already closed above was set to
                ' Nothing, so it is skipped here.
                If tncWebResponse IsNot Nothing Then tncWebResponse.Close()
                tncWebResponse = Nothing
                tncWebRequest = Nothing

            End Try
        End While
        Return returnResult
    End Function


#End Region

End Class
