' Talks to the REST services at m_strServerURL to save shortcut modify times, fetch group
' automation scripts and mark account notifications as read. It also runs a timer-driven
' diagnostic poll and keeps a local queue of notifications parsed from the groupmotd setting. All
' three network methods follow the same pattern. Each returns False at once when
' m_blnAccountIssueDetected is set, sends Bearer or Basic authorization, and retries a
' WebException up to m_bytInternetConnectionRetryAttempts extra times with a fixed sleep between
' tries. An account issue on any request sets that flag and raises UnauthorizedException, so later
' calls to these methods return False without contacting the server. Notifications flow from
' BuildAccountNotifications into ntqNotificationQueue and out through GetNextNotification, while
' StopDiagnosticPolling and MarkNotificationAsRead empty that queue.
Option Explicit On

Imports MXLOGGING
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Xml
Imports System.Security
Imports Newtonsoft.Json
Imports WebSocket4Net
Imports SuperSocket
Imports RaldeRen
Imports System.Threading

Partial Public Class clsCommunicationInterface

#Region "Private Members"

#End Region

#Region "Public Events"

#End Region

#Region "Public Functions"

#Region "Last Shortcut Modify Times"

    ''' <summary>
    ''' Stamps the current time as the last shortcut modify time for one scope, both in local fields
    ''' and on the server. It returns True only when the server answers 200 with a body of exactly
    ''' "Success". The local fields are written before any request is made, so they keep the new
    ''' time even when the POST later fails.
    ''' </summary>
    Public Function UpdateLastShortcutModifyTimeThreaded(v_blnPersonal As Boolean, v_strUserID As String, v_strGroupID As String, v_intShortcutModifyTimeType As ShortcutModifyTimeType) As Boolean

        m_clsMXLogging.UpdateActivityLog(922360, "Enter: Personal:=" & v_blnPersonal & ", UserID:=" & v_strUserID & ", GroupID:=" & v_strGroupID & ", Type:=" & v_intShortcutModifyTimeType.ToString())

        If m_blnAccountIssueDetected Then
            Return False
        End If

        ' One timestamp is captured so the local fields and the posted value hold the same
        ' instant.
        Dim v_dtmNow As DateTime = Now()
        Dim webrqRequest As HttpWebRequest
        Dim webrsResponse As HttpWebResponse = Nothing
        Dim bytRetryCount As Byte
        Dim v_dctSaveData As New Dictionary(Of String, String)

        Select Case v_intShortcutModifyTimeType
            Case Is = ShortcutModifyTimeType.Personal
                ' For Personal, the local fields change only when the target user is this user
                ' (compared case-insensitively) or blank; a blank ID later means this user too.
                ' Saving for another user still posts the time but leaves the local fields alone.
                ' The add time is milliseconds since the Unix epoch in UTC, so one second past the
                ' epoch gives 1000.
                If v_strUserID.ToLower = m_strUserID.ToLower Or v_strUserID = "" Then

                    'Update the add time for played audio file shortcuts
                    LastShortcutAddTimeUTCmsLocal = CLng((v_dtmNow.ToUniversalTime() - New DateTime(1970, 1, 1)).TotalMilliseconds())

                    'Set the modify time = now
                    LastShortcutModifyTimePersonalLocal = v_dtmNow.ToUniversalTime()

                End If
                ' Each case puts exactly one key and value into the map, which is sent as a
                ' one-member JSON object such as {"LastShortcutModifyTimePersonal":"<UTC time as
                ' yyyy-MM-dd HH:mm:ss.fff>"}. Escaping leaves both strings unchanged, since
                ' neither contains XML special characters.
                v_dctSaveData.Add(SecurityElement.Escape("LastShortcutModifyTimePersonal"), SecurityElement.Escape(v_dtmNow.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss.fff")))
            Case Is = ShortcutModifyTimeType.Tenant
                LastShortcutModifyTimeTenantLocal = v_dtmNow.ToUniversalTime()
                v_dctSaveData.Add(SecurityElement.Escape("LastShortcutModifyTimeTenant"), SecurityElement.Escape(v_dtmNow.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss.fff")))
            Case Is = ShortcutModifyTimeType.Company
                LastShortcutModifyTimeCompanyLocal = v_dtmNow.ToUniversalTime()
                v_dctSaveData.Add(SecurityElement.Escape("LastShortcutModifyTimeCompany"), SecurityElement.Escape(v_dtmNow.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss.fff")))
            Case Is = ShortcutModifyTimeType.Division
                LastShortcutModifyTimeDivisionLocal = v_dtmNow.ToUniversalTime()
                v_dctSaveData.Add(SecurityElement.Escape("LastShortcutModifyTimeDivision"), SecurityElement.Escape(v_dtmNow.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss.fff")))
            Case Is = ShortcutModifyTimeType.Group
                LastShortcutModifyTimeGroupLocal = v_dtmNow.ToUniversalTime()
                v_dctSaveData.Add(SecurityElement.Escape("LastShortcutModifyTimeGroup"), SecurityElement.Escape(v_dtmNow.ToUniversalTime.ToString("yyyy-MM-dd HH:mm:ss.fff")))
            ' An unrecognised type saves nothing locally and sends nothing.
            Case Else
                Return False
        End Select

        bytRetryCount = 0

        ' The condition allows attempts plus one tries. With m_bytInternetConnectionRetryAttempts
        ' = 2, the request runs at counts 0, 1 and 2, with two sleeps between them. Only a
        ' WebException that is not an account issue loops; every other outcome returns during its
        ' pass.
        Do While bytRetryCount <= m_bytInternetConnectionRetryAttempts
            Try
                ' The endpoint is chosen by v_blnPersonal, not by the modify-time type: either the
                ' user's account properties or the organization properties for v_strGroupID.
                If v_blnPersonal = True Then
                    'If the user ID is empty then use local user ID
                    If v_strUserID = "" Then
                        v_strUserID = m_strUserID
                    End If
                    webrqRequest = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & Uri.EscapeDataString(v_strUserID) & "/properties"), HttpWebRequest)
                Else
                    webrqRequest = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/organizations/" & v_strGroupID & "/properties"), HttpWebRequest)
                End If

                webrqRequest.Method = "POST"
                ' The Bearer form sends the user ID and token joined by a colon. Without a token
                ' it falls back to Basic, the base64 of the ASCII bytes of user:password.
                If m_strBearerToken <> "" Then
                    webrqRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    webrqRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                webrqRequest.ContentType = "application/json"
                ' The setting is in seconds, while Timeout takes milliseconds.
                webrqRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

                If v_dctSaveData Is Nothing OrElse v_dctSaveData.Count = 0 Then
                    m_clsMXLogging.UpdateActivityLog(922361, "No settings found to save.")
                    Return True
                End If

                Dim v_strSerializeData As String = JsonConvert.SerializeObject(v_dctSaveData)
                Dim v_bytRequestStream As Byte() = System.Text.Encoding.UTF8.GetBytes(v_strSerializeData)
                ' The body must be written and the stream closed before GetResponse sends the
                ' request. The inner Finally closes the stream even if Write throws.
                Dim v_wrqStream As Stream = webrqRequest.GetRequestStream()
                Try
                    v_wrqStream.Write(v_bytRequestStream, 0, v_bytRequestStream.Length)
                Finally
                    v_wrqStream.Close()
                End Try

                m_clsMXLogging.UpdateActivityLog(922362, "Executing POST for saving settings to nVoq")
                ' HttpWebRequest throws a WebException for error statuses such as 401 or 500, so
                ' those replies reach the Catch blocks rather than the status check below.
                webrsResponse = DirectCast(webrqRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(922363, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(webrsResponse.StatusCode))

                If webrsResponse.StatusCode = HttpStatusCode.OK Then
                    Dim v_sdrStreamReader As StreamReader
                    v_sdrStreamReader = New StreamReader(webrsResponse.GetResponseStream, System.Text.Encoding.UTF8)
                    Dim v_strResult As String = v_sdrStreamReader.ReadToEnd()
                    v_sdrStreamReader.Close()
                    v_sdrStreamReader = Nothing
                    v_wrqStream = Nothing
                    v_bytRequestStream = Nothing
                    webrsResponse.Close()
                    webrsResponse = Nothing

                    ' The match is exact and case-sensitive. Any other body counts as a
                    ' server-side refusal and is reported with the second event argument set to
                    ' True.
                    If v_strResult = "Success" Then
                        m_clsMXLogging.UpdateActivityLog(922364, "Settings saved.")
                        RaiseEvent SaveSettingsCompleted(True, False, Nothing, v_strResult)
                        m_clsMXLogging.UpdateActivityLog(922365, "Exit")
                        ' The saved modify-time details are logged only after the server has
                        ' confirmed the save.
                        LogLastShortcutModifyTimeInfo()
                        Return True
                    Else
                        m_clsMXLogging.UpdateActivityLog(922367, "Server error while saving settings: " & v_strResult)
                        RaiseEvent SaveSettingsCompleted(False, True, Nothing, v_strResult)
                        m_clsMXLogging.UpdateActivityLog(922368, "Exit")
                        Return False
                    End If
                Else
                    ' A non-200 status that did not throw fails without raising
                    ' SaveSettingsCompleted.
                    webrsResponse.Close()
                    webrsResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(922369, "Exit")
                    Return False
                End If

            Catch web As WebException

                ' The error response is closed so its connection is released before a retry.
                If web.Response IsNot Nothing Then web.Response.Close()

                ' Authorization problems (a TLS channel failure or a 401 reply) are never
                ' retried, and they set the flag that blocks later requests.
                If IsAccountIssue(web) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                End If

                ' The last allowed attempt has failed; this returns False without raising
                ' SaveSettingsCompleted.
                If bytRetryCount = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(922370, "Network connection issues. All retries failed. " & web.Message.ToString, 1, web)
                    Return False
                Else
                    bytRetryCount += 1
                    ' The sleep blocks the calling thread for the full interval before each retry.
                    Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(922371, "Network connection issue. Starting retry attempt " & bytRetryCount & " of " & m_bytInternetConnectionRetryAttempts)
                End If

            Catch ex As Exception

                ' Any other exception, such as a JSON or stream error, ends the call at once with
                ' no retry.
                m_clsMXLogging.UpdateActivityLog(922372, "Error occurred while saving settings. " & ex.Message.ToString, 1, ex)
                Return False

            Finally
                ' This Finally also runs on every Return inside the Try. The paths that finish
                ' normally have already set the response to Nothing, so this only closes a
                ' response left open, for example when reading the body throws.
                If webrsResponse IsNot Nothing Then webrsResponse.Close()
                webrsResponse = Nothing
                webrqRequest = Nothing
            End Try
        Loop

        Return False

    End Function

#End Region

#Region "Group Triggers"
    ''' <summary>
    ''' Returns True as soon as the worker thread starts, without waiting for the load. The outcome
    ''' arrives only through LoadGroupTriggersCompleted or UnauthorizedException, both raised on
    ''' that worker thread.
    ''' </summary>
    Public Function LoadGroupTriggers() As Boolean

        m_clsMXLogging.UpdateActivityLog(920567, "Enter")

        'Start the thread - non blocking
        Try
            Dim LoadGroupTriggersThread As New Thread(Sub() LoadGroupTriggersThreaded())
            LoadGroupTriggersThread.Start()
            m_clsMXLogging.UpdateActivityLog(920568, "Exit")
            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920569, "Error occurred while starting load group triggers thread. " & ex.Message.ToString, 1, ex)
            m_clsMXLogging.UpdateActivityLog(920570, "Exit")
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Runs the same load on the caller's thread and blocks through the request and any retries.
    ''' The result of LoadGroupTriggersThreaded is discarded, so True only means no exception
    ''' escaped, not that the triggers were loaded.
    ''' </summary>
    Public Function LoadGroupTriggersImmediate() As Boolean

        m_clsMXLogging.UpdateActivityLog(922289, "Enter")

        Try
            LoadGroupTriggersThreaded()
            m_clsMXLogging.UpdateActivityLog(922290, "Exit")
            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(922291, "Error occurred while starting load group triggers thread. " & ex.Message.ToString, 1, ex)
            m_clsMXLogging.UpdateActivityLog(922292, "Exit")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Empties the four scripts that LoadGroupTriggersThreaded fills. The loader never clears them
    ''' itself, so a key missing from a later reply would otherwise keep its earlier script.
    ''' </summary>
    Private Sub ResetGroupTriggers()

        m_gtsGroupTriggers.strEndOfDictationAutomation = ""
        m_gtsGroupTriggers.strShortcutResultAutomation = ""
        m_gtsGroupTriggers.strStartOfDictationAutomation = ""
        m_gtsGroupTriggers.strStartupAutomation = ""

    End Sub

    ''' <summary>
    ''' GETs the automation scripts for m_strUserID as XML and copies each recognised entry into
    ''' m_gtsGroupTriggers. LoadGroupTriggersCompleted is raised as follows: (True, False, Nothing)
    ''' on success; (False, False, Nothing) on a non-200 reply; (False, True, exception) when
    ''' retries run out; and (False, False, exception) on any other error. The early return on the
    ''' account flag and the account-issue path raise no LoadGroupTriggersCompleted.
    ''' </summary>
    Private Function LoadGroupTriggersThreaded() As Boolean

        m_clsMXLogging.UpdateActivityLog(920571, "Enter")

        If m_blnAccountIssueDetected = True Then
            Return False
        End If

        Dim bytRetryCount As Byte
        Dim webrqRequest As HttpWebRequest
        Dim webrsResponse As HttpWebResponse = Nothing
        bytRetryCount = 0

        Do While bytRetryCount <= m_bytInternetConnectionRetryAttempts

            Try
                ' The user ID is escaped so it forms a single query value.
                webrqRequest = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/automationScript?username=" & Uri.EscapeDataString(m_strUserID)), HttpWebRequest)
                webrqRequest.Method = "GET"
                If m_strBearerToken <> "" Then
                    webrqRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    webrqRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                webrqRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                webrqRequest.Accept = "application/xml"

                m_clsMXLogging.UpdateActivityLog(920572, "Executing GET for group triggers from nVoq")

                webrsResponse = DirectCast(webrqRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(920573, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(webrsResponse.StatusCode))

                If webrsResponse.StatusCode = HttpStatusCode.OK Then

                    Dim currentkey As String

                    Dim sdrStreamReader As StreamReader
                    sdrStreamReader = New StreamReader(webrsResponse.GetResponseStream, System.Text.Encoding.UTF8)

                    m_clsMXLogging.UpdateActivityLog(920574, "Getting xml group triggers from stream.")

                    Dim settings As XmlReaderSettings = New XmlReaderSettings
                    ' DTDs are parsed, but with no resolver no external reference is fetched; only
                    ' content declared inside the document applies.
                    settings.DtdProcessing = DtdProcessing.Parse
                    settings.XmlResolver = Nothing

                    Dim xmlStream As XmlReader = XmlReader.Create(sdrStreamReader, settings)

                    m_clsMXLogging.UpdateActivityLog(920575, "Building group triggers structure from xml.")

                    ' The reply is read as entry elements that carry a key attribute and text,
                    ' e.g. <entry key="startupAutomation">script</entry>. For a matched key, the
                    ' inner Read moves to the next node, normally the text child, whose Value is
                    ' the script. An entry with no text child yields the next node's Value
                    ' instead, which is empty for an element. Unknown keys and other elements are
                    ' skipped.
                    Do While xmlStream.Read
                        If xmlStream.IsStartElement Then
                            If xmlStream.Name = "entry" Then
                                currentkey = xmlStream.Item("key")
                                If currentkey IsNot Nothing Then
                                    Select Case currentkey
                                        Case Is = "endOfDictationAutomation"
                                            xmlStream.Read()
                                            m_gtsGroupTriggers.strEndOfDictationAutomation = xmlStream.Value.ToString
                                        Case Is = "startOfDictationAutomation"
                                            xmlStream.Read()
                                            m_gtsGroupTriggers.strStartOfDictationAutomation = xmlStream.Value
                                        Case Is = "startupAutomation"
                                            xmlStream.Read()
                                            m_gtsGroupTriggers.strStartupAutomation = xmlStream.Value
                                        Case Is = "shortcutResultAutomation"
                                            xmlStream.Read()
                                            m_gtsGroupTriggers.strShortcutResultAutomation = xmlStream.Value
                                    End Select
                                End If
                            End If
                        End If
                    Loop

                    ' The readers and response are closed here only on success; on the other paths
                    ' the Finally below closes the response.
                    sdrStreamReader.Close()
                    sdrStreamReader = Nothing
                    settings = Nothing
                    xmlStream.Close()
                    xmlStream = Nothing
                    webrsResponse.Close()
                    webrsResponse = Nothing
                    RaiseEvent LoadGroupTriggersCompleted(True, False, Nothing)
                    m_clsMXLogging.UpdateActivityLog(920576, "Exit")

                    Return True
                Else
                    ' A non-200 status that did not throw fails with no retry.
                    webrsResponse.Close()
                    webrsResponse = Nothing
                    RaiseEvent LoadGroupTriggersCompleted(False, False, Nothing)
                    m_clsMXLogging.UpdateActivityLog(921129, "Exit")
                    Return False
                End If

            Catch web As WebException

                If web.Response IsNot Nothing Then web.Response.Close()

                ' An account issue ends the load with no retry and raises UnauthorizedException
                ' instead of LoadGroupTriggersCompleted.
                If IsAccountIssue(web) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                End If

                If bytRetryCount = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(920577, "Network connection issues. All retries failed. " & web.Message.ToString, 1, web)
                    RaiseEvent LoadGroupTriggersCompleted(False, True, web)
                    m_clsMXLogging.UpdateActivityLog(920578, "Exit")
                    Return False
                Else
                    bytRetryCount += 1
                    Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(920579, "Network connection issue. Starting retry attempt " & bytRetryCount & " of " & m_bytInternetConnectionRetryAttempts)
                End If

            Catch ex As Exception

                ' XML parse errors land here. Scripts copied before the error stay in
                ' m_gtsGroupTriggers.
                m_clsMXLogging.UpdateActivityLog(920580, "Error occurred while loading group triggers. " & ex.Message.ToString, 1, ex)
                RaiseEvent LoadGroupTriggersCompleted(False, False, ex)
                m_clsMXLogging.UpdateActivityLog(920581, "Exit")
                Return False

            Finally

                If webrsResponse IsNot Nothing Then webrsResponse.Close()
                webrsResponse = Nothing
                webrqRequest = Nothing
            End Try

        Loop

        Return False

    End Function

#End Region

#Region "Diagnostic Polling"

    ''' <summary>
    ''' The interval is handed to the timer unchanged. Any exception from setting it or starting the
    ''' timer is logged and returns False. Polling then continues until StopDiagnosticPolling.
    ''' </summary>
    Public Function StartDiagnosticPolling(v_lngPollingInterval As Long) As Boolean

        Try
            m_clsMXLogging.UpdateActivityLog(920727, "Enter")
            m_clsMXLogging.UpdateActivityLog(920728, "Starting diagnostic polling with interval:=" & v_lngPollingInterval)
            m_timDiagnosticPoll.Interval = v_lngPollingInterval
            m_timDiagnosticPoll.Start()
            m_clsMXLogging.UpdateActivityLog(920729, "Exit")
            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920730, "Error occurred while starting the diagnostic polling. " & ex.Message.ToString, 1, ex)
            m_clsMXLogging.UpdateActivityLog(920731, "Exit")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Also empties the notification queue, so no notification queued before the stop is handed out
    ''' afterwards.
    ''' </summary>
    Public Function StopDiagnosticPolling() As Boolean

        Try
            m_clsMXLogging.UpdateActivityLog(920732, "Enter")
            m_timDiagnosticPoll.Stop()
            ntqNotificationQueue.Clear()
            m_clsMXLogging.UpdateActivityLog(920733, "Exit")
            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920734, "Error occurred while stopping the diagnostic polling. " & ex.Message.ToString, 1, ex)
            m_clsMXLogging.UpdateActivityLog(920735, "Exit")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The timer is stopped while the diagnostic request runs, so a slow request cannot overlap the
    ''' next tick, and the next interval counts from the end of the work. If the request throws, the
    ''' restart is skipped and polling stays stopped until StartDiagnosticPolling is called again.
    ''' </summary>
    Private Sub DiagnosticPollingElapsed() Handles m_timDiagnosticPoll.Elapsed

        Try

            m_clsMXLogging.UpdateActivityLog(920736, "Enter")
            m_timDiagnosticPoll.Stop()
            GetDiagnosticLoggingAndNotificationRequest(False)
            m_timDiagnosticPoll.Start()
            m_clsMXLogging.UpdateActivityLog(920737, "Exit")

        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920738, "Error occurred while processing the diagnostic polling event. " & ex.Message.ToString, 1, ex)
            m_clsMXLogging.UpdateActivityLog(920739, "Exit")
        End Try

    End Sub

#End Region

#Region "Notifications"

    ''' <summary>
    ''' Removes and returns the oldest queued notification. The default values set first are always
    ''' replaced by the dequeued item, so they never reach the caller.
    ''' </summary>
    Public Function GetNextNotification() As AccountNotification

        Try
            m_clsMXLogging.UpdateActivityLog(920740, "Enter")
            Dim v_antNotification As New AccountNotification
            v_antNotification.lngID = 0
            v_antNotification.strNotificationHTML = ""

            ' On an empty queue Dequeue throws; the Catch logs that as an error and the function
            ' returns Nothing, so callers must check for Nothing.
            v_antNotification = DirectCast(ntqNotificationQueue.Dequeue, AccountNotification)
            m_clsMXLogging.UpdateActivityLog(920741, "Exit")
            Return v_antNotification

        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920742, "Error occurred while getting next notification from queue. " & ex.Message.ToString, 1, ex)
            m_clsMXLogging.UpdateActivityLog(920743, "Exit")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Parses the XML in the groupmotd setting and enqueues one notification per entry element. It
    ''' returns False when the setting is empty or parsing fails. The queue is not cleared first, so
    ''' calling this twice queues each notification twice.
    ''' </summary>
    Public Function BuildAccountNotifications() As Boolean

        Try
            m_clsMXLogging.UpdateActivityLog(920744, "Enter")

            'Make sure there are notifications
            If GetSetting("groupmotd", "") = "" Then
                m_clsMXLogging.UpdateActivityLog(920768, "No notifications to build.")
                Return False
            End If


            Dim srXMLData As StringReader
            srXMLData = New StringReader(GetSetting("groupmotd", ""))

            Dim xmlsSettings As XmlReaderSettings = New XmlReaderSettings
            xmlsSettings.DtdProcessing = DtdProcessing.Parse
            xmlsSettings.XmlResolver = Nothing

            Dim xmlrReader As XmlReader
            xmlrReader = XmlReader.Create(srXMLData, xmlsSettings)

            While (xmlrReader.Read)
                If xmlrReader.IsStartElement Then
                    ' For <entry key="42">&lt;b&gt;Hi&lt;/b&gt;</entry>, the ID becomes 42 and
                    ' ReadString returns the decoded text "<b>Hi</b>". A non-numeric key makes
                    ' CLng throw, which ends the build with the earlier entries already queued.
                    If xmlrReader.Name = "entry" Then
                        Dim v_strID As String = xmlrReader.GetAttribute("key")
                        Dim v_strNotificationHTML As String = xmlrReader.ReadString()

                        Dim v_antNotification As New AccountNotification
                        v_antNotification.lngID = CLng(v_strID)
                        v_antNotification.strNotificationHTML = v_strNotificationHTML
                        ntqNotificationQueue.Enqueue(v_antNotification)
                    End If
                End If
            End While

            xmlsSettings = Nothing
            xmlrReader.Close()
            xmlrReader = Nothing

            m_clsMXLogging.UpdateActivityLog(920745, "Exit")
            Return True

        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920746, "Error occurred while building account notifications. " & ex.Message.ToString, 1, ex)
            m_clsMXLogging.UpdateActivityLog(920747, "Exit")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Tells the server that notification v_strNotificationID has been read. It returns True for
    ''' any reply that did not throw, including a non-200 status, which is only logged. It returns
    ''' False on the account flag, an account issue, exhausted retries or any other error. The queue
    ''' is emptied before the first attempt, so queued notifications are dropped even when marking
    ''' fails.
    ''' </summary>
    Public Function MarkNotificationAsRead(v_strNotificationID As String) As Boolean

        m_clsMXLogging.UpdateActivityLog(920748, "Enter")

        If m_blnAccountIssueDetected = True Then
            Return False
        End If

        Dim bytRetryCount As Byte
        Dim webrqRequest As HttpWebRequest
        Dim webrsResponse As HttpWebResponse = Nothing

        bytRetryCount = 0

        'Clear the notifications
        ntqNotificationQueue.Clear()

        ' The retry loop counts tries the same way as the save above: attempts plus one tries in
        ' all.
        Do While bytRetryCount <= m_bytInternetConnectionRetryAttempts

            Try
                ' Both the user ID and the notification ID are escaped as query values.
                webrqRequest = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/userNotification?username=" & Uri.EscapeDataString(m_strUserID) & "&notificationid=" & Uri.EscapeDataString(v_strNotificationID)), HttpWebRequest)
                webrqRequest.Method = "GET"
                If m_strBearerToken <> "" Then
                    webrqRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    webrqRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                webrqRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                webrqRequest.Accept = "text/xml"

                m_clsMXLogging.UpdateActivityLog(920749, "Executing GET for marking user notification as read")

                webrsResponse = DirectCast(webrqRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(920750, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(webrsResponse.StatusCode))

                If webrsResponse.StatusCode = HttpStatusCode.OK Then
                    m_clsMXLogging.UpdateActivityLog(920751, "Notification marked as read. ID:=" & v_strNotificationID)
                Else
                    m_clsMXLogging.UpdateActivityLog(920753, "Notification failed to be marked as read. ID:=" & v_strNotificationID)
                End If

                'Clear the notifications
                ntqNotificationQueue.Clear()
                ' The queue is emptied again after the reply, so anything enqueued while the
                ' request ran is dropped too.
                m_clsMXLogging.UpdateActivityLog(920752, "Exit")
                webrsResponse.Close()
                webrsResponse = Nothing
                Return True

            Catch web As WebException

                If web.Response IsNot Nothing Then web.Response.Close()

                ' An account issue stops the call with no retry and sets the flag that blocks
                ' later requests.
                If IsAccountIssue(web) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                End If

                If bytRetryCount = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(920754, "Network connection issues. All retries failed. " & web.Message.ToString, 1, web)
                    m_clsMXLogging.UpdateActivityLog(920755, "Exit")
                    Return False
                Else
                    bytRetryCount += 1
                    Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(920756, "Network connection issue. Starting retry attempt " & bytRetryCount & " of " & m_bytInternetConnectionRetryAttempts)
                End If

            Catch ex As Exception

                m_clsMXLogging.UpdateActivityLog(920757, "Error occurred while marking user notification as read. " & ex.Message.ToString, 1, ex)
                m_clsMXLogging.UpdateActivityLog(920758, "Exit")
                Return False

            Finally

                If webrsResponse IsNot Nothing Then webrsResponse.Close()
                webrsResponse = Nothing
                webrqRequest = Nothing
            End Try

        Loop

        Return True

    End Function

#End Region

#End Region

End Class
