' Handles three HTTP exchanges with the dictation server for the wireless microphone: posting an
' audio-done marker for a dictation, reading a stats XML to get a client observer URL, and polling
' for the next event for this client's destination and turning the XML reply into
' WirelessMicrophoneEvent objects on m_queWirelessMicrophoneEventQueue. All three build the same
' Authorization header: Bearer with user ID and token when a token is set, otherwise Basic with
' user ID and password. All three return at once while m_blnAccountIssueDetected is set, and set
' it themselves, raising UnauthorizedException, when IsAccountIssue accepts a WebException. The
' done-marker and event poll retry web failures, sleeping
' m_intInternetConnectionRetryIntervalMilliseconds between tries; the observer URL lookup makes a
' single attempt.
Imports MXLOGGING
Imports RALDEREN
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml

Partial Public Class clsCommunicationInterface

#Region "Wireless Dictation Complete"
    ''' <summary>
    ''' Posts to the dictation location plus "/audio/done" with a form-urlencoded body and returns
    ''' the response text only for 201 Created; any other outcome returns an empty string. With
    ''' m_bytInternetConnectionRetryAttempts = 3 the loop can try four times (counts 0 to 3) before
    ''' the error event is raised.
    ''' </summary>
    Private Function WirelessDictationMarkAudioDone(ByVal v_strDictationLocation As String) As String
        Dim hwrRequest As HttpWebRequest
        Dim hwrResponse As HttpWebResponse = Nothing
        Dim bytRetryCount As Byte
        Dim blnChunkingWasDoneSuccessfully As Boolean
        Dim strDictationMarkDoneStatus As String
        Dim dicHeaders As Dictionary(Of String, String)

        m_clsMXLogging.UpdateActivityLog(921220, "Enter", 4, 4)

        ' Once an account problem has been flagged, no request is sent and the caller gets an
        ' empty string.
        If m_blnAccountIssueDetected = True Then Return ""

        bytRetryCount = 0
        blnChunkingWasDoneSuccessfully = False
        strDictationMarkDoneStatus = ""
        dicHeaders = New Dictionary(Of String, String)

        Do While bytRetryCount <= m_bytInternetConnectionRetryAttempts
            Try
                ' A fresh request is built on every pass, because an HttpWebRequest cannot be sent
                ' a second time after a failed attempt.
                hwrRequest = CType(WebRequest.Create(v_strDictationLocation & "/audio/done"), HttpWebRequest)
                hwrRequest.Method = "POST"

                If m_strBearerToken <> "" Then
                    hwrRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    hwrRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If

                hwrRequest.ContentType = "application/x-www-form-urlencoded"
                ' HttpWebRequest.Timeout is in milliseconds, so the configured seconds are scaled
                ' here.
                hwrRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

                ' Recreated on each attempt because the Finally block sets dicHeaders to Nothing;
                ' reusing the old one would also throw on the duplicate "value" key.
                dicHeaders = New Dictionary(Of String, String)

                dicHeaders.Add("value", True)

                ' The body is whatever m_clsUtility.ToXwwwFromUrlEncoded produces for the single
                ' "value" entry, sent as ASCII bytes.
                Dim byteArray() As Byte = Encoding.ASCII.GetBytes(m_clsUtility.ToXwwwFromUrlEncoded(dicHeaders))

                ' The request stream is closed before GetResponse, which the request needs before
                ' it can be completed; Finally closes it even when Write fails.
                With hwrRequest.GetRequestStream
                    Try
                        .Write(byteArray, 0, byteArray.Length)
                    Finally
                        .Close()
                    End Try
                End With

                m_clsMXLogging.UpdateActivityLog(921221, "Sending Wireless Dictation Complete Event to Server", 2, 4)
                ' GetResponse throws a WebException for error status codes, so only non-error
                ' codes reach the check below.
                hwrResponse = CType(hwrRequest.GetResponse, HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(921222, "Response Received for Complete Event:=" & m_clsUtility.WebResponseStatusCodeToString(hwrResponse.StatusCode), 2, 4)

                ' Only 201 counts as success; a 200 OK, for example, takes the Else branch and
                ' returns an empty string without retrying.
                If hwrResponse.StatusCode = HttpStatusCode.Created Then
                    With New StreamReader(hwrResponse.GetResponseStream, Encoding.UTF8)
                        strDictationMarkDoneStatus = .ReadToEnd()
                        .BaseStream.Flush()
                        .Close()
                    End With

                    m_clsMXLogging.UpdateActivityLog(921223, "Wireless dictation mark audio chunking done status:=" & strDictationMarkDoneStatus, 3, 4)
                Else
                    ' Non-201 success codes end the call without raising an error event.
                    hwrResponse.Close()
                    hwrResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(921224, "Exit", 3, 4)
                    Return ""
                End If

                m_clsMXLogging.UpdateActivityLog(921225, "Exit", 3, 4)

                ' Cleared here so the Finally block has nothing left to close on this path.
                hwrResponse.Close()
                hwrResponse = Nothing

                Return strDictationMarkDoneStatus
            Catch weExc As WebException
                ' The error response is closed first so its connection is released whether the
                ' call returns or retries.
                If weExc.Response IsNot Nothing Then weExc.Response.Close()
                ' Account problems are a TLS channel failure or a 401 reply. Any other failure,
                ' including other status codes, falls through to the retry path.
                If IsAccountIssue(weExc) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()

                    Return ""
                End If

                ' The failure on the final allowed attempt is the only one that raises the error
                ' event; earlier failures just wait and retry.
                If bytRetryCount = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(921226, "Network connection issues. All retries failed. " & weExc.Message.ToString, 1, weExc, 4)
                    RaiseEvent WirelessMicrophoneDictationOnError(False, weExc, False)

                    m_clsMXLogging.UpdateActivityLog(921227, "Exit", 3, 4)
                    Return ""
                End If

                ' The counter is raised before sleeping, so the log line reports the attempt about
                ' to start, e.g. "1 of 3" after the first failure.
                bytRetryCount += 1
                Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                m_clsMXLogging.UpdateActivityLog(921228, "Network connection issue. Starting retry attempt " & bytRetryCount & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
            Catch exError As Exception
                m_clsMXLogging.UpdateActivityLog(921229, "Error occurred while marking wireless dictation audio chunking done. " & exError.Message.ToString, 1, exError, 4)
                RaiseEvent WirelessMicrophoneDictationOnError(False, exError, False)

                m_clsMXLogging.UpdateActivityLog(921230, "Exit", 3, 4)
                Return ""
            Finally
                If hwrResponse IsNot Nothing Then hwrResponse.Close()
                hwrResponse = Nothing
                hwrRequest = Nothing
                dicHeaders = Nothing
            End Try
        Loop

        Return True
    End Function
#End Region

    ''' <summary>
    ''' Sends one GET to the dictation location plus "/stats" and returns the trimmed text of the
    ''' first entry element whose key attribute is "ClientObserverUrl", e.g. an entry holding "  abc
    ''' " yields "abc". Any status other than 200, no matching entry, or any failure returns an
    ''' empty string.
    ''' </summary>
    Private Function WirelessMicrophoneRealTimeDictationClientObserverUrl(ByVal v_strDictationLocation As String) As String
        Dim hwrRequest As HttpWebRequest
        Dim hwrResponse As HttpWebResponse = Nothing

        m_clsMXLogging.UpdateActivityLog(921231, "Enter", 3, 4)

        If m_blnAccountIssueDetected = True Then Return ""

        Dim strClientObserverURL As String
        strClientObserverURL = ""

        Try
            hwrRequest = CType(WebRequest.Create(v_strDictationLocation & "/stats"), HttpWebRequest)
            hwrRequest.Method = "GET"

            If m_strBearerToken <> "" Then
                hwrRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
            Else
                hwrRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
            End If

            hwrRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

            ' The request carries an Accept of "text" and an XML content type even though it has
            ' no body.
            hwrRequest.Accept = "text"
            hwrRequest.ContentType = "application/xml"

            m_clsMXLogging.UpdateActivityLog(921273, "Opening Wireless Dictation on Server", 2, 4)
            hwrResponse = CType(hwrRequest.GetResponse, HttpWebResponse)
            m_clsMXLogging.UpdateActivityLog(921273, "Response Received for Opening Wireless Dictation:=" & m_clsUtility.WebResponseStatusCodeToString(hwrResponse.StatusCode), 2, 4)

            ' A success code other than 200 skips parsing and returns the empty initial value.
            If hwrResponse.StatusCode = HttpStatusCode.OK Then
                Dim srdResponse As New StreamReader(hwrResponse.GetResponseStream, Encoding.UTF8)
                Dim xrsSettings As New XmlReaderSettings
                ' DTDs in the reply are parsed, but with no XmlResolver no external reference is
                ' fetched.
                xrsSettings.DtdProcessing = DtdProcessing.Parse
                xrsSettings.XmlResolver = Nothing
                Dim xrdReader As XmlReader
                xrdReader = XmlReader.Create(srdResponse, xrsSettings)

                ' The reader walks every node; only start elements named "entry" are looked at,
                ' and the key attribute picks the one wanted.
                Do While xrdReader.Read
                    If xrdReader.IsStartElement Then
                        Select Case xrdReader.Name
                            Case "entry"
                                Select Case xrdReader.GetAttribute("key")
                                    'dictation client location
                                    Case "ClientObserverUrl"
                                        ' Read moves from the entry's start tag to its first
                                        ' child, so the value taken is that child's text; an empty
                                        ' or nested entry gives an empty or different value.
                                        If xrdReader.Read Then
                                            strClientObserverURL = xrdReader.Value.Trim

                                            ' Stops at the first match, so any later entry with
                                            ' the same key is ignored.
                                            Exit Do
                                        End If

                                    Case Else
                                End Select
                            Case Else
                        End Select
                    Else
                    End If
                Loop

                ' The reader and stream are closed only on the 200 path, after parsing finishes or
                ' stops early.
                srdResponse.Close()
                srdResponse = Nothing
                xrsSettings = Nothing
                xrdReader.Close()
                xrdReader = Nothing
            End If

            hwrResponse.Close()
            hwrResponse = Nothing

            hwrRequest = Nothing

            m_clsMXLogging.UpdateActivityLog(921232, "Exit", 3, 4)
            Return strClientObserverURL
        Catch weExc As WebException
            ' No retry in this method: a web failure other than an account problem is logged and
            ' returns an empty string.
            If weExc.Response IsNot Nothing Then weExc.Response.Close()
            If IsAccountIssue(weExc) Then
                m_blnAccountIssueDetected = True
                RaiseEvent UnauthorizedException()

                Return ""
            End If

            m_clsMXLogging.UpdateActivityLog(921233, "Error occurred while getting wireless microphone dictation client observer URL. " & weExc.Message.ToString, 1, weExc, 4)
            m_clsMXLogging.UpdateActivityLog(921234, "Exit", 3, 4)

            Return ""
        Catch exError As Exception
            ' There is no Finally block here, so the response is closed in this handler.
            If hwrResponse IsNot Nothing Then hwrResponse.Close()
            m_clsMXLogging.UpdateActivityLog(921235, "Error occurred while getting wireless microphone dictation client observer URL. " & exError.Message.ToString, 1, exError, 4)
            m_clsMXLogging.UpdateActivityLog(921236, "Exit", 3, 4)

            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Polls the server for the next event for m_strWirelessMicrophoneUniqueDestinationID and
    ''' queues what it parses. Returns True when the poll completed (200 parsed, 204 No Content, or
    ''' event dropped as older than login) and False when polling should not go on: disabled
    ''' session, events ignored, another status, account problem, lost registration, retries spent
    ''' or an unexpected error. m_blnWirelessMicrophoneCurrentlyProcessingEvent is set while it runs
    ''' and cleared on the normal, ignored, discarded, error and lost-registration exits.
    ''' </summary>
    Private Function WirelessMicrophoneGetNextEvent() As Boolean
        Dim hwrRequest As HttpWebRequest
        Dim hwrResponse As HttpWebResponse = Nothing
        Dim bytRetryCount As Byte
        Dim strEvent As String
        Dim strEventClass As String
        Dim strReferencedItem As String
        Dim strEventData As String
        Dim lngEventTime As Long

        m_clsMXLogging.UpdateActivityLog(920943, "Enter", 3, 4)

        If m_blnAccountIssueDetected = True Then Return False

        bytRetryCount = 0
        strEvent = ""
        strEventClass = ""
        strReferencedItem = ""
        strEventData = ""
        lngEventTime = 0

        ' Checked before the processing flag is set, so a disabled session leaves that flag as it
        ' was.
        If m_blnWirelessMicrophoneDisabledForCurrentSession = True Then
            m_clsMXLogging.UpdateActivityLog(921266, "Wireless microphone is disabled for this session, exiting event processing.", 2, 4)

            Return False
        End If

        m_blnWirelessMicrophoneCurrentlyProcessingEvent = True

        Do While bytRetryCount <= m_bytInternetConnectionRetryAttempts
            Try
                ' The destination ID in the path ties the poll to this client's registration; the
                ' lost-registration handling below depends on the server recognizing it.
                hwrRequest = CType(WebRequest.Create(m_strServerURL & "/SCDictation/rest/workerN/events/destination/" & m_strWirelessMicrophoneUniqueDestinationID & "/next"), HttpWebRequest)
                hwrRequest.Method = "POST"

                If m_strBearerToken <> "" Then
                    hwrRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    hwrRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If

                hwrRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

                hwrRequest.Accept = "text"
                hwrRequest.ContentType = "text/xml"

                m_clsMXLogging.UpdateActivityLog(920944, "Executing POST for getting next wireless microphone event.", 3, 4)
                hwrResponse = CType(hwrRequest.GetResponse, HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(920945, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(hwrResponse.StatusCode), 3, 4)

                ' Before reading the body, listeners get one chance to tell the poll to ignore
                ' events through the flag passed to the event.
                If hwrResponse.StatusCode = HttpStatusCode.OK Then
                    Dim blnIgnoreMicrophoneEvents As Boolean
                    blnIgnoreMicrophoneEvents = False

                    RaiseEvent WirelessMicrophoneCheckToIgnoreMicrophoneEvents(blnIgnoreMicrophoneEvents)

                    If blnIgnoreMicrophoneEvents = True Then
                        m_blnWirelessMicrophoneCurrentlyProcessingEvent = False
                        ' Clearing the queue drops events already waiting from earlier polls, not
                        ' only this reply.
                        m_queWirelessMicrophoneEventQueue.Clear()
                        hwrResponse.Close()
                        hwrResponse = Nothing

                        Return False
                    End If

                    Dim srdResponse As New StreamReader(hwrResponse.GetResponseStream, Encoding.UTF8)
                    Dim xrsSettings As New XmlReaderSettings
                    xrsSettings.DtdProcessing = DtdProcessing.Parse
                    xrsSettings.XmlResolver = Nothing
                    Dim xrdReader As XmlReader
                    xrdReader = XmlReader.Create(srdResponse, xrsSettings)

                    Dim strObserverKey As String
                    Dim strDestinationId As String
                    Dim strId As String
                    Dim strObserverKeySplit As String

                    m_clsMXLogging.UpdateActivityLog(920946, "Parsing xml for wireless microphone event data.", 3, 4)

                    strId = ""
                    strDestinationId = ""
                    strObserverKey = ""
                    strObserverKeySplit = ""

                    ' Fields are kept across nodes and copied into a new event when a
                    ' referencedItem element, or an eventData element other than "ogg" or "ulaw",
                    ' is reached. Element order therefore matters: a reply with eventData "start"
                    ' before referencedItem queues two events, the first with an empty referenced
                    ' item, and fields that appear after a trigger are not in that event.
                    Do While xrdReader.Read
                        ' In double-event mode each node's value is scanned; the first line
                        ' beginning "tObserverKey=" supplies the text after its first "=", e.g.
                        ' "a=1" then "tObserverKey=abc" on separate lines gives "abc". If no line
                        ' starts that way the earlier value is kept, and errors here are logged
                        ' without stopping the parse.
                        If m_blnUseWirelessMicrophoneWebsocketDoubleEvent = True Then
                            If xrdReader.Value.Contains("tObserverKey=") Then
                                Try
                                    Dim strWirelessMicrophoneObserverKeyArray As String()

                                    strWirelessMicrophoneObserverKeyArray = xrdReader.Value.Split(ControlChars.Lf)

                                    For wireless_microphone_observer_key_row As Short = 0 To strWirelessMicrophoneObserverKeyArray.Count - 1
                                        If strWirelessMicrophoneObserverKeyArray(wireless_microphone_observer_key_row).StartsWith("tObserverKey=") Then
                                            strObserverKeySplit = strWirelessMicrophoneObserverKeyArray(wireless_microphone_observer_key_row)
                                            Exit For
                                        End If
                                    Next

                                    strObserverKeySplit = strObserverKeySplit.Substring((strObserverKeySplit.IndexOf("=") + 1), strObserverKeySplit.Length - (strObserverKeySplit.IndexOf("=") + 1))
                                Catch exError As Exception
                                    m_clsMXLogging.UpdateActivityLog(922476, "Error processing wireless microphone observer key for split event. " & exError.Message.ToString, 1, exError, 4)
                                End Try
                            End If
                        End If

                        If xrdReader.IsStartElement Then
                            Select Case xrdReader.Name
                                Case "event"
                                    ' ReadString returns the element's text and moves the reader
                                    ' past it.
                                    strEvent = xrdReader.ReadString

                                Case "eventClass"
                                    strEventClass = xrdReader.ReadString

                                Case "id"
                                    strId = xrdReader.ReadString
                                Case "queuedTime"
                                    ' The text is converted to Long by implicit conversion;
                                    ' non-numeric text throws and ends the call through the
                                    ' general handler. A queued time at or before
                                    ' m_lngServerTimeAtLogin, e.g. 1000 against a login time of
                                    ' 1000, drops the event and returns True, leaving events
                                    ' already queued from this reply in place.
                                    lngEventTime = xrdReader.ReadString
                                    Dim lngDifference As Long
                                    lngDifference = lngEventTime - m_lngServerTimeAtLogin

                                    If lngDifference <= 0 Then
                                        m_clsMXLogging.UpdateActivityLog(920947, "Wireless microphone event time occurred before login. Discarding event.", 3, 4)
                                        m_blnWirelessMicrophoneCurrentlyProcessingEvent = False
                                        Return True
                                    End If

                                Case "referencedItem"
                                    strReferencedItem = xrdReader.ReadString

                                    Dim aWirelessMicrophoneEvent As New WirelessMicrophoneEvent
                                    aWirelessMicrophoneEvent.strID = strId
                                    aWirelessMicrophoneEvent.strEvent = strEvent
                                    aWirelessMicrophoneEvent.strEventClass = strEventClass
                                    aWirelessMicrophoneEvent.strEventData = strEventData
                                    aWirelessMicrophoneEvent.strReferencedItem = strReferencedItem
                                    aWirelessMicrophoneEvent.strDestinationId = strDestinationId

                                    ' An "observer-key" event in double-event mode takes the key
                                    ' from the "tObserverKey=" line; every other event uses the
                                    ' key from the "tObserverKey-" text node.
                                    If m_blnUseWirelessMicrophoneWebsocketDoubleEvent = True AndAlso strEvent = "observer-key" Then
                                        aWirelessMicrophoneEvent.strObserverKey = strObserverKeySplit
                                    Else
                                        aWirelessMicrophoneEvent.strObserverKey = strObserverKey
                                    End If

                                    m_queWirelessMicrophoneEventQueue.Enqueue(aWirelessMicrophoneEvent)

                                    aWirelessMicrophoneEvent = Nothing
                                Case "eventData"
                                    strEventData = xrdReader.ReadString
                                    'Don't bother processing audio chunk data events
                                    If strEventData = "ogg" Or strEventData = "ulaw" Then
                                        'pass – do nothing
                                    Else
                                        ' Events queued here always use the key from the
                                        ' "tObserverKey-" text node, even in double-event mode.
                                        Dim aWirelessMicrophoneEvent As New WirelessMicrophoneEvent
                                        aWirelessMicrophoneEvent.strID = strId
                                        aWirelessMicrophoneEvent.strEvent = strEvent
                                        aWirelessMicrophoneEvent.strEventClass = strEventClass
                                        aWirelessMicrophoneEvent.strEventData = strEventData
                                        aWirelessMicrophoneEvent.strReferencedItem = strReferencedItem
                                        aWirelessMicrophoneEvent.strDestinationId = strDestinationId
                                        aWirelessMicrophoneEvent.strObserverKey = strObserverKey

                                        m_queWirelessMicrophoneEventQueue.Enqueue(aWirelessMicrophoneEvent)

                                        aWirelessMicrophoneEvent = Nothing
                                    End If

                                Case Else
                            End Select
                        Else
                            ' Text and other non-start nodes carry the state-event payload, which
                            ' is read by string matching instead of XML structure.
                            Dim strXmlValue As String
                            strXmlValue = xrdReader.Value

                            'StateEvent format isn't formatted correctly, so need to work around this when processing it.
                            If strXmlValue.StartsWith("tObserverKey-") Then
                                ' Everything but the prefix becomes the observer key, so
                                ' "tObserverKey-abc" gives "abc" for events queued after this
                                ' node.
                                strObserverKey = strXmlValue
                                strObserverKey = strObserverKey.Replace("tObserverKey-", "")
                            End If

                            If strXmlValue.Contains("recoResult=") Then
                                Try
                                    If strXmlValue.Contains("{") Then
                                        Dim strRecognitionResult As String
                                        Dim strRecognitionResultValue As String
                                        Dim strRecognitionResultReference As String

                                        ' Takes the text from "{" up to, but not including, "}".
                                        ' The value is read from two characters after the first
                                        ' ":" to three before the first ",", and the reference is
                                        ' what follows the last ":". For {"text":"hello","ref":42}
                                        ' that gives "hello" and "42"; any other layout shifts
                                        ' these offsets.
                                        strRecognitionResult = strXmlValue.Substring(strXmlValue.IndexOf("{"), strXmlValue.IndexOf("}") - strXmlValue.IndexOf("{"))
                                        strRecognitionResultValue = strRecognitionResult.Substring(strRecognitionResult.IndexOf(":") + 2, strRecognitionResult.IndexOf(",") - 5 - strRecognitionResult.IndexOf(":") + 2)
                                        strRecognitionResultReference = strRecognitionResult.Substring(strRecognitionResult.LastIndexOf(":") + 1, strRecognitionResult.Length - strRecognitionResult.LastIndexOf(":") - 1)

                                        Dim aWirelessMicrophoneEvent As New WirelessMicrophoneEvent
                                        ' Recognition results are queued with a fixed ID of "0"
                                        ' and no destination ID, whatever was parsed earlier.
                                        aWirelessMicrophoneEvent.strID = "0"
                                        aWirelessMicrophoneEvent.strEvent = "recoResult"
                                        aWirelessMicrophoneEvent.strEventClass = "recoResult"
                                        aWirelessMicrophoneEvent.strEventData = strRecognitionResultValue
                                        aWirelessMicrophoneEvent.strReferencedItem = strRecognitionResultReference
                                        aWirelessMicrophoneEvent.strObserverKey = strObserverKey

                                        m_queWirelessMicrophoneEventQueue.Enqueue(aWirelessMicrophoneEvent)

                                        aWirelessMicrophoneEvent = Nothing
                                    Else
                                        m_clsMXLogging.UpdateActivityLog(921574, "No result value for wireless microphone fast shortcut. ", 2, 4)
                                    End If
                                Catch exError As Exception
                                    ' A result that does not fit the expected layout makes
                                    ' Substring throw; it is logged here and parsing goes on with
                                    ' the next node.
                                    m_clsMXLogging.UpdateActivityLog(921504, "Error processing wireless microphone recognition result. " & exError.Message.ToString, 1, exError, 4)
                                End Try
                            ElseIf strXmlValue.Contains("registeredId") And strXmlValue.Contains("registeredDisplayName") Then
                                Try
                                    Dim strParts As String()

                                    strParts = strXmlValue.Split(ControlChars.Lf)
                                    strDestinationId = strParts(3)
                                    strDestinationId = strDestinationId.Replace("registeredId=", "")
                                Catch exError As Exception
                                    m_clsMXLogging.UpdateActivityLog(921505, "Error processing wireless microphone registered id. " & exError.Message.ToString, 1, exError, 4)
                                End Try
                            End If
                        End If
                    Loop

                    srdResponse.Close()
                    srdResponse = Nothing

                    xrsSettings = Nothing
                    xrdReader.Close()
                    xrdReader = Nothing

                    ' Logged only when an event element was seen, so a 200 with no events writes
                    ' nothing here.
                    If strEvent <> "" Then
                        m_clsMXLogging.UpdateActivityLog(922477, "Wireless Microphone " & strEvent & " event received at " & Now.ToString("HH:mm:ss:fff"), 3, 4)
                    End If
                ElseIf hwrResponse.StatusCode = HttpStatusCode.NoContent Then
                    'pass and continue processing less data
                Else
                    ' Any other non-error status ends polling with False and raises no error
                    ' event.
                    hwrResponse.Close()
                    hwrResponse = Nothing

                    m_blnWirelessMicrophoneCurrentlyProcessingEvent = False
                    m_clsMXLogging.UpdateActivityLog(920955, "Exit", 3, 4)

                    Return False
                End If

                m_clsMXLogging.UpdateActivityLog(920956, "Exit", 3, 4)

                ' The flag is cleared only once the reply has been fully parsed and queued.
                m_blnWirelessMicrophoneCurrentlyProcessingEvent = False

                hwrResponse.Close()
                hwrResponse = Nothing

                Return True
            Catch weExc As WebException
                ' Account problems stop polling at once without reading the error body.
                If IsAccountIssue(weExc) Then
                    If weExc.Response IsNot Nothing Then weExc.Response.Close()
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()

                    Return False
                End If

                Try
                    ' The error body is read to detect a lost registration. When there is no
                    ' response, such as on a timeout, the resulting exception is swallowed and the
                    ' retry logic below runs.
                    hwrResponse = CType(weExc.Response, HttpWebResponse)

                    Dim srdErrorResponse As New StreamReader(hwrResponse.GetResponseStream, Encoding.UTF8)
                    Dim strErrorResponse As String = srdErrorResponse.ReadToEnd
                    hwrResponse.Close()

                    ' Matching is case-insensitive and needs both phrases anywhere in the body.
                    ' Listening is marked off, and after a one-second wait
                    ' LoadWirelessMicrophonesThreaded is called and queued events are dropped
                    ' before the error event is raised. This path does not retry.
                    If strErrorResponse.ToLower.Contains("destination") And strErrorResponse.ToLower.Contains("not found") Then
                        m_blnWirelessMicrophoneListening = False
                        Threading.Thread.Sleep(1000)

                        LoadWirelessMicrophonesThreaded()

                        m_blnWirelessMicrophoneCurrentlyProcessingEvent = False
                        m_queWirelessMicrophoneEventQueue.Clear()

                        m_clsMXLogging.UpdateActivityLog(922497, "Wireless microphone destination registration lost", 1, 4)

                        Dim exWirelessMicrophoneConnectionLost As New Exception("Wireless Microphone Destination Registration Lost")
                        RaiseEvent WirelessMicrophoneDictationOnError(False, exWirelessMicrophoneConnectionLost, False)

                        Return False
                    End If
                Catch exError As Exception
                End Try

                ' Only when the last allowed attempt fails is the error event raised, with True as
                ' its first argument, unlike the done-marker method.
                If bytRetryCount = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(920957, "Network connection issues. All retries failed. " & weExc.Message.ToString, 1, weExc, 4)
                    RaiseEvent WirelessMicrophoneDictationOnError(True, weExc, False)

                    m_clsMXLogging.UpdateActivityLog(920958, "Exit", 3, 4)
                    m_blnWirelessMicrophoneCurrentlyProcessingEvent = False

                    Return False
                End If

                bytRetryCount += 1
                Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                m_clsMXLogging.UpdateActivityLog(920959, "Network connection issue. Starting retry attempt " & bytRetryCount & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
            Catch exError As Exception
                m_clsMXLogging.UpdateActivityLog(920960, "Error occurred while getting next wireless microphone event. " & exError.Message.ToString, 1, exError, 4)
                RaiseEvent WirelessMicrophoneDictationOnError(False, exError, False)

                m_clsMXLogging.UpdateActivityLog(920961, "Exit", 3, 4)
                m_blnWirelessMicrophoneCurrentlyProcessingEvent = False

                Return False
            Finally
                If hwrResponse IsNot Nothing Then hwrResponse.Close()
                hwrResponse = Nothing
                hwrRequest = Nothing
            End Try
        Loop

        Return True
    End Function

End Class
