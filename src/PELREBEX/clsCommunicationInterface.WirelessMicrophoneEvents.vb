Option Strict Off
Option Explicit On
Imports System.Net
Imports System.IO
Imports MXLOGGING
Imports Newtonsoft.Json
Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.Linq
Imports WebSocket4Net
Imports RALDEREN
Partial Public Class clsCommunicationInterface

    'The classes in this project handle all communications with the various services that are needed for the products to function.
    'This is a partial class.

    'Private member variables and objects

    'The following variables are for wireless microphone functionality

    'The following objects and events are used to communicate with the MX main app

    'this function is used to upload text to MX2000. It is used for real time dictation (rest service) and fast shortcuts
    Private Function WirelessMicrophoneUploadText(ByVal v_strTextToUpload As String, ByVal v_strDestinationID As String) As String
        m_clsMXLogging.UpdateActivityLog(921492, "Enter", MXLOGGING.enuLoglinePrefixes.DETL)
        'Do not complete this request if an account issue was detected
        If m_blnAccountIssueDetected Then Return ""
        Dim objHTTPWebResponse As HttpWebResponse = Nothing
        Dim objHTTPWebRequest As HttpWebRequest = Nothing
        Dim objHTTPStreamWriter As Stream
        Dim objJSONData As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim bytConnectionAttempts As Byte = 0
        Dim strLocation As String = ""


        ' The loop runs at most m_bytInternetConnectionRetryAttempts + 1 times, so a setting of 3
        ' allows 4 attempts. It never ends by its own condition, because the last failed attempt
        ' returns from the Catch.
        While Not bytConnectionAttempts > m_bytInternetConnectionRetryAttempts
            Try
                ' A new request is built on every pass because an HttpWebRequest cannot be sent
                ' again after GetRequestStream or GetResponse has been called on it.
                objHTTPWebRequest = CType(WebRequest.Create(m_strServerURL & "/SCDictation/rest/workerN/events/text-upload"), HttpWebRequest)
                objHTTPWebRequest.Method = "POST"
                If m_strBearerToken <> "" Then
                    ' When a bearer token is set it takes priority over the password, and the user
                    ' ID is sent with it as "Bearer user:token".
                    objHTTPWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    objHTTPWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                ' A Short multiplied by an Integer constant gives an Integer, so even the largest
                ' Short (32767) gives 32,767,000 ms without overflow. A setting of 30 gives 30000
                ' ms.
                objHTTPWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND '1000 milliseconds in 1 second
                objHTTPWebRequest.ContentType = "application/x-www-form-urlencoded"
                'construct the json object for the request
                objJSONData = New Dictionary(Of String, String)
                objJSONData.Add("destinationId", v_strDestinationID)
                objJSONData.Add("text", v_strTextToUpload)
                m_clsMXLogging.UpdateActivityLog(921493, "Uploading text for wireless microphone fast shortcuts select and say", MXLOGGING.enuLoglinePrefixes.INFO)

                ' ASCII.GetBytes turns any non-ASCII character left in the encoded body into '?'.
                Dim byteData() As Byte = System.Text.Encoding.ASCII.GetBytes(m_clsUtility.ToXwwwFromUrlEncoded(objJSONData))
                objHTTPStreamWriter = objHTTPWebRequest.GetRequestStream()
                Try
                    objHTTPStreamWriter.Write(byteData, 0, byteData.Length)
                Finally
                    objHTTPStreamWriter.Close()
                End Try
                m_clsMXLogging.UpdateActivityLog(921494, "Executing POST for wireless microphone text upload", MXLOGGING.enuLoglinePrefixes.DETL)

                'get response from HTTP WebRequest
                objHTTPWebResponse = CType(objHTTPWebRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(921495, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objHTTPWebResponse.StatusCode), MXLOGGING.enuLoglinePrefixes.DETL)

                ' Only 201 Created counts as success. Error statuses throw a WebException from
                ' GetResponse, so any other status that reaches here, such as 200, returns an
                ' empty string.
                If objHTTPWebResponse.StatusCode = HttpStatusCode.Created Then
                    'get the location so that we know how to retrieve text from the server
                    strLocation = objHTTPWebResponse.Headers.Get("location")
                    m_clsMXLogging.UpdateActivityLog(921496, "Wireless microphone text upload location:=" & strLocation, MXLOGGING.enuLoglinePrefixes.INFO)
                    'start reading in the response from the server, this contains the json data
                    Dim respStream As StreamReader = New StreamReader(objHTTPWebResponse.GetResponseStream(), System.Text.Encoding.UTF8)
                    Dim strResponse As String = respStream.ReadToEnd()
                    respStream.Close()
                    respStream = Nothing
                Else
                    objHTTPWebResponse.Close()
                    objHTTPWebResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(921497, "Exit", enuLoglinePrefixes.DETL)
                    Return ""
                End If

                m_clsMXLogging.UpdateActivityLog(921498, "Exit", enuLoglinePrefixes.DETL)
                objHTTPWebResponse.Close()
                objHTTPWebResponse = Nothing
                Return strLocation
            Catch ex As WebException
                If Not ex.Response Is Nothing Then ex.Response.Close()
                ' A TLS failure or a 401 is treated as an account problem and is not retried. The
                ' flag set here makes every later upload return at the top of this function.
                If IsAccountIssue(ex) Then
                    m_blnAccountIssueDetected = True
                    'raise unauthorized exception event
                    RaiseEvent UnauthorizedException()
                    Return ""
                End If
                ' Only the last allowed attempt reports the failure, with True marking it as a
                ' network error.
                If bytConnectionAttempts = m_bytInternetConnectionRetryAttempts Then
                    'all attempts have failed, notify the user
                    m_clsMXLogging.UpdateActivityLog(921499, "Network connection issues. All retries failed. " & ex.Message.ToString, MXLOGGING.enuLoglinePrefixes.EROR, ex)
                    'raise an error event to notify of the issue
                    RaiseEvent WirelessMicrophoneDictationOnError(True, ex, False)
                    m_clsMXLogging.UpdateActivityLog(921500, "Exit", enuLoglinePrefixes.DETL)
                    Return ""
                Else
                    bytConnectionAttempts = bytConnectionAttempts + 1
                    ' The sleep blocks the calling thread before each retry.
                    Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(921501, "Network connection issue. Starting retry attempt " & bytConnectionAttempts & " of " & m_bytInternetConnectionRetryAttempts, MXLOGGING.enuLoglinePrefixes.DETL)
                End If
            Catch Ex As Exception
                'an error occurred while attempting to upload the wireless microphone text
                m_clsMXLogging.UpdateActivityLog(921502, "Error occurred while uploading wireless microphone text. " & Ex.Message.ToString, MXLOGGING.enuLoglinePrefixes.EROR, Ex)
                'raise an error event to notify of the issue
                RaiseEvent WirelessMicrophoneDictationOnError(False, Ex, False)
                m_clsMXLogging.UpdateActivityLog(921503, "Exit", enuLoglinePrefixes.DETL)
                Return ""
            Finally
                ' Finally runs on every return and also between retries. That is why objJSONData
                ' is created again inside the loop.
                If Not objHTTPWebResponse Is Nothing Then objHTTPWebResponse.Close() : objHTTPWebResponse = Nothing
                If Not objHTTPWebRequest Is Nothing Then objHTTPWebRequest = Nothing
                If Not objJSONData Is Nothing Then objJSONData = Nothing
            End Try
        End While
        Return ""
    End Function

    Public Sub UpdateWirelessMicrophoneJobTextFastShortcuts(ByVal v_strJobText As String)
        ' All three conditions must hold. m_strRegisteredDestinationID is only set when the event
        ' loop handles a "registered" event, so no upload can happen before that. The returned
        ' location is discarded here.
        If m_strWirelessMicrophoneUniqueDestinationID <> "" And m_blnWirelessMicrophoneListening And m_strRegisteredDestinationID <> "" Then
            'now upload the text for the dictation to the text-upload interface
            WirelessMicrophoneUploadText(v_strJobText, m_strRegisteredDestinationID)
        End If
    End Sub


    ''' <summary>
    ''' Worker loop for the event queue. It runs until m_blnWirelessMicrophoneListening goes False,
    ''' and it clears m_blnProcessingWirelessMicrophoneEventsQueue on both normal and error exit.
    ''' </summary>
    Private Sub ProcessWirelessMicrophoneEventsThreaded()
        Try
            m_clsMXLogging.UpdateActivityLog(921212, "Checking for Wireless Events: ON")
            'continue checking for events while we are listening fro events
            While m_blnWirelessMicrophoneListening
                'first handle any queued events
                While m_queWirelessMicrophoneEventQueue.Count > 0
                    ' The Count check comes first because Dequeue on an empty Queue throws. An
                    ' item that is not a WirelessMicrophoneEvent makes the cast throw, and the
                    ' Catch then ends the whole loop.
                    Dim objWirelessMicrophoneEvent As WirelessMicrophoneEvent = CType(m_queWirelessMicrophoneEventQueue.Dequeue, WirelessMicrophoneEvent)
                    'the first thing to do is parse the event into readable text
                    Dim strEvent As String = "DestinationID:=" & objWirelessMicrophoneEvent.strDestinationId & vbLf & _
                                            "Event:=" & objWirelessMicrophoneEvent.strEvent & vbLf & _
                                            "EventClass:=" & objWirelessMicrophoneEvent.strEventClass & vbLf & _
                                            "EventData:=" & objWirelessMicrophoneEvent.strEventData & vbLf & _
                                            "ID:=" & objWirelessMicrophoneEvent.strID & vbLf & _
                                            "ReferencedItem:=" & objWirelessMicrophoneEvent.strReferencedItem
                    m_clsMXLogging.UpdateActivityLog(922194, "Wireless Microphone Event:=" & strEvent, MXLOGGING.enuLoglinePrefixes.MTHD)

                    ' Ignored events are still dequeued and logged, so they are dropped, not
                    ' deferred.
                    If Not m_blnIgnoreWirelessMicrophoneEvents Then
                        ' Branch order matters. Class and event pairs are tested first, then event
                        ' data alone. Any event not matched earlier and not listed below is
                        ' treated as the spoken form of a fast shortcut.
                        If objWirelessMicrophoneEvent.strEventClass = "registered" And objWirelessMicrophoneEvent.strEvent = "registered" Then
                            'this event is the registered event. The event data contains our new unique destination ID
                            'We need to set the current dictation location with the reference so that our dicate event can being immediately
                            m_strRegisteredDestinationID = objWirelessMicrophoneEvent.strDestinationId
                        ElseIf objWirelessMicrophoneEvent.strEventClass = "sns" And objWirelessMicrophoneEvent.strEvent = "sns" Then
                            'this event is a push notification event. This works for Android. For iOS this is how it sends the recoResult.
                            'The event data does NOT contain our new unique destination ID
                        ElseIf objWirelessMicrophoneEvent.strEventClass = "recoResult" And objWirelessMicrophoneEvent.strEvent = "recoResult" Then
                            'this event is generated when MXN updates MXM, to support backchannel
                            Dim strAlternate As String = ""
                            AdjustmentsForAlternate(objWirelessMicrophoneEvent.strEventData, strAlternate)
                            RaiseEvent ShortcutMatchingMatchReceived(objWirelessMicrophoneEvent.strReferencedItem, objWirelessMicrophoneEvent.strEventData, MatchTypes.COMMAND, strAlternate, False, 2000)
                        ElseIf objWirelessMicrophoneEvent.strEventClass = "shortcut" And objWirelessMicrophoneEvent.strEvent = "audio-complete" Then
                            m_clsMXLogging.UpdateActivityLog(920948, "Wireless Microphone Event Received: Shortcut Audio Complete")
                            'this event means that the MXN server has finished sending the audio file that needs to be matched
                            m_strMatchingServiceAudioURL = objWirelessMicrophoneEvent.strReferencedItem
                            ' CBool throws on text it cannot convert, which would end the event
                            ' loop through the Catch.
                            If Not CBool(GetSetting("fastShortcuts", "False")) Then
                                PerformMatchingRequest(m_strWirelessMicrophoneJobID)
                            End If
                        ElseIf objWirelessMicrophoneEvent.strEventClass = "shortcut" And objWirelessMicrophoneEvent.strEvent = "key-pressed" Then
                            m_clsMXLogging.UpdateActivityLog(920949, "Wireless microphone shortcut key pressed event received.", MXLOGGING.enuLoglinePrefixes.DETL)
                            ' Key event codes raised in this file: 0 on dictation key press, 1
                            ' when a dictation run finishes, 2 on shortcut key press, 3 on
                            ' shortcut key release.
                            RaiseEvent WirelessMicrophoneKeyEvent(WirelessMicrophoneKeyEvents.SHORTCUT_KEY_PRESSED)
                        ElseIf objWirelessMicrophoneEvent.strEventClass = "shortcut" And objWirelessMicrophoneEvent.strEvent = "key-released" Then
                            RaiseEvent WirelessMicrophoneKeyEvent(WirelessMicrophoneKeyEvents.SHORTCUT_KEY_RELEASED)
                            m_clsMXLogging.UpdateActivityLog(920951, "Wireless microphone shortcut key released event received.", MXLOGGING.enuLoglinePrefixes.DETL)
                        ElseIf objWirelessMicrophoneEvent.strEventClass = "dictation" And objWirelessMicrophoneEvent.strEvent = "key-pressed" Then
                            'wait here until we are not currently processing wireless microphone dictations
                            While m_blnWirelessMicrophoneCurrentlyProcessingDictation
                                'system is busy with another dictation, hold off until it is done
                                Thread.Sleep(50)
                            End While
                            'reset the current dictation location
                            m_strWirelessMicrophoneCurrentDictationLocation = ""
                            ' The location was cleared above only after the previous dictation had
                            ' finished. The waits below and in audio-complete therefore block
                            ' until the new dictation supplies its own location or ends without
                            ' one.
                            m_clsMXLogging.UpdateActivityLog(920952, "Wireless microphone dictation key pressed event received.", MXLOGGING.enuLoglinePrefixes.INFO)
                            RaiseEvent WirelessMicrophoneKeyEvent(WirelessMicrophoneKeyEvents.DICTATION_KEY_PRESSED)

                            ' With the double event set, a dictation key press starts nothing
                            ' here. Dictation then starts only from an "observer-key" event.
                            If Not m_blnUseWirelessMicrophoneWebsocketDoubleEvent Then
                                'start the dictation
                                Dim thrDictateExecute As System.Threading.Thread = New Threading.Thread(Sub() WirelessMicrophoneDictationExecute(objWirelessMicrophoneEvent.strReferencedItem, objWirelessMicrophoneEvent.strID, ""))
                                thrDictateExecute.Start()
                                ' The lambda reads objWirelessMicrophoneEvent only when the new
                                ' thread runs. This wait ensures it has been read before the
                                ' variable is set to Nothing further down.
                                While m_strWirelessMicrophoneCurrentDictationLocation = "" AndAlso thrDictateExecute.IsAlive
                                    'wait here until we receive a dictation location (this meeans we have started the dictation and can send the release event)
                                    Thread.Sleep(50)
                                End While
                            End If
                        ElseIf objWirelessMicrophoneEvent.strEventClass = "dictation" And objWirelessMicrophoneEvent.strEvent = "observer-key" Then
                            'start the dictation
                            m_strWirelessMicrophoneCurrentDictationLocation = ""
                            Dim thrDictateExecuteObserver As System.Threading.Thread = New Threading.Thread(Sub() WirelessMicrophoneDictationExecute(objWirelessMicrophoneEvent.strReferencedItem, objWirelessMicrophoneEvent.strID, objWirelessMicrophoneEvent.strEventData))
                            ' An observer key passes the event data as the observer key, which is
                            ' what selects the websocket path in
                            ' WirelessMicrophoneDictationExecute.
                            thrDictateExecuteObserver.Start()
                            ' This wait also keeps the captured event alive until the thread has
                            ' read its fields.
                            While m_strWirelessMicrophoneCurrentDictationLocation = "" AndAlso thrDictateExecuteObserver.IsAlive
                                'wait here until we receive a dictation location (this meeans we have started the dictation and can send the release event)
                                Thread.Sleep(50)
                            End While
                        ElseIf objWirelessMicrophoneEvent.strEventClass = "dictation" And objWirelessMicrophoneEvent.strEvent = "key-released" Then
                            m_clsMXLogging.UpdateActivityLog(920953, "Wireless microphone dictation key released event received.", MXLOGGING.enuLoglinePrefixes.INFO)
                            ' Clearing this flag tells the websocket error handler that the key is
                            ' no longer held.
                            m_blnIsProcessingWirelessMicrophoneDictation = False
                        ElseIf objWirelessMicrophoneEvent.strEventClass = "dictation" And objWirelessMicrophoneEvent.strEvent = "audio-complete" Then
                            m_clsMXLogging.UpdateActivityLog(921274, "Wireless Microphone Event Received: Dictation Audio Complete")
                            'wait here until we have received the dictation location from the dictation
                            'this should only happen if the user activates the release event before the thread 
                            'has had time to start the dictation request and assign the dictation location
                            While m_strWirelessMicrophoneCurrentDictationLocation = "" AndAlso m_blnWirelessMicrophoneCurrentlyProcessingDictation
                                'wait here until we receive a dictation location (this meeans we have started the dictation and can send the release event)
                                Thread.Sleep(50)
                            End While
                            ' On the websocket path the location holds the marker
                            ' "WebsocketDictation" rather than a server location, and that marker
                            ' is what gets passed here. A dictation that failed to start left no
                            ' location, so there is nothing to mark done.
                            If m_strWirelessMicrophoneCurrentDictationLocation <> "" Then WirelessDictationMarkAudioDone(m_strWirelessMicrophoneCurrentDictationLocation)
                        ElseIf objWirelessMicrophoneEvent.strEventData = "ogg" Or objWirelessMicrophoneEvent.strEventData = "ulaw" Then
                            'these are events we do not need to handle
                        ElseIf objWirelessMicrophoneEvent.strEventData = "next-field-action" Then
                            ' From here on only the event data is compared, whatever the event
                            ' class.
                            m_clsMXLogging.UpdateActivityLog(921276, "Wireless Microphone Event Received: Fast Forward Pressed")
                            'this is a wireless microphone FF event. Raise an event for it
                            RaiseEvent WirelessMicrophoneFastforwardButtonPressed()
                        ElseIf objWirelessMicrophoneEvent.strEventData = "previous-field-action" Then
                            m_clsMXLogging.UpdateActivityLog(921277, "Wireless Microphone Event Received: Rewind Pressed")
                            'this is a wireless microphone rewind event. Raise an event for it
                            RaiseEvent WirelessMicrophoneRewindButtonPressed()
                        ElseIf objWirelessMicrophoneEvent.strEventData = "open select and say" Then
                            m_clsMXLogging.UpdateActivityLog(921278, "Wireless Microphone Event Received: Check Pressed")
                            'this is a wireless microphone check event. Raise an event for it
                            RaiseEvent WirelessMicrophoneCheckButtonPressed()
                        Else
                            'perform a fast shortcut
                            m_clsMXLogging.UpdateActivityLog(921280, "Wireless Microphone Event Received: Perform Shortcut: " & objWirelessMicrophoneEvent.strEventData)
                            Dim strContext As String = ""
                            AdjustmentsForAlternate(objWirelessMicrophoneEvent.strEventData, strContext)
                            'Raise an event to notify of a match being found
                            RaiseEvent ShortcutMatchingMatchReceived(100, objWirelessMicrophoneEvent.strEventData, MatchTypes.LITERAL, strContext, True, 0)
                            ' The usage is posted after the match event has been raised, with the
                            ' shortcut ID looked up from the spoken form.
                            Dim strShortcutID As String = m_clsShortcutsAndFolders.GetShortcutIDFromSpokenForm(objWirelessMicrophoneEvent.strEventData)
                            PostShortcutUsage(ShortcutRecognitionType.VOICELESS, "", strShortcutID, strShortcutID, objWirelessMicrophoneEvent.strEventData, "", "", 0)
                        End If
                    Else
                        m_clsMXLogging.UpdateActivityLog(921631, "Wireless Microphone Event Received: Ignored", MXLOGGING.enuLoglinePrefixes.WARN)
                    End If
                    'reset the event back to nothing
                    objWirelessMicrophoneEvent = Nothing
                    ' Together with the 50 ms pause below, this paces event handling, and an empty
                    ' queue is polled about 20 times a second.
                    Thread.Sleep(50)
                End While
                'wait a moment before processing more events
                Thread.Sleep(50)
            End While
            m_blnProcessingWirelessMicrophoneEventsQueue = False
            m_clsMXLogging.UpdateActivityLog(921213, "Checking for Wireless Events: OFF")
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(921215, "Error occurred while processing wireless microphone internal queue thread. " & ex.Message.ToString(), MXLOGGING.enuLoglinePrefixes.EROR, ex)
            'raise an error event to notify of the issue
            RaiseEvent WirelessMicrophoneDictationOnError(False, ex, False)
            m_blnProcessingWirelessMicrophoneEventsQueue = False
            m_clsMXLogging.UpdateActivityLog(921214, "Checking for Wireless Events: OFF")
        End Try
    End Sub

    Private Sub WirelessMicrophoneWebsocketDictationTranscribedTextReceived(ByVal v_strTranscribedText As String, ByVal v_strPreviewText As String, ByVal v_blnFinalText As Boolean, ByVal v_strDictationID As String) Handles m_clsWirelessMicrophoneWebsocketDictation.WirelessMicrophoneWebsocketDictationTranscribedTextReceivedInternal
        Try
            m_clsMXLogging.UpdateActivityLog(922434, "Enter", enuLoglinePrefixes.DETL)
            Dim blnHasManualMask As Boolean = False
            Dim objTranscribedTextObject As TranscribedText
            objTranscribedTextObject.blnFinalText = v_blnFinalText
            objTranscribedTextObject.strPreliminaryText = v_strPreviewText
            objTranscribedTextObject.strDroppedText = v_strTranscribedText
            objTranscribedTextObject.strDictationID = v_strDictationID
            'first SegmentTranscribedText into chunks that are 160 characters in length or less
            m_lstTranscribedTextSegments.Clear()
            SegmentTranscribedTextHTTPDictation(objTranscribedTextObject.strDroppedText)
            ' The counter finds the last segment. Only a manual mask segment in last place carries
            ' the final flag. Earlier ones always go out non-final.
            Dim intNumberOfSegments As Integer = 0
            For Each strTemp As String In m_lstTranscribedTextSegments
                'for each TranscribedText, check if it should be dropped now. This must be done before applying substitutions, because editing substitutions affect spacing, and we need adjacent text to our spaces to not change
                intNumberOfSegments = intNumberOfSegments + 1
                'for each segment, check if it needs to be dropped out based on the preliminary text, or final text
                If strTemp.StartsWith(" {{") Then
                    'this is preliminary manual mask text. Send that first
                    If intNumberOfSegments = m_lstTranscribedTextSegments.Count Then
                        'drop this manual mask text as final text too
                        RaiseEvent RealTimeDictationTranscribedTextReceived(strTemp, "", objTranscribedTextObject.blnFinalText, 0, objTranscribedTextObject.strDictationID, objTranscribedTextObject.blnFinalText, False)
                    Else
                        'send the segment back as preliminary text and make the new text blank, no spacing needed
                        'this must be done before subsitutions are applied because they affect spacing
                        RaiseEvent RealTimeDictationTranscribedTextReceived(strTemp, "", False, 0, objTranscribedTextObject.strDictationID, False, False)
                    End If
                    ' Manual mask segments skip substitutions and the caps handling below.
                    Continue For
                End If
                'apply text substitutions to the transcribed text portion, then drop the text out
                Dim objSubstitutionReturnValues As SubstitutionReturnValues = ApplySubstitutions(strTemp, objTranscribedTextObject.blnFinalText, False, False)
                Dim strTranscribedTextPortion As String = objSubstitutionReturnValues.strText
                ' This handles "all caps on" split across two drops. The text is rewritten as the
                ' whole command, and the already typed "all" is backspaced: 4 characters for "
                ' all", 3 for "all".
                If m_strLastDroppedTextContext.ToLower().EndsWith("all") And strTranscribedTextPortion.Trim().ToLower().StartsWith("caps on") Then
                    ' Count 1 with CompareMethod.Text replaces only the first match, ignoring
                    ' case.
                    strTranscribedTextPortion = Replace(strTranscribedTextPortion, "caps on", "all caps on", 1, 1, CompareMethod.Text)
                    'new backspace logic includes space deletion, adjust the logic to adjust for it
                    If m_strLastDroppedTextContext.ToLower().EndsWith(" all") Then
                        objSubstitutionReturnValues.shtCharactersToBackSpace += 4
                    Else
                        objSubstitutionReturnValues.shtCharactersToBackSpace += 3
                    End If
                End If
                ' The same split after "all caps": 9 characters for " all caps", 8 for "all caps".
                ' The first "on" is the leading one, because trimmed whitespace before it cannot
                ' contain "on".
                If m_strLastDroppedTextContext.ToLower().EndsWith("all caps") And strTranscribedTextPortion.Trim().ToLower().StartsWith("on") AndAlso (strTranscribedTextPortion.Trim().Length = 2 OrElse Not Char.IsLetterOrDigit(strTranscribedTextPortion.Trim().Chars(2))) Then
                    strTranscribedTextPortion = Replace(strTranscribedTextPortion, "on", "all caps on", 1, 1, CompareMethod.Text)
                    If m_strLastDroppedTextContext.ToLower().EndsWith(" all caps") Then
                        objSubstitutionReturnValues.shtCharactersToBackSpace += 9
                    Else
                        objSubstitutionReturnValues.shtCharactersToBackSpace += 8
                    End If
                End If

                ' The final flag goes in both the third and the sixth argument.
                RaiseEvent RealTimeDictationTranscribedTextReceived(strTranscribedTextPortion, "", objTranscribedTextObject.blnFinalText, objSubstitutionReturnValues.shtCharactersToBackSpace, objTranscribedTextObject.strDictationID, objTranscribedTextObject.blnFinalText, False)
                Continue For
            Next
            'check if nothing got returned for a final request, if so still send that
            If m_lstTranscribedTextSegments.Count = 0 And objTranscribedTextObject.blnFinalText Then
                'just send the segment back
                RaiseEvent RealTimeDictationTranscribedTextReceived("", "", objTranscribedTextObject.blnFinalText, 0, objTranscribedTextObject.strDictationID, objTranscribedTextObject.blnFinalText, False)
            End If
            'next line left in for compatibility
            Dim strInitialPrelimText As String = ""
            If objTranscribedTextObject.strPreliminaryText Is Nothing Then
                strInitialPrelimText = ""
            Else
                strInitialPrelimText = objTranscribedTextObject.strPreliminaryText
            End If
            'only drop preliminary text if there is any
            If strInitialPrelimText <> "" Then
                ' Preliminary text is sent last, after all segments, and its sixth argument is
                ' always False, even on a final chunk.
                RaiseEvent RealTimeDictationTranscribedTextReceived("", strInitialPrelimText, objTranscribedTextObject.blnFinalText, 0, objTranscribedTextObject.strDictationID, False, False)
            End If
            If objTranscribedTextObject.blnFinalText Then
                ' Set only after all text for the final chunk has been raised. This releases the
                ' wait in WirelessMicrophoneDictationExecute, so key event 1 follows the last
                ' text.
                m_blnIsWirelessMicrophoneWebsocketFinal = True
            End If
            m_clsMXLogging.UpdateActivityLog(922435, "Exit", enuLoglinePrefixes.DETL)
        Catch Ex As Exception
            'an error occurred while attempting to the websocketdictation text
            m_clsMXLogging.UpdateActivityLog(922436, "Error occurred while processing wireless microphone websocket text. " & Ex.Message.ToString, MXLOGGING.enuLoglinePrefixes.EROR, Ex)
            'raise an error event to notify of the issue
            RaiseEvent WirelessMicrophoneDictationOnError(False, Ex, False)
            m_clsMXLogging.UpdateActivityLog(922437, "Exit", enuLoglinePrefixes.DETL)
        End Try
    End Sub

    Private Sub WirelessMicrophoneWebsocketDictationOnError(ByVal v_blnWebException As Boolean, ByVal v_exException As Exception) Handles m_clsWirelessMicrophoneWebsocketDictation.WirelessMicrophoneWebsocketDictationOnErrorInternal
        'set websocket final to end this process more quickly
        m_blnIsWirelessMicrophoneWebsocketFinal = True
        'There can be a timing issue with IsFinal, delay slightly to increase our window for getting the last dictated text
        System.Threading.Thread.Sleep(600)
        ' The third argument is True only if the dictation started and its key-released event has
        ' not yet been handled.
        RaiseEvent WirelessMicrophoneDictationOnError(v_blnWebException, v_exException, m_blnIsProcessingWirelessMicrophoneDictation)
        m_blnIsProcessingWirelessMicrophoneDictation = False
    End Sub

    Private Sub WirelessMicrophoneWebsocketDictationUnauthorizedException() Handles m_clsWirelessMicrophoneWebsocketDictation.WirelessMicrophoneWebsocketDictationUnauthorizedExceptionInternal
        ' This sets the same account flag as the upload path, so later text uploads stop too.
        m_blnAccountIssueDetected = True
        'raise unauthorized exception event
        RaiseEvent UnauthorizedException()
    End Sub

    ''' <summary>
    ''' Runs on its own thread for each dictation. The queue loop waits until this sets
    ''' m_strWirelessMicrophoneCurrentDictationLocation or ends.
    ''' </summary>
    Private Sub WirelessMicrophoneDictationExecute(ByVal v_strReference As String, ByVal v_strID As String, ByVal v_strObserverKey As String)
        Try
            m_clsMXLogging.UpdateActivityLog(921216, "Enter", MXLOGGING.enuLoglinePrefixes.DETL)
            m_blnIsProcessingWirelessMicrophoneDictation = False
            ' While this is True, the next dictation key press waits in the event loop. It is
            ' cleared on both the normal and the error exit.
            m_blnWirelessMicrophoneCurrentlyProcessingDictation = True
            ' Key-pressed events pass an empty observer key, so they always take the HTTP path,
            ' whatever the websocket setting.
            If m_blnEnableWirelessMicrophoneWebsockets And v_strObserverKey <> "" Then
                m_clsMXLogging.UpdateActivityLog(922438, "Wireless Microphone Dictation Execute For Websockets", MXLOGGING.enuLoglinePrefixes.DETL)
                m_blnIsProcessingWirelessMicrophoneDictation = True
                m_strLastDroppedTextContext = ""
                m_blnIsWirelessMicrophoneWebsocketFinal = False
                ' Assigning a WithEvents field moves the Handles subscriptions from the old
                ' instance to this new one.
                m_clsWirelessMicrophoneWebsocketDictation = New clsWirelessMicrophoneWebsocketDictation(m_clsMXLogging)
                m_clsWirelessMicrophoneWebsocketDictation.StartDictationObserver(v_strObserverKey, m_strUserID, m_strPassword, m_strServerURL, m_strBearerToken, m_strProxyAddress, m_intProxyPort, m_strWirelessMicrophoneJobID)
                ' The location is set only after StartDictationObserver returns. This releases the
                ' queue loop's wait.
                m_strWirelessMicrophoneCurrentDictationLocation = "WebsocketDictation"
                'wait here until the websocket closes to disable the thread
                While m_blnIsWirelessMicrophoneWebsocketFinal = False
                    Thread.Sleep(50)
                End While
            Else
                m_clsMXLogging.UpdateActivityLog(922439, "Wireless Microphone Dictation Execute For HTTP", MXLOGGING.enuLoglinePrefixes.DETL)
                m_blnIsProcessingWirelessMicrophoneDictation = True
                'start the dictation
                m_strWirelessMicrophoneCurrentDictationLocation = StartWirelessDictation(v_strReference, True, v_strID)
                Dim strDictation_ClientObserverURL As String = WirelessMicrophoneRealTimeDictationClientObserverUrl(m_strWirelessMicrophoneCurrentDictationLocation)
                'once we have the current dictation location, we can drop the text
                If m_strWirelessMicrophoneCurrentDictationLocation <> "" Then
                    'we got a dictation location, now we can begin getting text
                    WirelessMicrophoneGetText(m_strWirelessMicrophoneCurrentDictationLocation)
                End If
            End If
            ' Raised on both paths once the dictation ends. It is not raised when an exception
            ' reaches the Catch, which raises an error event instead.
            RaiseEvent WirelessMicrophoneKeyEvent(1)
            m_blnWirelessMicrophoneCurrentlyProcessingDictation = False
            m_clsMXLogging.UpdateActivityLog(921217, "Exit", enuLoglinePrefixes.DETL)
        Catch Ex As Exception
            'an error occurred while processing wireless microphone dictation
            m_clsMXLogging.UpdateActivityLog(921218, "Error occurred while processing wireless microphone dictation. " & Ex.Message.ToString, MXLOGGING.enuLoglinePrefixes.EROR, Ex)
            'raise an error event to notify of the issue
            RaiseEvent WirelessMicrophoneDictationOnError(False, Ex, False)
            m_blnWirelessMicrophoneCurrentlyProcessingDictation = False
            m_clsMXLogging.UpdateActivityLog(921219, "Exit", enuLoglinePrefixes.DETL)
        End Try
    End Sub
End Class
