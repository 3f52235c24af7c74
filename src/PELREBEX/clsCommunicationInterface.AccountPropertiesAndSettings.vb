Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Security
Imports System.Xml
Imports WebSocket4Net
Imports Newtonsoft.Json



Partial Public Class clsCommunicationInterface

#Region "Public Methods"


    ''' <summary>
    ''' Returns True when there is nothing to send or the server body reports success. Returns False
    ''' on an account issue, a 400, a server-reported error, any other exception or exhausted
    ''' retries. The URL targets v_strUserID's properties, but authentication always uses the
    ''' signed-in credentials in m_strUserID.
    ''' </summary>
    Public Function SaveAdminAccountProperties(v_strUserID As String) As Boolean
        m_clsMXLogging.UpdateActivityLog(921066, "Enter", 3, 4)
        'IMPORTANT: Properties will only be updated on the server if they aren't equal to what's already set.
        'There may be a server expiry policy, but all properties are recreated upon login, so on subsequent
        'logins an account with identical properties will cause the server to keep the old account properties.
        If m_dicAdminSettings.Count = 0 Then
            ' An empty settings dictionary counts as success and raises no SaveSettingsCompleted
            ' event, so listeners hear nothing in this case.
            m_clsMXLogging.UpdateActivityLog(921067, "No settings found to save.", 3, 4)
            Return True
        End If

        ' The loop runs while byteRetries <= m_bytInternetConnectionRetryAttempts, so a retry
        ' count of 3 allows up to four attempts. Network failures at counts 0, 1 and 2 sleep and
        ' retry, and a failure at count 3 ends the call.
        Dim byteRetries As Byte = 0
        ' dicData and dicSent are declared outside the loop, so each retry rebuilds the same keys
        ' into the existing maps rather than starting from empty ones.
        Dim dicData As Dictionary(Of String, String) = New Dictionary(Of String, String)
        ' dicSent holds the unescaped key and value, and those are written as originals after
        ' success, so later comparisons use the same form as m_dicAdminSettings.
        Dim dicSent As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim objWebResponse As HttpWebResponse = Nothing
        Dim objWebRequest As HttpWebRequest = Nothing

        While byteRetries <= m_bytInternetConnectionRetryAttempts
            Try
                ' This is checked inside the loop, so if another call flags an account issue
                ' during a retry sleep, this call stops before its next request.
                If m_blnAccountIssueDetected Then
                    Return False
                End If

                'Update the actual nVoq definition for the user's DPM
                objWebRequest = WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & Uri.EscapeDataString(v_strUserID) & "/properties")
                ' The user ID in the path was escaped with Uri.EscapeDataString, so characters
                ' such as a slash or space stay inside one path segment.
                objWebRequest.Method = "POST"

                ' A non-empty bearer token takes precedence, and the header then carries the user
                ' ID and token joined by a colon. Otherwise Basic authentication sends Base64 of
                ' the user ID, a colon and the password; for example, user bob with password pw
                ' becomes Basic Ym9iOnB3.
                If m_strBearerToken <> "" Then
                    objWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    objWebRequest.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                objWebRequest.ContentType = "application/json"
                ' HttpWebRequest.Timeout is in milliseconds, so the configured seconds are scaled
                ' by the milliseconds-per-second constant.
                objWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

                'Loop through the in-memory dictionary of settings and form the JSON data
                'which will be used to update the properties both in-memory and on the server
                m_clsMXLogging.UpdateActivityLog(921068, "Building data for saving.", 3, 4)


                ' A key is sent when it has no original, when its value differs from the original,
                ' or when it is flagged in m_dicSettingsUpdated even if unchanged. Example: with
                ' originals {A:1, B:2}, current {A:1, B:3, C:4} and A flagged, the keys A, B and C
                ' are all sent.
                For Each objItem In m_dicAdminSettings
                    'If the setting has a stored original value
                    'and the original value matches the current value
                    'then do not update the setting

                    'If not exists then add
                    If Not m_dicAdminSettingsOriginal.ContainsKey(objItem.Key) Or ((m_dicAdminSettingsOriginal.ContainsKey(objItem.Key) AndAlso Not m_dicAdminSettingsOriginal(objItem.Key) = objItem.Value) Or m_dicSettingsUpdated.ContainsKey(objItem.Key)) Then
                        ' Keys and values are XML-escaped before JSON serialization, so the server
                        ' receives the escaped text. For example, a&b is sent as a&amp;b.
                        dicData(SecurityElement.Escape(objItem.Key)) = SecurityElement.Escape(objItem.Value)
                        ' The original value is recorded only after the server reports success,
                        ' so a failed save keeps the key pending. On a retry the filter finds the
                        ' same keys again and overwrites their entries in dicData.
                        dicSent(objItem.Key) = objItem.Value
                    End If
                Next

                ' This is reached when every setting matches its original and none is flagged, for
                ' example right after a successful save. It counts as success and raises no event.
                If dicData Is Nothing OrElse dicData.Count = 0 Then
                    m_clsMXLogging.UpdateActivityLog(921098, "No settings found to save.", 3, 4)
                    Return True
                End If


                ' The dictionary serializes as a flat JSON object of string pairs, such as
                ' {"A":"1"}.
                Dim jsonData As String = Newtonsoft.Json.JsonConvert.SerializeObject(dicData)


                Dim byteArray As Byte() = Encoding.UTF8.GetBytes(jsonData)
                ' The body must be written and the stream closed before GetResponse, which is what
                ' actually sends the request. The Finally block closes the stream even if Write
                ' fails.
                Dim stream As Stream = objWebRequest.GetRequestStream()
                Try
                    stream.Write(byteArray, 0, byteArray.Length)
                Finally
                    stream.Close()
                End Try

                m_clsMXLogging.UpdateActivityLog(921069, "Executing POST for saving settings to nVoq", 3, 4)
                ' HttpWebRequest throws a WebException for error statuses such as 401 or 500, so
                ' those go to the WebException handler rather than to the status check below.
                objWebResponse = objWebRequest.GetResponse()

                ' Only a 200 reply is read. Any other status that does not throw closes the
                ' response and adds a retry without sleeping or raising an event. If every attempt
                ' ends that way, the loop exits and returns False with no event.
                m_clsMXLogging.UpdateActivityLog(921070, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objWebResponse.StatusCode), 3, 4)

                'Verify that the response from the server indicates success
                If objWebResponse.StatusCode = HttpStatusCode.OK Then
                    Dim objStreamReader As StreamReader = New StreamReader(objWebResponse.GetResponseStream(), Encoding.UTF8)
                    Dim stringResult As String = objStreamReader.ReadToEnd()
                    objStreamReader.Close()

                    objStreamReader = Nothing
                    stream = Nothing
                    byteArray = Nothing

                    objWebResponse.Close()
                    objWebResponse = Nothing

                    ' Success is judged by the text Success appearing anywhere in the body, not by
                    ' parsing it. A 200 reply without that text is treated as a server error and
                    ' is not retried.
                    If stringResult.Contains("Success") Then
                        For Each objSent In dicSent
                            ' Recording the sent values as originals and clearing their update
                            ' flags makes the filter skip these keys next time. That is why an
                            ' unchanged repeat call returns True at the empty-data check.
                            UpdateAdminSettingOriginalDictionary(objSent.Key, objSent.Value)
                            If m_dicSettingsUpdated.ContainsKey(objSent.Key) Then m_dicSettingsUpdated.Remove(objSent.Key)
                        Next
                        m_clsMXLogging.UpdateActivityLog(921071, "Settings saved.", 3, 4)
                        ' The first two arguments tell listeners the outcome: True, False for
                        ' success; False, True for a server-reported or network failure; False,
                        ' False for any other exception, which is passed along as well.
                        RaiseEvent SaveSettingsCompleted(True, False, Nothing, stringResult)
                        m_clsMXLogging.UpdateActivityLog(921072, "Exit", 3, 4)
                        Return True
                    Else
                        m_clsMXLogging.UpdateActivityLog(921073, "Server error while saving settings: " & stringResult, 3, 4)
                        RaiseEvent SaveSettingsCompleted(False, True, Nothing, stringResult)
                        m_clsMXLogging.UpdateActivityLog(921074, "Exit", 3, 4)
                        Return False
                    End If
                Else
                    objWebResponse.Close()
                    objWebResponse = Nothing
                    byteRetries = byteRetries + 1
                End If
            Catch objWebException As WebException
                ' The error response is closed first so its connection is released whichever
                ' branch follows.
                If objWebException.Response IsNot Nothing Then objWebException.Response.Close()
                'Capture web exceptions caused by the 401 Unauthorized error and other authentication
                'issues. These issues exist outside the ordinary retry attempts for connectivity issues and should not be retried.
                If IsAccountIssue(objWebException) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                ElseIf objWebException.Message.Contains("(400)") Then
                    objWebResponse = CType(objWebException.Response, HttpWebResponse)
                    m_clsMXLogging.UpdateActivityLog(921237, "Account properties not accessible  - (400) " & objWebResponse.StatusDescription, 3, 4)
                    Return False
                Else
                    ' byteRetries is compared before it is incremented, so the last permitted
                    ' attempt reports failure instead of sleeping again.
                    If byteRetries = m_bytInternetConnectionRetryAttempts Then
                        m_clsMXLogging.UpdateActivityLog(921075, "Network connection issues. All retries failed. " & objWebException.Message.ToString, 1, objWebException, 4)
                        RaiseEvent SaveSettingsCompleted(False, True, objWebException, "")
                        m_clsMXLogging.UpdateActivityLog(921076, "Exit", 3, 4)
                        Return False
                    End If

                    'Retry the request
                    byteRetries = byteRetries + 1
                    ' The sleep blocks whichever thread called this method for the whole interval.
                    Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(921077, "Network connection issue. Starting retry attempt " & byteRetries & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
                End If
            Catch Exception As Exception
                'A non-web exception occurred
                m_clsMXLogging.UpdateActivityLog(921078, "Error occurred while saving settings. " & Exception.Message.ToString, 1, Exception, 4)
                ' Any non-web exception ends the call at once, without a retry.
                RaiseEvent SaveSettingsCompleted(False, False, Exception, "")
                m_clsMXLogging.UpdateActivityLog(921079, "Exit", 3, 4)
                Return False
            Finally
                ' Finally also runs for the Return statements inside Try, so a response still held
                ' is closed on whatever path leaves the attempt.
                If objWebResponse IsNot Nothing Then objWebResponse.Close()
                objWebResponse = Nothing
                objWebRequest = Nothing
            End Try
        End While

        Return False
    End Function


    ''' <summary>
    ''' Posts v_dicData to the same endpoint with the same authentication and retry rules as
    ''' SaveAdminAccountProperties. Keys and values are sent as given, with no XML escaping or
    ''' change filtering, and the original and updated dictionaries are left untouched on success.
    ''' </summary>
    Public Function SaveAdminMultipleAccountProperties(v_strUserID As String, v_dicData As Dictionary(Of String, String)) As Boolean
        m_clsMXLogging.UpdateActivityLog(921096, "Enter", 3, 4)
        Dim byteRetries As Byte = 0
        Dim objWebResponse As HttpWebResponse = Nothing
        Dim objWebRequest As HttpWebRequest = Nothing

        ' An empty dictionary returns True before any request is made and raises no event.
        If v_dicData.Count = 0 Then
            m_clsMXLogging.UpdateActivityLog(921061, "No settings found to save.", 3, 4)
            Return True
        End If

        While byteRetries <= m_bytInternetConnectionRetryAttempts
            Try
                If m_blnAccountIssueDetected Then
                    Return False
                End If

                'Update the actual nVoq definition for the user's DPM
                objWebRequest = WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & Uri.EscapeDataString(v_strUserID) & "/properties")
                objWebRequest.Method = "POST"

                If m_strBearerToken <> "" Then
                    objWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    objWebRequest.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                objWebRequest.ContentType = "application/json"
                objWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

                m_clsMXLogging.UpdateActivityLog(921060, "Save settings for user '" & v_strUserID & "'", 3, 4)
                If v_dicData Is Nothing OrElse v_dicData.Count = 0 Then
                    m_clsMXLogging.UpdateActivityLog(921097, "There is no data to update", 3, 4)
                    Return False
                End If
                ' The dictionary is serialized again on each attempt, so a retry sends its
                ' contents at that moment.
                Dim jsonData As String = Newtonsoft.Json.JsonConvert.SerializeObject(v_dicData)


                Dim byteArray As Byte() = Encoding.UTF8.GetBytes(jsonData)
                Dim stream As Stream = objWebRequest.GetRequestStream()
                Try
                    stream.Write(byteArray, 0, byteArray.Length)
                Finally
                    stream.Close()
                End Try

                m_clsMXLogging.UpdateActivityLog(921059, "Executing POST for saving settings to nVoq", 3, 4)
                objWebResponse = objWebRequest.GetResponse()

                m_clsMXLogging.UpdateActivityLog(921058, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objWebResponse.StatusCode), 3, 4)

                'Verify that the response from the server indicates success
                If objWebResponse.StatusCode = HttpStatusCode.OK Then
                    Dim objStreamReader As StreamReader = New StreamReader(objWebResponse.GetResponseStream(), Encoding.UTF8)
                    Dim stringResult As String = objStreamReader.ReadToEnd()
                    objStreamReader.Close()

                    objStreamReader = Nothing
                    stream = Nothing
                    byteArray = Nothing

                    objWebResponse.Close()

                    ' This uses the same substring test as the other save: a 200 body lacking
                    ' Success is a server error and is not retried.
                    If stringResult.Contains("Success") Then
                        m_clsMXLogging.UpdateActivityLog(921033, "Settings saved.", 3, 4)
                        RaiseEvent SaveSettingsCompleted(True, False, Nothing, stringResult)
                        m_clsMXLogging.UpdateActivityLog(921092, "Exit", 3, 4)
                        Return True
                    Else
                        m_clsMXLogging.UpdateActivityLog(920978, "Server error while saving settings: " & stringResult, 3, 4)
                        RaiseEvent SaveSettingsCompleted(False, True, Nothing, stringResult)
                        m_clsMXLogging.UpdateActivityLog(920988, "Exit", 3, 4)
                        Return False
                    End If
                Else
                    objWebResponse.Close()
                    objWebResponse = Nothing
                    byteRetries = byteRetries + 1
                End If
            Catch objWebException As WebException
                If objWebException.Response IsNot Nothing Then objWebException.Response.Close()
                'Capture web exceptions caused by the 401 Unauthorized error and other authentication
                'issues. These issues exist outside the ordinary retry attempts for connectivity issues and should not be retried.
                If IsAccountIssue(objWebException) Then
                    ' No SaveSettingsCompleted event accompanies an account issue; only
                    ' UnauthorizedException is raised.
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                ElseIf objWebException.Message.Contains("(400)") Then
                    objWebResponse = CType(objWebException.Response, HttpWebResponse)
                    m_clsMXLogging.UpdateActivityLog(921237, "Account properties not accessible  - (400) " & objWebResponse.StatusDescription, 3, 4)
                    Return False
                Else
                    ' With a retry count of 2, web failures at counts 0 and 1 sleep and retry, and
                    ' the third failure, at count 2, raises the final event.
                    If byteRetries = m_bytInternetConnectionRetryAttempts Then
                        m_clsMXLogging.UpdateActivityLog(920807, "Network connection issues. All retries failed. " & objWebException.Message.ToString, 1, objWebException, 4)
                        RaiseEvent SaveSettingsCompleted(False, True, objWebException, "")
                        m_clsMXLogging.UpdateActivityLog(920806, "Exit", 3, 4)
                        Return False
                    End If

                    'Retry the request
                    byteRetries = byteRetries + 1
                    Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(920804, "Network connection issue. Starting retry attempt " & byteRetries & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
                End If
            Catch Exception As Exception
                'A non-web exception occurred
                m_clsMXLogging.UpdateActivityLog(920808, "Error occurred while saving settings. " & Exception.Message.ToString, 1, Exception, 4)
                RaiseEvent SaveSettingsCompleted(False, False, Exception, "")
                m_clsMXLogging.UpdateActivityLog(920809, "Exit", 3, 4)
                Return False
            Finally
                If objWebResponse IsNot Nothing Then objWebResponse.Close()
                objWebResponse = Nothing
                objWebRequest = Nothing
            End Try
        End While

        Return False
    End Function
#End Region

#Region "Miscellaneous Private Methods"
    ''' <summary>
    ''' Runs on the worker thread started by LoadSettings, and the thread discards its return value,
    ''' so callers learn the outcome through LoadSettingsCompleted or UnauthorizedException. Unlike
    ''' the save methods, a non-200 reply that does not throw ends the load at once. Only web
    ''' exceptions that are not account issues are retried.
    ''' </summary>
    Private Function LoadSettingsThreaded() As Boolean
        m_clsMXLogging.UpdateActivityLog(922165, "Enter", 3, 4)
        Dim byteRetries As Byte = 0
        Dim objWebResponse As HttpWebResponse = Nothing
        Dim objWebRequest As HttpWebRequest = Nothing
        Dim objStreamReader as StreamReader = Nothing
        Dim setting as JsonSerializerSettings = Nothing
        Dim objItem As KeyValuePair(Of String, String)
        Dim stringResult1 as String = ""

        ' The account issue flag is checked once, before the loop, so a flag set during a retry
        ' sleep does not stop the next attempt here.
        If m_blnAccountIssueDetected Then
            Return False
        End If

        While byteRetries <= m_bytInternetConnectionRetryAttempts
            Try
                ' lastLogin=True is passed as a query flag on the properties GET, and the Accept
                ' header below asks for a JSON reply.
                objWebRequest = WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & Uri.EscapeDataString(m_strUserID) & "/properties?lastLogin=True")
                objWebRequest.Method = "GET"
                If m_strBearerToken <> "" Then
                    objWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    objWebRequest.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                objWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                objWebRequest.Accept = "application/json"

                m_clsMXLogging.UpdateActivityLog(922166, "Executing GET for loading settings from nVoq", 3, 4)

                objWebResponse = objWebRequest.GetResponse()

                m_clsMXLogging.UpdateActivityLog(922167, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objWebResponse.StatusCode), 3, 4)

                ' All three dictionaries are cleared once a response arrives and before its status
                ' is checked. A non-200 reply therefore leaves them empty, while a thrown
                ' exception leaves them as they were. No key is flagged as updated after a load.
                m_dicSettings.Clear()
                m_dicSettingsOriginal.Clear()
                m_dicSettingsUpdated.Clear()

                If objWebResponse.StatusCode = HttpStatusCode.OK Then
                    objStreamReader = New StreamReader(objWebResponse.GetResponseStream(), Encoding.UTF8)
                    stringResult1 = objStreamReader.ReadToEnd() 'Read contents into the string


                    m_clsMXLogging.UpdateActivityLog(922168, "Getting json settings from stream.", 3, 4)


                    setting = New JsonSerializerSettings
                    setting.Formatting = Newtonsoft.Json.Formatting.None

                    ' Deserializing the body twice gives two separate dictionaries, so edits to
                    ' m_dicSettings do not change m_dicSettingsOriginal. The body is read as a
                    ' flat JSON object mapping each key to a string value.
                    m_dicSettings = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SortedDictionary(Of String, String))(stringResult1)
                    m_dicSettingsOriginal = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SortedDictionary(Of String, String))(stringResult1)

                    objStreamReader.Close()
                    objStreamReader = Nothing

                    For Each objItem In m_dicSettings
                        ' Keys ending in Automation are left out of the log, so script bodies are
                        ' not written there; every other key and value pair is logged.
                        If Not objItem.Key.EndsWith("Automation") Then
                            m_clsMXLogging.UpdateActivityLog(922176, "User Setting Key:=" & objItem.Key.ToString & " Value:=" & objItem.Value.ToString, 4, 4)
                        End If
                        ' Keys are matched case-insensitively by lower-casing, so
                        ' LastShortcutAddTime and lastshortcutaddtime reach the same case. Keys
                        ' with no case here stay only in the dictionaries.
                        Select Case objItem.Key.ToString().ToLower()
                            Case "lastshortcutmodifytimepersonal"
                                ' CDate and CLng throw when a value cannot be converted. That
                                ' exception reaches the general handler, which raises
                                ' LoadSettingsCompleted(False, False, ex) without retrying, after
                                ' earlier keys have already been applied.
                                LastShortcutModifyTimePersonalDB = CDate(objItem.Value)
                            Case "lastshortcutmodifytimecompany"
                                LastShortcutModifyTimeCompanyDB = CDate(objItem.Value)
                            Case "lastshortcutmodifytimetenant"
                                LastShortcutModifyTimeTenantDB = CDate(objItem.Value)
                            Case "lastshortcutmodifytimedivision"
                                LastShortcutModifyTimeDivisionDB = CDate(objItem.Value)
                            Case "lastshortcutmodifytimegroup"
                                LastShortcutModifyTimeGroupDB = CDate(objItem.Value)
                            Case "lastshortcutaddtime"
                                LastShortcutAddTimeUTCmsDB = CLng(objItem.Value)
                            Case "endofdictationautomation"
                                'This property can contain JavaScript.
                                Dim strEndOfDictationAutomation As String = objItem.Value
                                ' Normalizes the script text: characters with codes 145 and 146
                                ' become an apostrophe, 147 and 148 become a double quote, and 160
                                ' becomes an ordinary space. The same five replacements are
                                ' applied to each of the four Automation keys.
                                strEndOfDictationAutomation = strEndOfDictationAutomation.Replace(Chr(160), " ")
                                strEndOfDictationAutomation = strEndOfDictationAutomation.Replace(Chr(145), "'")
                                strEndOfDictationAutomation = strEndOfDictationAutomation.Replace(Chr(146), "'")
                                strEndOfDictationAutomation = strEndOfDictationAutomation.Replace(Chr(147), """"c)
                                strEndOfDictationAutomation = strEndOfDictationAutomation.Replace(Chr(148), """"c)
                                ' The result is stored on m_gtsGroupTriggers. A script missing
                                ' from the reply keeps the value the field held before, which
                                ' LoadSettings resets first.
                                m_gtsGroupTriggers.strEndOfDictationAutomation = strEndOfDictationAutomation
                            Case "startofdictationautomation"
                                'This property can contain JavaScript.
                                Dim strStartOfDictationAutomation As String = objItem.Value
                                strStartOfDictationAutomation = strStartOfDictationAutomation.Replace(Chr(160), " ")
                                strStartOfDictationAutomation = strStartOfDictationAutomation.Replace(Chr(145), "'")
                                strStartOfDictationAutomation = strStartOfDictationAutomation.Replace(Chr(146), "'")
                                strStartOfDictationAutomation = strStartOfDictationAutomation.Replace(Chr(147), """"c)
                                strStartOfDictationAutomation = strStartOfDictationAutomation.Replace(Chr(148), """"c)
                                m_gtsGroupTriggers.strStartOfDictationAutomation = strStartOfDictationAutomation
                            Case "startupautomation"
                                'This property can contain JavaScript.
                                Dim strStartupAutomation As String = objItem.Value
                                strStartupAutomation = strStartupAutomation.Replace(Chr(160), " ")
                                strStartupAutomation = strStartupAutomation.Replace(Chr(145), "'")
                                strStartupAutomation = strStartupAutomation.Replace(Chr(146), "'")
                                strStartupAutomation = strStartupAutomation.Replace(Chr(147), """"c)
                                strStartupAutomation = strStartupAutomation.Replace(Chr(148), """"c)
                                m_gtsGroupTriggers.strStartupAutomation = strStartupAutomation
                            Case "shortcutresultautomation"
                                'This property can contain JavaScript.
                                Dim strShortcutResultAutomation As String = objItem.Value
                                strShortcutResultAutomation = strShortcutResultAutomation.Replace(Chr(160), " ")
                                strShortcutResultAutomation = strShortcutResultAutomation.Replace(Chr(145), "'")
                                strShortcutResultAutomation = strShortcutResultAutomation.Replace(Chr(146), "'")
                                strShortcutResultAutomation = strShortcutResultAutomation.Replace(Chr(147), """"c)
                                strShortcutResultAutomation = strShortcutResultAutomation.Replace(Chr(148), """"c)
                                m_gtsGroupTriggers.strShortcutResultAutomation = strShortcutResultAutomation

                        End Select
                    Next
                    LogLastShortcutModifyTimeInfo()
                    ' The LoadSettingsCompleted arguments are success, then a network-failure
                    ' flag, then any exception; this path reports True, False, Nothing.
                    RaiseEvent LoadSettingsCompleted(True, False, Nothing)
                    m_clsMXLogging.UpdateActivityLog(922169, "Exit", 3, 4)
                    Return True
                Else
                    ' A non-200 reply that did not throw is not retried. The load ends with False,
                    ' False and no exception, and the settings dictionaries stay empty.
                    objWebResponse.Close()
                    objWebResponse = Nothing
                    RaiseEvent LoadSettingsCompleted(False, False, Nothing)
                    m_clsMXLogging.UpdateActivityLog(922170, "Exit", 3, 4)
                    Return False
                End If

            Catch objWebException As WebException
                If objWebException.Response IsNot Nothing Then objWebException.Response.Close()
                'Capture web exceptions caused by the 401 Unauthorized error and other authentication
                'issues. These issues exist outside the ordinary retry attempts for connectivity issues and should not be retried.
                If IsAccountIssue(objWebException) Then
                    ' The flag also stops later loads at the check before the loop, and stops the
                    ' save methods at their next attempt.
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                Else
                    ' The same bound applies as in the saves: with a retry count of 3, the fourth
                    ' failed attempt raises LoadSettingsCompleted(False, True, ex).
                    If byteRetries = m_bytInternetConnectionRetryAttempts Then
                        m_clsMXLogging.UpdateActivityLog(922171, "Network connection issues. All retries failed. " & objWebException.Message.ToString, 1, objWebException, 4)
                        RaiseEvent LoadSettingsCompleted(False, True, objWebException)
                        m_clsMXLogging.UpdateActivityLog(922172, "Exit", 3, 4)
                        Return False
                    End If

                    'Retry the request
                    byteRetries = byteRetries + 1
                    Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(922173, "Network connection issue. Starting retry attempt " & byteRetries & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
                End If
            Catch Exception As Exception
                'A non-web exception occurred
                m_clsMXLogging.UpdateActivityLog(922174, "Error occurred while loading settings. " & Exception.Message.ToString, 1, Exception, 4)
                RaiseEvent LoadSettingsCompleted(False, False, Exception)
                m_clsMXLogging.UpdateActivityLog(922175, "Exit", 3, 4)
                Return False
            Finally
                ' The reader is closed here only when a path left it open, such as an exception
                ' while reading or deserializing; the success path has already closed it and set
                ' it to Nothing.
                If objStreamReader IsNot Nothing Then objStreamReader.Close()
                objStreamReader = Nothing
                If objWebResponse IsNot Nothing Then objWebResponse.Close()
                objWebResponse = Nothing
                objWebRequest = Nothing
            End Try
        End While

        Return False
    End Function

    ''' <summary>
    ''' Returns as soon as the worker thread starts, so True means only that loading began. The
    ''' loaded values and the outcome arrive later through events raised on that worker thread, and
    ''' this method does not wait for it.
    ''' </summary>
    Public Function LoadSettings() As Boolean
        m_clsMXLogging.UpdateActivityLog(920025, "Enter", 3, 4)
        Try
            ' Group triggers are reset on the calling thread before the worker starts, so this
            ' reset cannot overwrite the automation fields the worker assigns.
            ResetGroupTriggers()
            ' IsBackground is not set, so by default this is a foreground thread, which can keep
            ' the process alive until the request and its retries finish.
            Dim objLoadSettingsThread As Thread = New Thread(AddressOf LoadSettingsThreaded)
            objLoadSettingsThread.Start()
            m_clsMXLogging.UpdateActivityLog(920026, "Exit", 3, 4)
            Return True
        Catch Exception As Exception
            m_clsMXLogging.UpdateActivityLog(920027, "Error occurred while starting load settings thread. " & Exception.Message.ToString, 1, Exception, 4)
            m_clsMXLogging.UpdateActivityLog(920370, "Exit", 3, 4)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' With v_blnSaveSynchronously set, the save runs on the caller's thread and finishes before
    ''' this method returns; otherwise it runs on a new thread and this method returns at once.
    ''' Either way the return value is True unless starting or running the save throws here, and the
    ''' result of SaveSettingsThreaded is not passed back.
    ''' </summary>
    Public Function SaveSettings(Optional v_blnSaveSynchronously As Boolean = False) As Boolean
        m_clsMXLogging.UpdateActivityLog(920028, "Enter", 3, 4)
        Try
            If v_blnSaveSynchronously Then
                SaveSettingsThreaded()
            Else
                Dim objSaveSettingsThread As Thread = New Thread(AddressOf SaveSettingsThreaded)
                objSaveSettingsThread.Start()
            End If
            m_clsMXLogging.UpdateActivityLog(920029, "Exit", 3, 4)
            Return True
        Catch Exception As Exception
            ' Only exceptions thrown while starting the thread, or thrown out of a synchronous
            ' save, reach this handler.
            m_clsMXLogging.UpdateActivityLog(920030, "Error occurred while starting save settings thread. " & Exception.Message.ToString, 1, Exception, 4)
            m_clsMXLogging.UpdateActivityLog(920371, "Exit", 3, 4)
            Return False
        End Try
    End Function

#End Region

End Class
