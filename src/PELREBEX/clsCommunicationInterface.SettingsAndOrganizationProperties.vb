' Keeps a user's settings, admin settings and organization properties in memory and exchanges them
' with a REST service through HttpWebRequest calls. All of these calls build the same kind of
' Authorization header and the same timeout. User settings move through three dictionaries.
' UpdateSetting writes m_dicSettings and flags the name in m_dicSettingsUpdated.
' SaveSettingsThreaded then posts every entry that is flagged or differs from
' m_dicSettingsOriginal, and only a "Success" reply copies the sent values into the originals and
' clears their flags. Organization properties are loaded by GET into a working dictionary and an
' original dictionary, and user settings or organization properties are removed by DELETE.
#Region "Imports"

Imports System
Imports System.IO
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports System.Linq
Imports System.Net
Imports System.Runtime.Serialization.Json
Imports System.Security
Imports System.Text
Imports Microsoft.VisualBasic.MsgBoxResult
Imports MXLOGGING
Imports WebSocket4Net
Imports SuperSocket.ClientEngine
Imports System.Threading
Imports System.Data
Imports System.Configuration
Imports RALDEREN
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.Converters
Imports System.Web
Imports Microsoft.ClearScript
Imports Microsoft.ClearScript.V8
#End Region

Partial Public Class clsCommunicationInterface

#Region "Class variable declarations"

#End Region

#Region "Events"

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Posts the pending user settings as one JSON object. It returns True when the server replies
    ''' "Success" or when nothing needs saving. Network failures are retried up to
    ''' m_bytInternetConnectionRetryAttempts more times, so with a value of 2 the request is tried
    ''' at counts 0, 1 and 2, and the third failure ends the call. Any other failure returns False
    ''' at once. Each attempt blocks the calling thread, including the pause between retries.
    ''' </summary>
    Private Function SaveSettingsThreaded() As Boolean

        Dim objHttpWebRequest As HttpWebRequest
        Dim httpResponse As HttpWebResponse = Nothing
        Dim byteFormedSettings() As Byte
        Dim requestDataStream As Stream
        Dim sjsnSetting As KeyValuePair(Of String, String)
        Dim bytRetryCount As Byte
        Dim jsonSettings As String
        ' This is declared outside the retry loop, so entries collected on the first attempt stay
        ' for later attempts. Later passes set the same entries again, because the originals are
        ' only updated after a successful save. Each retry therefore posts the same settings.
        Dim dicSettings As New Dictionary(Of String, String)
        Dim dicConvertedSettings As Dictionary(Of String, String)

        m_clsMXLogging.UpdateActivityLog(922150, "Enter", MXLOGGING.enumLogLevel.DiagnosticInfo) ' Enter

        ' An empty m_dicSettings counts as a successful save and raises no SaveSettingsCompleted
        ' event.
        If m_dicSettings.Count = 0 Then
            m_clsMXLogging.UpdateActivityLog(922151, "No settings found to save.", MXLOGGING.enumLogLevel.DiagnosticInfo)
            Return True
        End If

        ' Once an account problem has been recorded, the save returns False without a request or
        ' an event, which lets the caller tell it apart from the empty case above.
        If m_blnAccountIssueDetected = True Then
            Return False
        End If

        bytRetryCount = 0

        'retry the request on network errors
        While bytRetryCount <= m_bytInternetConnectionRetryAttempts

            Try

                ' A new request is built on every attempt because an HttpWebRequest can be sent
                ' only once. Only the user ID is escaped, so for example a user ID "a b" becomes
                ' "a%20b" in the path.
                objHttpWebRequest = WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & Uri.EscapeDataString(m_strUserID) & "/properties")
                objHttpWebRequest.Method = "POST"

                ' An empty bearer token selects Basic authentication. The bearer form puts the
                ' user ID before the token, joined by a colon.
                If m_strBearerToken <> "" Then
                    objHttpWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    ' Basic credentials are the ASCII bytes of "user:password" in Base64, so user
                    ' "u" with password "p" gives "Basic dTpw". Characters outside ASCII become
                    ' "?" before encoding.
                    objHttpWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If

                objHttpWebRequest.ContentType = "application/json"
                ' HttpWebRequest.Timeout is in milliseconds, so the seconds setting is scaled by
                ' the per-second constant. The limit applies to each attempt on its own, not to
                ' the whole retry sequence.
                objHttpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

                'loop through settings dictionary to retrieve only settings that need to be saved
                dicConvertedSettings = m_dicSettings.ToDictionary(Function(k) k.Key, Function(v) v.Value)

                ' Because the test below joins its parts with Or, every operand is evaluated. The
                ' AndAlso in the middle keeps the original-value lookup from throwing
                ' KeyNotFoundException when the name has no original.
                For Each sjsnSetting In dicConvertedSettings

                    ' A setting is sent when it has no original value, when its value differs from
                    ' the original, or when UpdateSetting flagged it, even if the value is
                    ' unchanged. For example, with original {A=1} and current {A=2, B=x}, both A
                    ' and B are sent. A sent setting has its original overwritten and its flag
                    ' removed only after the server answers "Success", so a failed save sends it
                    ' again next time.
                    If m_dicSettingsOriginal.ContainsKey(sjsnSetting.Key) = False Or _
                        m_dicSettingsOriginal.ContainsKey(sjsnSetting.Key) = True AndAlso m_dicSettingsOriginal(sjsnSetting.Key) <> sjsnSetting.Value Or _
                        m_dicSettingsUpdated.ContainsKey(sjsnSetting.Key) Then

                        'add settings that need to be saved to dics
                        dicSettings(sjsnSetting.Key) = sjsnSetting.Value
                    End If

                Next

                ' Reached when every current value equals its original and nothing is flagged.
                ' This also returns True without raising an event.
                If dicSettings Is Nothing OrElse dicSettings.Count = 0 Then
                    m_clsMXLogging.UpdateActivityLog(922152, "No settings found to save.", MXLOGGING.enumLogLevel.DiagnosticInfo)
                    Return True
                End If

                ' Keys and values are XML-escaped in the posted body only, so a&b is sent as
                ' a&amp;b while dicSettings keeps the plain text for the originals.
                jsonSettings = JsonConvert.SerializeObject(dicSettings.ToDictionary(Function(k) System.Security.SecurityElement.Escape(k.Key), Function(v) System.Security.SecurityElement.Escape(v.Value)))

                'Serialize to the json string that we will transport
                byteFormedSettings = Encoding.UTF8.GetBytes(jsonSettings)

                requestDataStream = objHttpWebRequest.GetRequestStream()
                Try
                    requestDataStream.Write(byteFormedSettings, 0, byteFormedSettings.Length)
                Finally
                    ' The stream is closed even if Write throws, so the request body is finished
                    ' before GetResponse is called.
                    requestDataStream.Close()
                End Try

                m_clsMXLogging.UpdateActivityLog(922153, "Executing POST for saving settings to nVoq", MXLOGGING.enumLogLevel.DiagnosticInfo)
                ' GetResponse throws a WebException for error statuses such as 4xx and 5xx, so
                ' those replies are handled by the catch blocks and never reach the status check
                ' below.
                httpResponse = objHttpWebRequest.GetResponse

                m_clsMXLogging.UpdateActivityLog(922154, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(httpResponse.StatusCode), MXLOGGING.enumLogLevel.DiagnosticInfo) 'Web response Status Code:=
                If httpResponse.StatusCode = HttpStatusCode.OK Then

                    ' The body is read as UTF-8, and the response is closed before the reply is
                    ' judged, so the Finally block finds httpResponse already cleared.
                    Dim responseStreamReader As New StreamReader(httpResponse.GetResponseStream, System.Text.Encoding.UTF8)
                    Dim responseText As String = responseStreamReader.ReadToEnd
                    responseStreamReader.Close()
                    responseStreamReader = Nothing

                    requestDataStream = Nothing
                    byteFormedSettings = Nothing
                    httpResponse.Close()
                    httpResponse = Nothing

                    ' The comparison is exact and case-sensitive. A body of "success", or
                    ' "Success" followed by a line break, is treated as a server error here,
                    ' unlike DeleteSetting, which searches for the word in any case.
                    If responseText = "Success" Then
                        ' Only the posted entries are written to the originals and unflagged. A
                        ' name added to m_dicSettings after the copy was taken keeps its flag. A
                        ' posted name whose value changed in the meantime still differs from its
                        ' new original. Either one is sent on the next save.
                        For Each sjsnSetting In dicSettings
                            'update dictionary holding original setting values
                            UpdateSettingOriginalDictionary(sjsnSetting.Key, sjsnSetting.Value)

                            'remove the setting from the dictionary holding the updated setting values.  Updated setting values are only settings that have changed this session
                            If m_dicSettingsUpdated.ContainsKey(sjsnSetting.Key) = True Then
                                m_dicSettingsUpdated.Remove(sjsnSetting.Key)
                            End If
                        Next
                        m_clsMXLogging.UpdateActivityLog(922155, "Settings saved.", MXLOGGING.enumLogLevel.DiagnosticInfo) ''Settings Saved.
                        ' The second argument is False here and True for server and network
                        ' failures. The third argument carries any exception, and the fourth
                        ' carries the reply text.
                        RaiseEvent SaveSettingsCompleted(True, False, Nothing, responseText)
                        m_clsMXLogging.UpdateActivityLog(922156, "Exit", MXLOGGING.enumLogLevel.DiagnosticInfo) 'Exit
                        Return True
                    Else
                        ' The reply text is logged and handed to SaveSettingsCompleted unchanged,
                        ' and the originals and flags are left as they were.
                        m_clsMXLogging.UpdateActivityLog(922157, "Server error while saving settings: " & responseText, MXLOGGING.enumLogLevel.DiagnosticInfo)  ' Server error while saving settings:
                        RaiseEvent SaveSettingsCompleted(False, True, Nothing, responseText)
                        m_clsMXLogging.UpdateActivityLog(922158, "Exit", MXLOGGING.enumLogLevel.DiagnosticInfo) ' Exit
                        Return False
                    End If

                Else
                    ' A 2xx status other than 200, such as 204 No Content, ends the save with
                    ' False, without raising SaveSettingsCompleted and without a retry.
                    httpResponse.Close()
                    httpResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(922159, "Exit", MXLOGGING.enumLogLevel.DiagnosticInfo) ' Exit
                    Return False
                End If


            Catch objWebEx As WebException

                ' Closing the error response releases its connection before the method retries or
                ' returns.
                If objWebEx.Response IsNot Nothing Then
                    objWebEx.Response.Close()
                End If

                ' Either of these failures sets m_blnAccountIssueDetected and returns without
                ' retrying. After that, every request method in this file returns at once without
                ' contacting the server. Nothing in this file clears the flag. The match is on the
                ' exception's status and the reply's status code.
                If IsAccountIssue(objWebEx) Then 'authentication error, repeating the request will not help
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                Else
                    ' Network error.
                    If bytRetryCount = m_bytInternetConnectionRetryAttempts Then
                        m_clsMXLogging.UpdateActivityLog(922160, "Network connection issues. All retries failed. " & objWebEx.Message.ToString, MXLOGGING.enumLogLevel.Warning, objWebEx) ' Network connection issues. All retries failed.
                        RaiseEvent SaveSettingsCompleted(False, True, objWebEx, "")
                        m_clsMXLogging.UpdateActivityLog(922161, "Exit", MXLOGGING.enumLogLevel.DiagnosticInfo) 'Exit

                        Return False
                    End If
                End If

                bytRetryCount = bytRetryCount + 1S
                ' The pause blocks the calling thread for
                ' m_intInternetConnectionRetryIntervalMilliseconds before the next pass of the
                ' While loop builds a fresh request.
                System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                m_clsMXLogging.UpdateActivityLog(922162, "Network connection issue. Starting retry attempt " & bytRetryCount & " of " & m_bytInternetConnectionRetryAttempts, MXLOGGING.enumLogLevel.DiagnosticInfo) ' Network connection issue. Starting retry attempt

            Catch objException As Exception

                ' Runtime error.
                m_clsMXLogging.UpdateActivityLog(922163, "Error occurred while saving settings. " & objException.Message.ToString, MXLOGGING.enumLogLevel.Warning, objException) ' Error occurred while saving settings.
                ' Failures other than WebException, such as a serialization or stream error, are
                ' not retried. The event reports them with False as its second argument.
                RaiseEvent SaveSettingsCompleted(False, False, objException, "")
                m_clsMXLogging.UpdateActivityLog(922164, "Exit", MXLOGGING.enumLogLevel.DiagnosticInfo) 'Exit
                Return False

            Finally

                ' This block also runs on every Return above. It closes a response only when
                ' reading or handling it failed part way, because the normal paths set
                ' httpResponse to Nothing first.
                If httpResponse IsNot Nothing Then httpResponse.Close()
                httpResponse = Nothing
                objHttpWebRequest = Nothing

            End Try

        End While

        Return False

    End Function

#End Region

#Region "Public methods"

    ''' <summary>
    ''' This deletes one user setting on the server and, on success, removes it from m_dicSettings.
    ''' It returns True only if the OK response body contains "success". Handled 400/401/404
    ''' errors return False, and other web errors are rethrown.
    ''' </summary>
    Public Function DeleteSetting(ByVal v_strSettingName As String) As Boolean

        Dim strResponseText As String = ""
        Dim blnResult As Boolean = False

        m_clsMXLogging.UpdateActivityLog(922283, "Enter", MXLOGGING.enumLogLevel.DiagnosticInfo)

        Try

            ' With the account flag set, the call returns False after the entry log line and
            ' without contacting the server.
            If m_blnAccountIssueDetected = True Then
                Return False
            End If

            ' Only the user ID is escaped. v_strSettingName is appended to the path as given, so
            ' its characters reach the URL unchanged.
            Dim objHttpWebRequest As HttpWebRequest = WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & Uri.EscapeDataString(m_strUserID) & "/properties" & "/" & v_strSettingName)

            objHttpWebRequest.Method = "DELETE"

            If m_strBearerToken <> "" Then
                objHttpWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
            Else
                objHttpWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
            End If

            objHttpWebRequest.Accept = "plain/text"
            objHttpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

            ' This log entry is written before the request is sent, so it also appears when the
            ' delete fails.
            m_clsMXLogging.UpdateActivityLog(922284, "Deleted specific user property for " + v_strSettingName, MXLOGGING.enumLogLevel.DiagnosticInfo) 'Deleted specific user property for

            'Execute the query
            Dim objHttpWebResponse As HttpWebResponse = objHttpWebRequest.GetResponse()

            ' A 2xx status other than 200 skips the body check, leaves m_dicSettings untouched and
            ' returns False.
            If objHttpWebResponse.StatusCode = HttpStatusCode.OK Then
                Dim objStreamReader As New StreamReader(objHttpWebResponse.GetResponseStream, System.Text.Encoding.UTF8)
                strResponseText = objStreamReader.ReadToEnd()

                ' The check is a case-insensitive substring match, so a body of "SUCCESS" or
                ' "Success." both count as a successful delete.
                If strResponseText.ToLower.Contains("success") Then
                    blnResult = True
                End If

                objStreamReader.Close()
                objStreamReader = Nothing
            End If

            objHttpWebResponse.Close()
            objHttpWebResponse = Nothing
            objHttpWebRequest = Nothing

            'Update the dicSettings dictionary
            If blnResult Then
                ' Only m_dicSettings loses the name. Any entries in m_dicSettingsOriginal and
                ' m_dicSettingsUpdated stay, so if the name is set again later, the save compares
                ' it against the old original. Removing a name that is not present changes
                ' nothing.
                m_dicSettings.Remove(v_strSettingName)
            End If

            Return blnResult

        Catch objWebException As WebException
            If objWebException.Response IsNot Nothing Then
                objWebException.Response.Close()
            End If
            If IsAccountIssue(objWebException) Then 'authentication error, repeating the request will not help
                m_blnAccountIssueDetected = True
                RaiseEvent UnauthorizedException()
                Return False
            Else
                '(400) Bad Request
                '(401) Unauthorized
                '(404) Not Found
                If objWebException.Message.Contains("(400)") Then
                    Dim httpResponse As HttpWebResponse = objWebException.Response
                    m_clsMXLogging.UpdateActivityLog(922285, "Could not delete user property invalid property - (400) " & httpResponse.StatusDescription, MXLOGGING.enumLogLevel.DiagnosticInfo)
                ElseIf objWebException.Message.Contains("(401)") Then
                    Dim httpResponse As HttpWebResponse = objWebException.Response
                    m_clsMXLogging.UpdateActivityLog(922286, "This request requires HTTP authentication - (401) " & httpResponse.StatusDescription, MXLOGGING.enumLogLevel.DiagnosticInfo)  'This request requires HTTP authentication - (401) 
                ElseIf objWebException.Message.Contains("(404)") Then
                    Dim httpResponse As HttpWebResponse = objWebException.Response
                    m_clsMXLogging.UpdateActivityLog(922287, "The requested resource is not available - (404) " & httpResponse.StatusDescription, MXLOGGING.enumLogLevel.DiagnosticInfo) 'The requested resource is not available - (404) 
                Else
                    ' Other web errors, including timeouts and 5xx statuses, leave the method as
                    ' exceptions for the caller to handle.
                    Throw objWebException
                End If
            End If

        Catch objException As Exception

            Throw objException
        End Try

        ' Reached only after a logged 400, 401 or 404 error.
        Return False

    End Function

    ''' <summary>
    ''' Reads the in-memory value only and writes it to the trace log. v_strDefault is returned when
    ''' the name is absent, and nothing is fetched from the server.
    ''' </summary>
    Public Function GetSetting(ByVal v_strSettingName As String, ByVal v_strDefault As String) As String

        If m_dicSettings.ContainsKey(v_strSettingName) Then
            m_clsMXLogging.UpdateActivityLog(920375, "Setting " & v_strSettingName & ":=" & m_dicSettings(v_strSettingName), MXLOGGING.enumLogLevel.Trace)
            Return m_dicSettings(v_strSettingName)
        Else
            m_clsMXLogging.UpdateActivityLog(920376, "Setting " & v_strSettingName & " Not found", MXLOGGING.enumLogLevel.Trace)
            Return v_strDefault
        End If

    End Function

    ''' <summary>
    ''' Changes the value only in memory and flags the name, so the next SaveSettingsThreaded sends
    ''' it even if it equals the original. Nothing is sent here, and the call always returns True.
    ''' </summary>
    Public Function UpdateSetting(ByVal v_strSettingName As String, ByVal v_strSettingValue As String) As Boolean

        m_clsMXLogging.UpdateActivityLog(920046, "Enter", MXLOGGING.enumLogLevel.Trace)
        ' The value itself is written to the log at Information level.
        m_clsMXLogging.UpdateActivityLog(920377, "Updating setting:=" & v_strSettingName & "  value:=" & v_strSettingValue, MXLOGGING.enumLogLevel.Information) 'Updating setting:=

        If m_dicSettings.ContainsKey(v_strSettingName) Then
            m_dicSettings.Item(v_strSettingName) = v_strSettingValue
        Else
            m_dicSettings.Add(v_strSettingName, v_strSettingValue)
        End If

        ' Only the presence of the key matters to SaveSettingsThreaded. The stored True is not
        ' read there.
        If m_dicSettingsUpdated.ContainsKey(v_strSettingName) Then
            m_dicSettingsUpdated(v_strSettingName) = True
        Else
            m_dicSettingsUpdated.Add(v_strSettingName, True)
        End If

        m_clsMXLogging.UpdateActivityLog(920047, "Exit", MXLOGGING.enumLogLevel.Trace)

        Return True

    End Function

    ''' <summary>
    ''' Returns the live m_dicSettings instance, not a copy, so a caller's edits change the settings
    ''' directly. Such edits are not flagged, but they are still saved when they differ from the
    ''' originals.
    ''' </summary>
    Public Function GetSettingList() As SortedDictionary(Of String, String)

        Return m_dicSettings

    End Function

    ''' <summary>
    ''' Records the value last confirmed by the server. SaveSettingsThreaded calls it after a
    ''' "Success" reply, and the stored value becomes the baseline for later change detection.
    ''' </summary>
    Private Function UpdateSettingOriginalDictionary(ByVal v_strSettingName As String, ByVal v_strSettingValue As String) As Boolean

        m_clsMXLogging.UpdateActivityLog(920979, "Enter", MXLOGGING.enumLogLevel.Trace)
        m_clsMXLogging.UpdateActivityLog(920980, "Updating setting:=" & v_strSettingName & "  value:=" & v_strSettingValue, MXLOGGING.enumLogLevel.Information) 'Updating setting:=

        If m_dicSettingsOriginal.ContainsKey(v_strSettingName) Then
            m_dicSettingsOriginal.Item(v_strSettingName) = v_strSettingValue
        Else
            m_dicSettingsOriginal.Add(v_strSettingName, v_strSettingValue)
        End If

        m_clsMXLogging.UpdateActivityLog(920981, "Exit", MXLOGGING.enumLogLevel.Trace)

        Return True

    End Function

    ''' <summary>
    ''' Looks up m_dicAdminSettings only and returns v_strDefault when the name is absent. Nothing
    ''' is fetched from the server.
    ''' </summary>
    Public Function GetAdminSetting(ByVal v_strSettingName As String, ByVal v_strDefault As String) As String

        m_clsMXLogging.UpdateActivityLog(921183, "Enter", MXLOGGING.enumLogLevel.Trace)
        'Getting the specified admin setting
        m_clsMXLogging.UpdateActivityLog(921193, "Getting setting:=" & v_strSettingName, MXLOGGING.enumLogLevel.Trace)

        If m_dicAdminSettings.ContainsKey(v_strSettingName) Then
            m_clsMXLogging.UpdateActivityLog(921194, "Setting value:=" & m_dicAdminSettings(v_strSettingName), MXLOGGING.enumLogLevel.Trace) 'Setting value:=
            m_clsMXLogging.UpdateActivityLog(921197, "Exit", MXLOGGING.enumLogLevel.Trace)
            Return m_dicAdminSettings.Item(v_strSettingName)
        Else
            m_clsMXLogging.UpdateActivityLog(921198, "Setting not found", MXLOGGING.enumLogLevel.Trace) 'Setting not found
            m_clsMXLogging.UpdateActivityLog(921195, "Exit", MXLOGGING.enumLogLevel.Trace) 'Exit
            Return v_strDefault
        End If

    End Function

    ''' <summary>
    ''' When m_dicAdminSettings is Nothing, the call changes nothing and still returns True.
    ''' </summary>
    Public Function UpdateAdminSetting(ByVal v_strSettingName As String, ByVal v_strSettingValue As String) As Boolean

        m_clsMXLogging.UpdateActivityLog(921095, "Enter", MXLOGGING.enumLogLevel.Trace) 'Enter
        m_clsMXLogging.UpdateActivityLog(921094, "Updating setting:=" & v_strSettingName & "  value:=" & v_strSettingValue, MXLOGGING.enumLogLevel.Trace) 'Updating setting:=

        If Not m_dicAdminSettings Is Nothing Then
            If m_dicAdminSettings.ContainsKey(v_strSettingName) Then
                m_dicAdminSettings.Item(v_strSettingName) = v_strSettingValue
            Else
                m_dicAdminSettings.Add(v_strSettingName, v_strSettingValue)
            End If

            ' Admin names are flagged in the same m_dicSettingsUpdated used for user settings.
            ' SaveSettingsThreaded walks only m_dicSettings, so the flag leads to a post, and is
            ' cleared, only if m_dicSettings also holds that name.
            If Not m_dicSettingsUpdated Is Nothing Then
                If m_dicSettingsUpdated.ContainsKey(v_strSettingName) Then
                    m_dicSettingsUpdated(v_strSettingName) = True
                Else
                    m_dicSettingsUpdated.Add(v_strSettingName, True)
                End If
            End If
        End If
        m_clsMXLogging.UpdateActivityLog(921093, "Exit", MXLOGGING.enumLogLevel.Trace) 'Exit

        Return True

    End Function

    ''' <summary>
    ''' Mirrors UpdateSettingOriginalDictionary for admin settings, overwriting or adding the
    ''' baseline value in m_dicAdminSettingsOriginal.
    ''' </summary>
    Private Function UpdateAdminSettingOriginalDictionary(ByVal v_strSettingName As String, ByVal v_strSettingValue As String) As Boolean

        m_clsMXLogging.UpdateActivityLog(921062, "Enter", MXLOGGING.enumLogLevel.Trace) 'Enter
        m_clsMXLogging.UpdateActivityLog(921063, "Updating admin setting:=" & v_strSettingName & "  value:=" & v_strSettingValue, MXLOGGING.enumLogLevel.Trace) 'Updating admin setting:=

        If m_dicAdminSettingsOriginal.ContainsKey(v_strSettingName) Then
            m_dicAdminSettingsOriginal.Item(v_strSettingName) = v_strSettingValue
        Else
            m_dicAdminSettingsOriginal.Add(v_strSettingName, v_strSettingValue)
        End If
        m_clsMXLogging.UpdateActivityLog(921064, "Exit", MXLOGGING.enumLogLevel.Trace) 'Exit

        Return True

    End Function

    ''' <summary>
    ''' Like GetSettingList, this returns the live dictionary rather than a copy, with an added log
    ''' entry.
    ''' </summary>
    Public Function ListSettings() As SortedDictionary(Of String, String)

        m_clsMXLogging.UpdateActivityLog(920048, "Getting list of settings.", MXLOGGING.enumLogLevel.DiagnosticInfo)

        Return m_dicSettings

    End Function

    ''' <summary>
    ''' Sends a DELETE for one organization property and returns True only when a 200 reply contains
    ''' "success" in any case. Unlike DeleteSetting, it leaves the cached organization dictionaries
    ''' unchanged, so they still hold the property until GetAdminOrganizationProperties reloads
    ''' them.
    ''' </summary>
    Public Function DeleteOrganizationProperty(ByVal v_strOrganizationID As String, ByVal v_strPropertyName As String) As Boolean

        Dim strResponseText As String = ""
        Dim blnResult As Boolean = False

        Try

            If m_blnAccountIssueDetected = True Then
                Return False
            End If

            ' Neither the organization ID nor the property name is escaped, so both reach the URL
            ' path as given.
            Dim objHttpWebRequest As HttpWebRequest = WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/organizations/" & v_strOrganizationID & "/properties" & "/" & v_strPropertyName)

            objHttpWebRequest.Method = "DELETE"

            If m_strBearerToken <> "" Then
                objHttpWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
            Else
                objHttpWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
            End If

            objHttpWebRequest.Accept = "plain/text"
            objHttpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

            m_clsMXLogging.UpdateActivityLog(921891, "Deleted specific organization property for " + v_strPropertyName, MXLOGGING.enumLogLevel.DiagnosticInfo) 'Deleted specific organization property for

            'Execute the query
            Dim objHttpWebResponse As HttpWebResponse = objHttpWebRequest.GetResponse()

            If objHttpWebResponse.StatusCode = HttpStatusCode.OK Then
                Dim objStreamReader As New StreamReader(objHttpWebResponse.GetResponseStream, System.Text.Encoding.UTF8)
                strResponseText = objStreamReader.ReadToEnd()

                If strResponseText.ToLower.Contains("success") Then
                    blnResult = True
                End If

                objStreamReader.Close()
                objStreamReader = Nothing
            End If

            objHttpWebResponse.Close()
            objHttpWebResponse = Nothing
            objHttpWebRequest = Nothing

            Return blnResult

        Catch objWebException As WebException
            If objWebException.Response IsNot Nothing Then
                objWebException.Response.Close()
            End If
            If IsAccountIssue(objWebException) Then 'authentication error, repeating the request will not help
                m_blnAccountIssueDetected = True
                RaiseEvent UnauthorizedException()
                Return False
            Else
                '(400) Bad Request
                '(401) Unauthorized
                '(404) Not Found
                If objWebException.Message.Contains("(400)") Then
                    Dim httpResponse As HttpWebResponse = objWebException.Response
                    m_clsMXLogging.UpdateActivityLog(921892, "Could not delete organization property invalid property - (400) " & httpResponse.StatusDescription, MXLOGGING.enumLogLevel.DiagnosticInfo) 'Could not delete organization property invalid property - (400) 
                ElseIf objWebException.Message.Contains("(401)") Then
                    Dim httpResponse As HttpWebResponse = objWebException.Response
                    m_clsMXLogging.UpdateActivityLog(921893, "This request requires HTTP authentication - (401) " & httpResponse.StatusDescription, MXLOGGING.enumLogLevel.DiagnosticInfo)  'This request requires HTTP authentication - (401) 
                ElseIf objWebException.Message.Contains("(404)") Then
                    Dim httpResponse As HttpWebResponse = objWebException.Response
                    m_clsMXLogging.UpdateActivityLog(921894, "The requested resource is not available - (404) " & httpResponse.StatusDescription, MXLOGGING.enumLogLevel.DiagnosticInfo) 'The requested resource is not available - (404) 
                Else
                    Throw objWebException
                End If
            End If

        Catch objException As Exception

            Throw objException

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Fetches all properties of an organization and replaces both cached dictionaries on a 200
    ''' reply. It returns m_dicOrganizationProperties itself, so the caller shares the cached
    ''' instance. After a handled 400 or 401, or a 2xx other than 200, the field is returned as it
    ''' was before the call.
    ''' </summary>
    Public Function GetAdminOrganizationProperties(ByVal v_groupID As String) As ConcurrentDictionary(Of String, String)

        Dim strResponseText As String = ""
        Dim httpResponse As HttpWebResponse
        Dim joAllOrgProps As Newtonsoft.Json.Linq.JObject = Nothing

        Try

            ' While the account flag is set, a new empty dictionary is returned, not the cached
            ' one.
            If m_blnAccountIssueDetected = True Then
                Return New ConcurrentDictionary(Of String, String)
            End If

            ' v_groupID is placed in the path without escaping.
            Dim objHttpWebRequest As HttpWebRequest = WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/organizations/" & v_groupID & "/properties")

            objHttpWebRequest.Method = "GET"

            If m_strBearerToken <> "" Then
                objHttpWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
            Else
                objHttpWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
            End If

            objHttpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
            objHttpWebRequest.Accept = "application/json"

            m_clsMXLogging.UpdateActivityLog(921314, "Retrieve Organization properties for " + v_groupID, MXLOGGING.enumLogLevel.DiagnosticInfo) 'Retrieve Organization properties for 

            'Execute the query
            httpResponse = objHttpWebRequest.GetResponse()

            If httpResponse.StatusCode = HttpStatusCode.OK Then
                Dim objStreamReader As New StreamReader(httpResponse.GetResponseStream, System.Text.Encoding.UTF8)
                strResponseText = objStreamReader.ReadToEnd()

                ' The old instances are replaced, not emptied. Any dictionary a caller received
                ' from an earlier call keeps its contents.

                Dim dicNewProperties As ConcurrentDictionary(Of String, String) = JsonConvert.DeserializeObject(Of ConcurrentDictionary(Of String, String))(strResponseText)
                ' The body is parsed twice, so the working and original dictionaries are separate
                ' objects and a change to one does not show in the other. The body must be a flat
                ' JSON object. A nested object or array as a value makes deserialization throw,
                ' and the general catch rethrows it.
                Dim dicNewPropertiesOriginal As ConcurrentDictionary(Of String, String) = JsonConvert.DeserializeObject(Of ConcurrentDictionary(Of String, String))(strResponseText)
                ' Both fields are assigned only after both parses succeed, so a body that fails to
                ' parse leaves the previous pair in place.
                m_dicOrganizationProperties = dicNewProperties
                m_dicOrganizationPropertiesOriginal = dicNewPropertiesOriginal

                objStreamReader.Close()
                objStreamReader = Nothing

            End If

            httpResponse.Close()
            httpResponse = Nothing
            objHttpWebRequest = Nothing

        Catch objWebException As WebException

            If objWebException.Response IsNot Nothing Then
                objWebException.Response.Close()
            End If
            If IsAccountIssue(objWebException) Then 'authentication error, repeating the request will not help
                m_blnAccountIssueDetected = True
                RaiseEvent UnauthorizedException()
                Return New ConcurrentDictionary(Of String, String)
            Else
                '(400) Bad Request
                '(401) Unauthorized
                If objWebException.Message.Contains("(400)") Then
                    httpResponse = objWebException.Response
                    m_clsMXLogging.UpdateActivityLog(921315, "Could not retrieve organization properties - (400) " & httpResponse.StatusDescription, MXLOGGING.enumLogLevel.DiagnosticInfo) 'Could not retrieve organization properties - (400) 
                ElseIf objWebException.Message.Contains("(401)") Then
                    httpResponse = objWebException.Response
                    m_clsMXLogging.UpdateActivityLog(921316, "This request requires HTTP authentication - (401) " & httpResponse.StatusDescription, MXLOGGING.enumLogLevel.DiagnosticInfo)  'This request requires HTTP authentication - (401) 
                Else
                    Throw objWebException
                End If
            End If
        Catch objException As Exception

            Throw objException
        End Try

        Return m_dicOrganizationProperties
    End Function

    ''' <summary>
    ''' Fetches one organization property and returns the parsed JSON object. It returns Nothing
    ''' when the account flag is set, when the status is a 2xx other than 200, or after a handled
    ''' 400, 401 or 404. The group ID and property name go into the path without escaping.
    ''' </summary>
    Public Function GetAdminSingleOrganizationProperties(ByVal v_groupID As String, ByVal v_propertyName As String) As Newtonsoft.Json.Linq.JObject

        Dim strResponseText As String = ""
        Dim httpResponse As HttpWebResponse
        Dim joSingleOrgProp As Newtonsoft.Json.Linq.JObject = Nothing

        Try

            If m_blnAccountIssueDetected = True Then
                Return Nothing
            End If

            Dim objHttpWebRequest As HttpWebRequest = WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/organizations/" & v_groupID & "/properties/" & v_propertyName)

            objHttpWebRequest.Method = "GET"

            If m_strBearerToken <> "" Then
                objHttpWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
            Else
                objHttpWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
            End If

            objHttpWebRequest.Accept = "application/json"
            objHttpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

            m_clsMXLogging.UpdateActivityLog(921317, "Retrieve specific organization property for " + v_propertyName, MXLOGGING.enumLogLevel.DiagnosticInfo) 'Retrieve specific organization property for 

            'Execute the query
            httpResponse = objHttpWebRequest.GetResponse()

            If httpResponse.StatusCode = HttpStatusCode.OK Then
                Dim objStreamReader As New StreamReader(httpResponse.GetResponseStream, System.Text.Encoding.UTF8)
                strResponseText = objStreamReader.ReadToEnd()

                ' Deserialize the JSON to a JObject
                ' Create a JsonSerializerSettings object and set the Formatting property to Formatting.None
                Dim settings As New JsonSerializerSettings()
                settings.Formatting = Formatting.None

                ' DeserializeObject returns Object here, and the result is converted to JObject on
                ' assignment. A body that is not a JSON object throws, and the general catch
                ' rethrows it.
                joSingleOrgProp = JsonConvert.DeserializeObject(strResponseText, GetType(JObject))

                objStreamReader.Close()
                objStreamReader = Nothing

            End If

            httpResponse.Close()
            httpResponse = Nothing
            objHttpWebRequest = Nothing

        Catch objWebException As WebException

            If objWebException.Response IsNot Nothing Then
                objWebException.Response.Close()
            End If
            If IsAccountIssue(objWebException) Then 'authentication error, repeating the request will not help
                m_blnAccountIssueDetected = True
                RaiseEvent UnauthorizedException()
                Return Nothing
            Else
                '(400) Bad Request
                '(401) Unauthorized
                '(404) Not Found
                If objWebException.Message.Contains("(400)") Then
                    httpResponse = objWebException.Response
                    m_clsMXLogging.UpdateActivityLog(921318, "Could not retrieve organization property invalid property - (400) " & httpResponse.StatusDescription, MXLOGGING.enumLogLevel.DiagnosticInfo) 'Could not retrieve organization property invalid property - (400) 
                ElseIf objWebException.Message.Contains("(401)") Then
                    httpResponse = objWebException.Response
                    m_clsMXLogging.UpdateActivityLog(921319, "This request requires HTTP authentication - (401) " & httpResponse.StatusDescription, MXLOGGING.enumLogLevel.DiagnosticInfo)  'This request requires HTTP authentication - (401) 
                ElseIf objWebException.Message.Contains("(404)") Then
                    httpResponse = objWebException.Response
                    m_clsMXLogging.UpdateActivityLog(921320, "The requested resource is not available - (404) " & httpResponse.StatusDescription, MXLOGGING.enumLogLevel.DiagnosticInfo) 'The requested resource is not available - (404) 
                Else
                    Throw objWebException
                End If
            End If
        Catch objException As Exception

            Throw objException
        End Try

        Return joSingleOrgProp
    End Function

#End Region

End Class
