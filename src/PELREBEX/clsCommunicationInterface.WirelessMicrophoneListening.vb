' Adds the wireless microphone side of the communication interface: version checks read from the
' settings dictionary, REST calls against the server's event endpoints, and a background loop that
' polls for events. The four REST methods share one pattern. Each returns at once while
' m_blnAccountIssueDetected is set, and otherwise sends one request per try, retrying only on a
' WebException that is not an account issue, for up to m_bytInternetConnectionRetryAttempts + 1
' tries. WirelessMicrophoneStartListeningForEvents stores the destination ID and sets the
' listening flag, then starts the listener thread. That thread starts the queue processor if it is
' not running and calls WirelessMicrophoneGetNextEvent on each poll until
' WirelessMicrophoneStopListeningForEvents clears the flag.
Option Explicit On
Imports MXLOGGING
Imports System.Text
Imports Newtonsoft.Json
Imports System.IO
Imports System.Net
Imports System.Xml
Imports System.Threading
Imports System.Security.Cryptography
Imports WebSocket4Net

Partial Public Class clsCommunicationInterface

    ''' <summary>
    ''' Checks the wireless microphone application version to see if it supports websocket double event.
    ''' </summary>
    ''' <returns>bln</returns>
    ''' <remarks></remarks>
    Private Function DoesWirelessMicrophoneSupportWebsocketDoubleEvent() As Boolean

        Dim strVersion As String
        Dim shtFirstIndex As Short
        Dim dblVersion As Double

        Try

            m_clsMXLogging.UpdateActivityLog(922469, "Enter", 2, 4)

            ' A missing key skips this block and ends in the False return below. An empty value is
            ' also False here, unlike DoesWirelessMicrophoneSupportWebsockets, which returns True
            ' for both cases.
            If m_dicSettings.ContainsKey("wMic version") = True Then

                If m_dicSettings.Item("wMic version") = "" Then

                    m_clsMXLogging.UpdateActivityLog(922470, "Exit - Not used application yet (case 1), check=false", 2, 4)
                    Return False
                Else

                    Try

                        ' Keeps the text up to the second dot so it parses as major.minor. For
                        ' "18.1.5" the first dot is at 2 and the second at 4, giving "18.1", which
                        ' is 18.1 and passes. "17.9.2" gives 17.9, which fails. A value with fewer
                        ' than two dots makes IndexOf return -1, so Substring throws and the inner
                        ' Catch returns True.
                        strVersion = m_dicSettings.Item("wMic version")
                        shtFirstIndex = strVersion.IndexOf(".")
                        strVersion = strVersion.Substring(0, strVersion.IndexOf(".", shtFirstIndex + 1))
                        dblVersion = CDbl(strVersion)

                        ' The compare is made on a Double, so the minor part counts as a decimal
                        ' fraction of the major version.
                        If dblVersion >= 18.1 Then

                            m_clsMXLogging.UpdateActivityLog(922471, "Exit - Application version supports websockets, check=true", 2, 4)
                            Return True
                        Else

                            m_clsMXLogging.UpdateActivityLog(922472, "Exit - Application version does not support websocket double event, check=false", 2, 4)
                            Return False
                        End If

                    Catch excError As Exception

                        'can't parse application version so set value to true so always get double event function called so application stays safe.
                        m_clsMXLogging.UpdateActivityLog(922473, "Exit", 2, 4)
                        ' An unparseable version answers True, so the caller takes the
                        ' double-event path rather than skipping it.
                        Return True
                    End Try
                End If
            End If

            'case 2 - no variable in dictionary - which will be a very old message update file on wireless microphone, and it is not used yet.
            m_clsMXLogging.UpdateActivityLog(922474, "Exit - Not used application yet (case 2), check=false", 2, 4)
            ' Only reached when the "wMic version" key is absent; a present value returns from
            ' inside the block above.
            Return False
        Catch excError As Exception

            m_clsMXLogging.UpdateActivityLog(922475, "Error occurred while checking wireless microphone application version to see if it supports websocket double event, check=defaulted to false as failsafe", 1, excError, 4)
            ' Any failure outside the inner parse, such as a settings lookup error, also returns
            ' True.
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Checks the wireless microphone application version to see if it supports websockets.
    ''' </summary>
    ''' <returns>bln</returns>
    ''' <remarks></remarks>
    Private Function DoesWirelessMicrophoneSupportWebsockets() As Boolean

        Dim strVersion As String
        Dim intVersion As Integer

        Try

            m_clsMXLogging.UpdateActivityLog(922460, "Enter", 2, 4)

            If m_dicSettings.ContainsKey("wMic version") = True Then

                ' An empty version is treated as supported in this check, the reverse of the
                ' double-event check above.
                If m_dicSettings.Item("wMic version") = "" Then

                    m_clsMXLogging.UpdateActivityLog(922461, "Exit - Not used application yet (case 1), check=true", 2, 4)
                    Return True
                Else

                    Try

                        strVersion = m_dicSettings.Item("wMic version")
                        ' Only the text before the first dot is used as the major version.
                        ' "17.5.0" gives "17", which is 17, so the result is False. "18" with no
                        ' dot makes IndexOf return -1, so Substring throws and the Catch returns
                        ' True.
                        strVersion = strVersion.Substring(0, strVersion.IndexOf("."))
                        intVersion = CInt(strVersion)

                        If intVersion >= 18 Then

                            m_clsMXLogging.UpdateActivityLog(922462, "Exit - Application version supports websockets, check=true", 2, 4)
                            Return True
                        Else

                            m_clsMXLogging.UpdateActivityLog(922463, "Exit - Application version does not support websockets, check=false", 2, 4)
                            Return False
                        End If

                    Catch excError As Exception

                        'can't parse application version so set value to true so application stays safe.
                        m_clsMXLogging.UpdateActivityLog(922464, "Exit", 2, 4)
                        Return True
                    End Try
                End If
            End If

            'case 2 - no variable in dictionary - which will be a very old message update file on wireless microphone, and it is not used yet.
            m_clsMXLogging.UpdateActivityLog(922465, "Exit - Not used application yet (case 2), check=true", 2, 4)
            ' A missing key is treated as supported, so only a parsed major version below 18 ever
            ' yields False.
            Return True
        Catch excError As Exception

            m_clsMXLogging.UpdateActivityLog(922466, "Error occurred while checking wireless microphone application version to see if it supports websockets, check=defaulted to true as failsafe", 1, excError, 4)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Deregister Destination
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function WirelessMicrophoneDeregisterDestination(ByVal v_strWirelessMicrophoneUniqueDestinationID As String) As Boolean

        m_clsMXLogging.UpdateActivityLog(920876, "Enter", 3, 4)

        ' Once an account issue has been flagged, the method fails without sending a request and
        ' without an Exit log entry.
        If m_blnAccountIssueDetected = True Then
            Return False
        End If

        Dim webrqRequest As HttpWebRequest
        Dim webrsResponse As HttpWebResponse = Nothing

        ' The counter starts at 0 and the loop runs while it is <= the limit. With a limit of 3,
        ' the tries are at counts 0, 1, 2 and 3, which is four requests, and the fourth
        ' WebException returns False.
        Dim bytRetryCount As Byte
        bytRetryCount = 0
        Do While bytRetryCount <= m_bytInternetConnectionRetryAttempts

            Try

                ' The destination ID is appended to the registration path as given, with no
                ' encoding.
                webrqRequest = WebRequest.Create(m_strServerURL & "/SCDictation/rest/workerN/events/registration/" & v_strWirelessMicrophoneUniqueDestinationID)
                webrqRequest.Method = "DELETE"

                ' A bearer token, when present, is sent as "Bearer userID:token". Without one,
                ' Basic authentication is built from the user ID and password. The other three
                ' REST methods always use Basic.
                If m_strBearerToken <> "" Then

                    webrqRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else

                    webrqRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If

                ' The seconds setting is turned into the milliseconds that HttpWebRequest.Timeout
                ' expects.
                webrqRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

                m_clsMXLogging.UpdateActivityLog(920877, "Executing DELETE for wireless microphone destination", 3, 4)

                ' HttpWebRequest.GetResponse throws a WebException for error statuses, so only
                ' non-error codes reach the status test below.
                webrsResponse = webrqRequest.GetResponse

                m_clsMXLogging.UpdateActivityLog(920878, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(webrsResponse.StatusCode), 3, 4)

                If webrsResponse.StatusCode = HttpStatusCode.OK Then

                    ' The response body is read to the end and discarded; only the status code
                    ' decides the result.
                    Dim srReader As New StreamReader(webrsResponse.GetResponseStream, Encoding.UTF8)
                    Dim strResponse As String = srReader.ReadToEnd()

                    srReader.Close()
                    srReader = Nothing

                    ' The local wireless microphone entry is removed only after the server
                    ' confirmed the DELETE. If that removal fails, the whole call reports False
                    ' even though the server side is already gone.
                    If m_clsWirelessMicrophones.DeleteWirelessMicrophone(v_strWirelessMicrophoneUniqueDestinationID) = False Then

                        webrsResponse.Close()
                        webrsResponse = Nothing

                        m_clsMXLogging.UpdateActivityLog(920879, "Exit", 3, 4)
                        Return False
                    End If
                Else

                    ' A non-error status other than 200, such as 204, is treated as a failure and
                    ' is not retried.
                    webrsResponse.Close()
                    webrsResponse = Nothing

                    m_clsMXLogging.UpdateActivityLog(920880, "Exit", 3, 4)
                    Return False
                End If

                m_clsMXLogging.UpdateActivityLog(920881, "Exit", 3, 4)

                ' The response is closed and set to Nothing before returning, so the Finally
                ' block, which still runs, finds nothing left to close.
                webrsResponse.Close()
                webrsResponse = Nothing

                Return True
            Catch excWebError As WebException
                If excWebError.Response IsNot Nothing Then excWebError.Response.Close()

                ' Only a secure channel failure or a 401 response counts as an account issue. Setting the flag
                ' makes every later call to these methods return at once, without a request, so
                ' the event is not raised again while the flag stays set. Any other WebException
                ' is retried.
                If IsAccountIssue(excWebError) Then

                    m_blnAccountIssueDetected = True

                    RaiseEvent UnauthorizedException()

                    Return False
                End If

                ' On the last allowed try, the failure is logged at level 1 and the method gives
                ' up instead of sleeping again.
                If bytRetryCount = m_bytInternetConnectionRetryAttempts Then

                    m_clsMXLogging.UpdateActivityLog(920882, "Network connection issues. All retries failed. " & excWebError.Message.ToString, 1, excWebError, 4)
                    m_clsMXLogging.UpdateActivityLog(920883, "Exit", 3, 4)

                    Return False
                End If

                bytRetryCount += 1

                ' The fixed pause between tries blocks the calling thread for
                ' m_intInternetConnectionRetryIntervalMilliseconds.
                Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                m_clsMXLogging.UpdateActivityLog(920884, "Network connection issue. Starting retry attempt " & bytRetryCount & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
            Catch excError As Exception

                ' Errors that are not WebExceptions are not retried; the method logs them and
                ' returns False on the first occurrence.
                m_clsMXLogging.UpdateActivityLog(920885, "Error occurred while deregisterning wireless microphone destination. " & excError.Message.ToString, 1, excError, 4)
                m_clsMXLogging.UpdateActivityLog(920886, "Exit", 3, 4)

                Return False
            Finally

                ' The Finally block runs on every path, including each retry pass, so a response
                ' left open by an exception is closed before the next request.
                If webrsResponse IsNot Nothing Then webrsResponse.Close()
                webrsResponse = Nothing
                webrqRequest = Nothing
            End Try
        Loop

        Return True
    End Function

    ''' <summary>
    ''' View All Pending Events
    ''' </summary>
    ''' <returns>List of pending events</returns>
    ''' <remarks></remarks>
    Public Function WirelessMicrophoneViewAllPendingEvents(ByVal v_strWirelessMicrophoneUniqueDestinationID As String) As List(Of WirelessMicrophonePendingEvents)

        m_clsMXLogging.UpdateActivityLog(920887, "Enter", 3, 4)

        If m_blnAccountIssueDetected = True Then
            ' An empty list is returned when an account issue is flagged, which a caller cannot
            ' tell apart from a destination with no events.
            Return New List(Of WirelessMicrophonePendingEvents)
        End If

        Dim webrqRequest As HttpWebRequest
        Dim webrsResponse As HttpWebResponse = Nothing

        Dim bytRetryCount As Byte
        bytRetryCount = 0
        ' These values live outside the parse loop and are never reset. A field that is missing
        ' from one event therefore keeps the value from the event before it.
        Dim strEvent As String = ""
        Dim strEventClass As String = ""
        Dim strReferencedItem As String = ""
        Dim strEventID As String = ""
        Dim strEventData As String = ""

        Dim listEvents As New List(Of WirelessMicrophonePendingEvents)
        Do While bytRetryCount <= m_bytInternetConnectionRetryAttempts

            Try

                webrqRequest = WebRequest.Create(m_strServerURL & "/SCDictation/rest/workerN/events/destination/" & v_strWirelessMicrophoneUniqueDestinationID)
                webrqRequest.Method = "GET"

                ' This request uses Basic authentication only, even when a bearer token is held.
                webrqRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))

                webrqRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                ' The parser below expects XML, so the request asks for it explicitly.
                webrqRequest.Accept = "application/xml"

                m_clsMXLogging.UpdateActivityLog(920888, "Executing GET for wireless microphone view pending events", 3, 4)

                webrsResponse = webrqRequest.GetResponse

                m_clsMXLogging.UpdateActivityLog(920889, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(webrsResponse.StatusCode), 3, 4)

                If webrsResponse.StatusCode = HttpStatusCode.OK Then

                    Dim srReader As New StreamReader(webrsResponse.GetResponseStream, Encoding.UTF8)
                    Dim objsetting As XmlReaderSettings = New XmlReaderSettings()

                    ' DTDs are parsed, but with XmlResolver set to Nothing no external entity or
                    ' DTD is fetched.
                    objsetting.DtdProcessing = DtdProcessing.Parse
                    objsetting.XmlResolver = Nothing

                    Dim xrReader As XmlReader = XmlReader.Create(srReader, objsetting)
                    ' The reader walks the whole document once. Each start element whose name
                    ' matches a case has its text taken with ReadString, and all other elements
                    ' are passed over.
                    While xrReader.Read

                        If xrReader.IsStartElement() Then

                            ' The event, id and eventClass values are only held here; no entry is
                            ' added until a referencedItem or eventData element follows them.
                            If xrReader.Name = "event" Then

                                strEvent = xrReader.ReadString()
                            ElseIf xrReader.Name = "id" Then

                                strEventID = xrReader.ReadString()
                            ElseIf xrReader.Name = "eventClass" Then

                                strEventClass = xrReader.ReadString()
                            ElseIf xrReader.Name = "referencedItem" Then

                                ' Each referencedItem element adds one entry built from the latest
                                ' event, id and eventClass values. For example, event "X", id "5",
                                ' eventClass "C" and referencedItem "R" give the entry (5, C, X,
                                ' R).
                                strReferencedItem = xrReader.ReadString()
                                Dim clsPendingEvent As WirelessMicrophonePendingEvents
                                clsPendingEvent = New WirelessMicrophonePendingEvents With {
                                    .strID = strEventID,
                                    .strEventClass = strEventClass,
                                    .strEvent = strEvent,
                                    .strReferencedItem = strReferencedItem
                                }
                                listEvents.Add(clsPendingEvent)
                            ElseIf xrReader.Name = "eventData" Then

                                ' An eventData value other than "ogg" or "ulaw" adds a second
                                ' entry with the same id, holding the eventData text as its
                                ' referenced item. "ogg" and "ulaw" add nothing.
                                strEventData = xrReader.ReadString()
                                If strEventData <> "ogg" And strEventData <> "ulaw" Then

                                    Dim clsPendingEvent As WirelessMicrophonePendingEvents
                                    clsPendingEvent = New WirelessMicrophonePendingEvents With {
                                        .strID = strEventID,
                                        .strEventClass = strEventClass,
                                        .strEvent = strEvent,
                                        .strReferencedItem = strEventData
                                    }
                                    listEvents.Add(clsPendingEvent)
                                End If
                            End If
                        End If
                    End While

                    ' Parsing is finished at this point; the readers and response are closed
                    ' before the Exit log and the return of the filled list.
                    srReader.Close()
                    srReader = Nothing

                    objsetting = Nothing

                    xrReader.Close()
                    xrReader = Nothing

                    webrsResponse.Close()
                    webrsResponse = Nothing

                ElseIf webrsResponse.StatusCode = HttpStatusCode.NoContent Then

                    ' A 204 response returns the empty list at once, without the Exit log entry.
                    webrsResponse.Close()
                    webrsResponse = Nothing

                    Return listEvents
                Else

                    webrsResponse.Close()
                    webrsResponse = Nothing

                    m_clsMXLogging.UpdateActivityLog(920890, "Exit", 3, 4)
                    ' Any other non-error status also returns the list, which is still empty at
                    ' this point.
                    Return listEvents
                End If

                m_clsMXLogging.UpdateActivityLog(920891, "Exit", 3, 4)

                webrsResponse.Close()
                webrsResponse = Nothing

                Return listEvents
            Catch excWebError As WebException
                If excWebError.Response IsNot Nothing Then excWebError.Response.Close()

                If IsAccountIssue(excWebError) Then

                    m_blnAccountIssueDetected = True

                    RaiseEvent UnauthorizedException()

                    ' Events parsed before the WebException stay in the list returned here and on
                    ' the give-up path below.
                    Return listEvents
                End If

                If bytRetryCount = m_bytInternetConnectionRetryAttempts Then

                    m_clsMXLogging.UpdateActivityLog(920892, "Network connection issues. All retries failed. " & excWebError.Message.ToString, 1, excWebError, 4)
                    m_clsMXLogging.UpdateActivityLog(920893, "Exit", 3, 4)

                    Return listEvents
                End If

                bytRetryCount += 1

                Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                m_clsMXLogging.UpdateActivityLog(920894, "Network connection issue. Starting retry attempt " & bytRetryCount & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
            Catch excError As Exception

                ' An XML or stream error part way through parsing lands here, so the events read
                ' up to that point are returned rather than an empty list.
                m_clsMXLogging.UpdateActivityLog(920895, "Error occurred while getting wireless microphone pending events. " & excError.Message.ToString, 1, excError, 4)
                m_clsMXLogging.UpdateActivityLog(920896, "Exit", 3, 4)

                Return listEvents
            Finally

                If webrsResponse IsNot Nothing Then webrsResponse.Close()
                webrsResponse = Nothing
                webrqRequest = Nothing
            End Try
        Loop

        Return listEvents
    End Function

    ''' <summary>
    ''' Delete All Pending Events
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function WirelessMicrophoneDeleteAllPendingEvents(ByVal v_strWirelessMicrophoneUniqueDestinationID As String) As Boolean

        m_clsMXLogging.UpdateActivityLog(920897, "Enter", 3, 4)

        If m_blnAccountIssueDetected = True Then
            Return False
        End If

        Dim webrqRequest As HttpWebRequest
        Dim webrsResponse As HttpWebResponse = Nothing

        Dim bytRetryCount As Byte
        bytRetryCount = 0
        Do While bytRetryCount <= m_bytInternetConnectionRetryAttempts

            Try

                ' This uses the same destination path as the pending-events GET, with DELETE, so
                ' it clears every pending event for that destination in one call.
                webrqRequest = WebRequest.Create(m_strServerURL & "/SCDictation/rest/workerN/events/destination/" & v_strWirelessMicrophoneUniqueDestinationID)
                webrqRequest.Method = "DELETE"

                webrqRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))

                webrqRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

                m_clsMXLogging.UpdateActivityLog(920898, "Executing DELETE for all wireless microphone events for destination", 3, 4)

                webrsResponse = webrqRequest.GetResponse

                m_clsMXLogging.UpdateActivityLog(920899, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(webrsResponse.StatusCode), 3, 4)

                ' As in deregistration, the body is read and ignored; a 200 status alone means
                ' success.
                If webrsResponse.StatusCode = HttpStatusCode.OK Then

                    Dim srReader As New StreamReader(webrsResponse.GetResponseStream, Encoding.UTF8)
                    Dim strResponse As String = srReader.ReadToEnd()

                    srReader.Close()
                    srReader = Nothing

                Else

                    webrsResponse.Close()
                    webrsResponse = Nothing

                    m_clsMXLogging.UpdateActivityLog(920900, "Exit", 3, 4)
                    ' Any other non-error status counts as failure and is not retried.
                    Return False
                End If

                m_clsMXLogging.UpdateActivityLog(920901, "Exit", 3, 4)

                webrsResponse.Close()
                webrsResponse = Nothing

                Return True
            Catch excWebError As WebException
                If excWebError.Response IsNot Nothing Then excWebError.Response.Close()

                If IsAccountIssue(excWebError) Then

                    m_blnAccountIssueDetected = True

                    RaiseEvent UnauthorizedException()

                    Return False
                End If

                ' The retry, sleep and account-issue handling matches
                ' WirelessMicrophoneDeregisterDestination.
                If bytRetryCount = m_bytInternetConnectionRetryAttempts Then

                    m_clsMXLogging.UpdateActivityLog(920902, "Network connection issues. All retries failed. " & excWebError.Message.ToString, 1, excWebError, 4)
                    m_clsMXLogging.UpdateActivityLog(920903, "Exit", 3, 4)

                    Return False
                End If

                bytRetryCount += 1

                Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                m_clsMXLogging.UpdateActivityLog(920904, "Network connection issue. Starting retry attempt " & bytRetryCount & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
            Catch excError As Exception

                ' Non-web errors end the call with False on the first occurrence.
                m_clsMXLogging.UpdateActivityLog(920905, "Error occurred while deleting all pending wireless microphone events for destination. " & excError.Message.ToString, 1, excError, 4)
                m_clsMXLogging.UpdateActivityLog(920906, "Exit", 3, 4)

                Return False
            Finally

                If webrsResponse IsNot Nothing Then webrsResponse.Close()
                webrsResponse = Nothing
                webrqRequest = Nothing
            End Try
        Loop

        Return True
    End Function

    ''' <summary>
    ''' Deleting Specific Pending Event
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function WirelessMicrophoneDeleteSpecificEvent(ByVal v_strEventID As String) As Boolean

        m_clsMXLogging.UpdateActivityLog(920907, "Enter", 3, 4)

        If m_blnAccountIssueDetected = True Then
            Return False
        End If

        Dim webrqRequest As HttpWebRequest
        Dim webrsResponse As HttpWebResponse = Nothing

        Dim bytRetryCount As Byte
        bytRetryCount = 0
        Do While bytRetryCount <= m_bytInternetConnectionRetryAttempts

            Try

                ' The path takes a single event ID, such as the strID of an entry from
                ' WirelessMicrophoneViewAllPendingEvents, and not a destination ID.
                webrqRequest = WebRequest.Create(m_strServerURL & "/SCDictation/rest/workerN/events/" & v_strEventID)
                webrqRequest.Method = "DELETE"

                webrqRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))

                webrqRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

                m_clsMXLogging.UpdateActivityLog(920915, "Executing DELETE for specific wireless microphone event", 3, 4)

                webrsResponse = webrqRequest.GetResponse

                m_clsMXLogging.UpdateActivityLog(920916, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(webrsResponse.StatusCode), 3, 4)

                ' Success depends only on a 200 status; the body is drained and dropped.
                If webrsResponse.StatusCode = HttpStatusCode.OK Then

                    Dim srReader As New StreamReader(webrsResponse.GetResponseStream, Encoding.UTF8)
                    Dim strResponse As String = srReader.ReadToEnd()

                    srReader.Close()
                    srReader = Nothing

                Else

                    webrsResponse.Close()
                    webrsResponse = Nothing

                    m_clsMXLogging.UpdateActivityLog(920908, "Exit", 3, 4)
                    Return False
                End If

                m_clsMXLogging.UpdateActivityLog(920909, "Exit", 3, 4)

                webrsResponse.Close()
                webrsResponse = Nothing

                Return True
            Catch excWebError As WebException
                If excWebError.Response IsNot Nothing Then excWebError.Response.Close()

                If IsAccountIssue(excWebError) Then

                    m_blnAccountIssueDetected = True

                    RaiseEvent UnauthorizedException()

                    Return False
                End If

                ' The last try ends the call with False after logging that all retries failed.
                If bytRetryCount = m_bytInternetConnectionRetryAttempts Then

                    m_clsMXLogging.UpdateActivityLog(920910, "Network connection issues. All retries failed. " & excWebError.Message.ToString, 1, excWebError, 4)
                    m_clsMXLogging.UpdateActivityLog(920911, "Exit", 3, 4)

                    Return False
                End If

                bytRetryCount += 1

                Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                m_clsMXLogging.UpdateActivityLog(920912, "Network connection issue. Starting retry attempt " & bytRetryCount & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
            Catch excError As Exception

                m_clsMXLogging.UpdateActivityLog(920913, "Error occurred while deleting specific wireless microphone event. " & excError.Message.ToString, 1, excError, 4)
                m_clsMXLogging.UpdateActivityLog(920914, "Exit", 3, 4)

                Return False
            Finally

                If webrsResponse IsNot Nothing Then webrsResponse.Close()
                webrsResponse = Nothing
                webrqRequest = Nothing
            End Try
        Loop

        Return True
    End Function

    Public Function WirelessMicrophoneStartListeningForEvents(ByVal v_strWirelessMicrophoneUniqueDestinationID As String) As Boolean

        Try

            m_clsMXLogging.UpdateActivityLog(920917, "Enter", 3, 4)

            ' A second start while listening returns True and leaves the stored destination ID
            ' unchanged, so a different ID passed here is ignored.
            If m_blnWirelessMicrophoneListening = True Then

                Return True
            End If

            ' The ID is stored before the thread starts, so the listener and the event methods it
            ' calls see it from their first pass.
            m_strWirelessMicrophoneUniqueDestinationID = v_strWirelessMicrophoneUniqueDestinationID

            ' The listening flag is set here, before the thread starts, so a second start sees it
            ' at once and a stop made right after this call is not undone by the thread.
            m_blnWirelessMicrophoneListening = True

            ' A Thread created this way is a foreground thread, so it keeps the process alive
            ' until its loop ends after a stop.
            Dim skpThread As New Threading.Thread(AddressOf WirelessMicrophoneListenForEventsThreaded)
            skpThread.Start()

            m_clsMXLogging.UpdateActivityLog(920918, "Exit", 3, 4)

            Return True
        Catch excError As Exception

            ' Clearing the flag when the thread could not be started lets a later start call try
            ' again.
            m_blnWirelessMicrophoneListening = False
            m_clsMXLogging.UpdateActivityLog(920919, "Error occurred while starting wireless microphone listening thread. " & excError.Message.ToString, 1, excError, 4)
            m_clsMXLogging.UpdateActivityLog(920920, "Exit", 3, 4)

            Return False
        End Try
    End Function

    Public Function WirelessMicrophoneStopListeningForEvents() As Boolean

        Try

            m_clsMXLogging.UpdateActivityLog(920921, "Enter", 3, 4)

            ' Only the flag is cleared. The method does not wait for the listener, which notices
            ' the change after its current sleep and can still make one more
            ' WirelessMicrophoneGetNextEvent call. The queue processing thread is not stopped
            ' here.
            m_blnWirelessMicrophoneListening = False

            m_clsMXLogging.UpdateActivityLog(920922, "Exit", 3, 4)

            Return True
        Catch excError As Exception

            m_clsMXLogging.UpdateActivityLog(920923, "Error occurred while stopping wireless microphone listening thread. " & excError.Message.ToString, 1, excError, 4)
            m_clsMXLogging.UpdateActivityLog(920924, "Exit", 3, 4)

            Return False
        End Try

    End Function

    Private Sub WirelessMicrophoneListenForEventsThreaded()

        Try

            m_clsMXLogging.UpdateActivityLog(920925, "Enter", 3, 4)

            ' The listening flag is set by WirelessMicrophoneStartListeningForEvents before this
            ' thread starts, so a stop request made before this point is kept.

            'start up process queue thread
            If m_blnProcessingWirelessMicrophoneEventsQueue = False Then

                ' The queue is emptied only when no processor is running, so leftover events from
                ' an earlier session are dropped before a new processor starts.
                m_queWirelessMicrophoneEventQueue.Clear()

                Dim skpThread As New Threading.Thread(AddressOf ProcessWirelessMicrophoneEventsThreaded)
                skpThread.Start()
            End If

            Do While m_blnWirelessMicrophoneListening = True

                ' The sleep comes before each poll, so the first poll happens one full interval
                ' after listening starts.
                Thread.Sleep(m_intWirelessMicrophoneEventPollingMilliseconds)

                ' Polling is skipped while an event is being handled, so at most one event is
                ' fetched at a time by this loop.
                If m_blnWirelessMicrophoneCurrentlyProcessingEvent = False Then

                    'get the next event in line
                    WirelessMicrophoneGetNextEvent()
                End If
            Loop

            m_clsMXLogging.UpdateActivityLog(920926, "Exit", 3, 4)
        Catch excError As Exception

            ' The logger is checked for Nothing because this catch can run on the listener thread
            ' after the logger is gone.
            If m_clsMXLogging Is Nothing = False Then m_clsMXLogging.UpdateActivityLog(920927, "Error occurred while processing wireless microphone listen for events thread. " & excError.Message.ToString, 1, excError, 4)

            ' The error event passes False, the exception and whether a dictation was in progress.
            ' The in-progress flag is cleared only after the event has been raised, so handlers
            ' see its prior value.
            RaiseEvent WirelessMicrophoneDictationOnError(False, excError, m_blnIsProcessingWirelessMicrophoneDictation)
            m_blnIsProcessingWirelessMicrophoneDictation = False

            If m_clsMXLogging Is Nothing = False Then m_clsMXLogging.UpdateActivityLog(920928, "Exit", 3, 4)
        End Try
    End Sub
End Class
