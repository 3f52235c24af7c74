Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports MXLOGGING
Imports System.Xml
Imports System.Security

Partial Public Class clsCommunicationInterface

#Region "Organization Shortcut Functions"
    ''' <summary>
    ''' deletes a user shortcut from nVoq
    ''' </summary>
    ''' <param name="v_strUserName">the user name to delete the shortcut from</param>
    ''' <param name="v_intShortcutID">id of the shortcut to delete</param>
    ''' <returns>true if successful, otherwise false</returns>
    ''' <remarks></remarks>
    Public Function DeleteUserShortcut(v_strUserName As String, v_intShortcutID As Integer) As Boolean
        m_clsMXLogging.UpdateActivityLog(921467, "Enter", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)

        ' A known account problem makes the request pointless, so this returns False without
        ' contacting the server.
        If m_blnAccountIssueDetected Then
            Return False
        End If

        'make single Web request
        Dim objWebResponse As HttpWebResponse = Nothing
        Dim objWebRequest As HttpWebRequest

        'variable for the number of web request attempts for failed web requests due to internet connection issues
        Dim bytNumOfWebRequestAttempts As Byte = 0

        'variable for the response text
        Dim strResponseText As String = ""

        Dim obj As New clsOrganizationShortcut

        Dim blnReturnValue As Boolean = False

        ' Makes up to m_bytInternetConnectionRetryAttempts + 1 attempts. For example, 3 retries
        ' gives 4 requests and 3 sleeps. The counter never passes the limit, because the catch
        ' returns once it equals the limit and only increments below it, so a Byte limit of 255
        ' does not overflow.
        While bytNumOfWebRequestAttempts <= m_bytInternetConnectionRetryAttempts
            'at top of loop create web request
            Try
                'create Web request
                objWebRequest = CType(HttpWebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & System.Uri.EscapeDataString(v_strUserName) & "/shortcuts/" & v_intShortcutID.ToString), HttpWebRequest)
                'set web header method for the DELETE command
                objWebRequest.Method = "DELETE"

                'add content headers
                If m_strBearerToken <> "" Then
                    ' A non-empty bearer token always wins over the password. The header value
                    ' joins the user ID and token with a colon, and the password is not sent.
                    objWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    ' ASCII encoding turns any character outside ASCII in the user ID or password
                    ' into '?', so the encoded credentials then differ from the originals.
                    objWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(ASCIIEncoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If

                ' Int16 times an Integer constant is computed as Integer, so this cannot overflow.
                ' For example, 30 seconds becomes 30000 ms.
                objWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND     'convert to milliseconds
                objWebRequest.Accept = "application/json"

                m_clsMXLogging.UpdateActivityLog(921468, "Executing Delete User shortcut from nVoq", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)

                'execute DELETE Web request
                objWebResponse = CType(objWebRequest.GetResponse(), HttpWebResponse)

                'get web response status
                m_clsMXLogging.UpdateActivityLog(921469, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objWebResponse.StatusCode), LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)

                ' GetResponse throws WebException for HTTP error statuses such as 404 or 500.
                ' Those reach the WebException catch and are retried like network failures. Only
                ' 200 counts as success here, so another success code such as 204 returns False.
                If objWebResponse.StatusCode = HttpStatusCode.OK Then
                    'web request successful so save true as return value

                    blnReturnValue = True
                Else
                    'web request not successful so EXIT

                    objWebResponse.Close()
                    objWebResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(921470, "Exit", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                    Return blnReturnValue
                End If

                'EXIT
                m_clsMXLogging.UpdateActivityLog(921471, "Exit", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                objWebResponse.Close()  'end the response
                objWebResponse = Nothing
                ' The response is closed before returning so the connection is released for later
                ' requests.
                Return blnReturnValue
            Catch ex As WebException
                If ex.Response IsNot Nothing Then
                    ex.Response.Close()
                End If
                ' A TLS channel failure or a 401 is treated as an account problem rather than a
                ' network one, since retrying would fail the same way.
                If IsAccountIssue(ex) Then
                    'key exception indicating account is disabled or some other account issue detected that is not likely related to internet connection issues in that retries would not succeed

                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    ' Setting the flag makes this and GetUserShortcutHistory return at once on
                    ' every later call, without sending a request.
                    Return False            'no need to retry Web request if account not authorized
                End If

                'WebException error occurred so test to see if should retry web request

                If bytNumOfWebRequestAttempts = m_bytInternetConnectionRetryAttempts Then
                    'max number of web request attempts have occurred, so log error and exit
                    m_clsMXLogging.UpdateActivityLog(921473, "Network connection issues. All retries failed. " & ex.Message.ToString, LoggingLevel.Exceptions, ex, SimpleDCServiceComponent.ClientInteractive)
                    m_clsMXLogging.UpdateActivityLog(921472, "Exit", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                    Return blnReturnValue
                Else
                    'perform retry, so increment retry count and sleep then try again

                    bytNumOfWebRequestAttempts += 1S
                    ' Sleep blocks the calling thread. For example, 3 retries at 2000 ms hold it
                    ' for 6 seconds plus the request timeouts.
                    Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(921474, "Network connection issue. Starting retry attempt " & bytNumOfWebRequestAttempts & " of " & m_bytInternetConnectionRetryAttempts, LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                End If
            Catch ex As Exception
                'exit
                m_clsMXLogging.UpdateActivityLog(921475, "Error occurred while deleting user shortcut to nVoq. " & ex.Message.ToString, LoggingLevel.Exceptions, ex, SimpleDCServiceComponent.ClientInteractive)
                m_clsMXLogging.UpdateActivityLog(921476, "Exit", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                ' Any exception other than WebException is not retried; the method returns False
                ' at once.
                Return blnReturnValue
            Finally
                ' The response is closed here too, so it is released on the exception paths as
                ' well.
                If objWebResponse IsNot Nothing Then
                    objWebResponse.Close()
                End If
                objWebResponse = Nothing
                objWebRequest = Nothing
            End Try
        End While

        Return blnReturnValue
    End Function

    ''' <summary>
    ''' gets the user shortcut history from nVoq
    ''' </summary>
    ''' <param name="v_strUserName">the user name to get the user shortcut history from</param>
    ''' <param name="v_intShortcutID">the shortcut id to get histories for</param>
    ''' <returns>a list of organization shortcut versions</returns>
    ''' <remarks></remarks>
    Public Function GetUserShortcutHistory(v_strUserName As String, v_intShortcutID As Integer) As List(Of clsOrganizationShortcutVersion)
        ' Mirrors DeleteUserShortcut. The only differences are that it uses GET with a "/history"
        ' path and that the failure result is Nothing rather than False.
        m_clsMXLogging.UpdateActivityLog(921477, "Enter", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)

        ' A known account problem returns an empty list here. The later failure paths return
        ' Nothing, so callers can tell the two cases apart.
        If m_blnAccountIssueDetected Then
            Return New List(Of clsOrganizationShortcutVersion)
        End If

        Dim objWebResponse As HttpWebResponse = Nothing
        Dim objWebRequest As HttpWebRequest
        Dim strResponseText As String = ""          'variable for return text from Web transaction call
        ' Stays Nothing on every failure path after the account check. Callers must test for
        ' Nothing before using the result.
        Dim lstResponse As List(Of clsOrganizationShortcutVersion) = Nothing

        'variable for the number of web request attempts for failed web requests due to internet connection issues
        Dim bytNumOfWebRequestAttempts As Byte = 0

        ' Same retry pattern as DeleteUserShortcut: limit + 1 attempts, with a sleep between them.
        While bytNumOfWebRequestAttempts <= m_bytInternetConnectionRetryAttempts
            'at top of loop create web request
            Try
                'create Web request
                objWebRequest = CType(HttpWebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & System.Uri.EscapeDataString(v_strUserName) & "/shortcuts/" & v_intShortcutID & "/history"), HttpWebRequest)
                'set web header method for the GET command
                objWebRequest.Method = "GET"

                'add content headers
                If m_strBearerToken <> "" Then
                    objWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    objWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(ASCIIEncoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If

                objWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND     'convert to milliseconds
                objWebRequest.Accept = "application/json"

                m_clsMXLogging.UpdateActivityLog(921478, "Executing GET for organization shortcut history from nVoq", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)

                'execute GET Web request
                objWebResponse = CType(objWebRequest.GetResponse(), HttpWebResponse)

                'get web response status
                m_clsMXLogging.UpdateActivityLog(921479, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objWebResponse.StatusCode), LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)

                ' Deserialization runs only on 200. If the body is the JSON literal null,
                ' lstResponse is Nothing even though the request succeeded.
                If objWebResponse.StatusCode = HttpStatusCode.OK Then
                    'web request successful so get the response and parse to supported type

                    Dim objStreamReader As StreamReader = New StreamReader(objWebResponse.GetResponseStream, System.Text.Encoding.UTF8)
                    ' The body is always decoded as UTF-8, whatever charset the server declares.
                    strResponseText = objStreamReader.ReadToEnd
                    'Deserialize the response text to a .Net object
                    lstResponse = JsonConvert.DeserializeObject(Of List(Of clsOrganizationShortcutVersion))(strResponseText)
                    objStreamReader.Close()
                    objStreamReader = Nothing
                Else
                    'web request not successful so EXIT
                    objWebResponse.Close()
                    objWebResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(921480, "Exit", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                    Return lstResponse
                End If

                'EXIT
                m_clsMXLogging.UpdateActivityLog(921426, "Exit", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                objWebResponse.Close()  'end the response
                objWebResponse = Nothing
                Return lstResponse
            Catch ex As WebException
                If ex.Response IsNot Nothing Then
                    ex.Response.Close()
                End If
                If IsAccountIssue(ex) Then
                    'key exception indicating account is disabled or some other account issue detected that is not likely related to internet connection issues in that retries would not succeed

                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    ' Returns Nothing here, because no response was parsed before the 401 or TLS
                    ' failure.
                    Return lstResponse            'no need to retry Web request if account not authorized
                End If

                'WebException error occurred so test to see if should retry web request

                If bytNumOfWebRequestAttempts = m_bytInternetConnectionRetryAttempts Then
                    'max number of web request attempts have occurred, so log error and exit

                    m_clsMXLogging.UpdateActivityLog(921482, "Network connection issues. All retries failed. " & ex.Message.ToString, LoggingLevel.Exceptions, ex, SimpleDCServiceComponent.ClientInteractive)
                    m_clsMXLogging.UpdateActivityLog(921483, "Exit", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                    Return lstResponse
                Else
                    'perform retry, so increment retry count and sleep then try again

                    bytNumOfWebRequestAttempts += 1S
                    Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(921484, "Network connection issue. Starting retry attempt " & bytNumOfWebRequestAttempts & " of " & m_bytInternetConnectionRetryAttempts, LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                End If
            Catch ex As Exception
                'exit
                m_clsMXLogging.UpdateActivityLog(921485, "Error occurred while loading user shortcut history from nVoq. " & ex.Message.ToString, LoggingLevel.Exceptions, ex, SimpleDCServiceComponent.ClientInteractive)
                m_clsMXLogging.UpdateActivityLog(921486, "Exit", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                Return lstResponse
            Finally
                If objWebResponse IsNot Nothing Then
                    objWebResponse.Close()
                End If
                objWebResponse = Nothing
                objWebRequest = Nothing
            End Try
        End While

        Return lstResponse
    End Function

#End Region

#Region "Get Dictations Functions"
    ''' <summary>
    ''' get the dictations from nVoq
    ''' </summary>
    ''' <param name="v_datStartDate">the start date to search dictations from</param>
    ''' <param name="v_datEndDate">the end date to search dictations up to</param>
    ''' <param name="v_blnStandardDictationOnly">true if only want to get standard dictations only, this would be all with source_type=12 or a priority flag in the metadata.  If v_blnStandardDictationOnly, v_blnReturnFrontEndJobsOnly and v_blnReturnAllJobs are all left false then no dictations are returned.  The user and date range parameters always apply as well.</param>
    ''' <param name="v_blnReturnFrontEndJobsOnly">true if only want to get front end jobs only, these are the dictations which have word audio markers.  The user and date range parameters always apply as well.</param>
    ''' <param name="v_blnReturnAllJobs">true to return all dictations regardless of their type</param>
    ''' <param name="v_blnCurrentAccountOnly">true to only get the dictations of the current account</param>
    ''' <returns>the list of dictations</returns>
    ''' <remarks></remarks>
    Public Function GetDictations(v_datStartDate As Date, v_datEndDate As Date, v_blnStandardDictationOnly As Boolean, v_blnReturnFrontEndJobsOnly As Boolean, v_blnReturnAllJobs As Boolean, v_blnCurrentAccountOnly As Boolean) As List(Of clsDictations)
        ' The current-account queries use m_strUserID, not a caller-supplied user name. Without
        ' v_blnCurrentAccountOnly, the query is not scoped to one account.
        m_clsMXLogging.UpdateActivityLog(922111, "Enter", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)

        'make single Web request
        Dim objWebResponse As HttpWebResponse = Nothing
        Dim objWebRequest As HttpWebRequest

        'variable for the number of web request attempts for failed web requests
        Dim bytNumOfWebRequestAttempts As Byte = 0      'variable to store number of web request attempts

        Dim arrReturnValue(0) As String
        Dim aobjGetDictationResponse As New List(Of clsDictations)

        'get the start and end dates in the correct format as shown below: 04-23-2018 08:36:28 -0500
        Dim strStartDate As String = SecurityElement.Escape(Format(v_datStartDate, "MM-dd-yyyy HH:mm:ss"))
        ' The dates are sent as month-day-year with a 24-hour clock, for example 04-23-2018
        ' 08:36:28. Escape leaves this format unchanged, since it has no XML special characters.
        Dim strEndDate As String = SecurityElement.Escape(Format(v_datEndDate, "MM-dd-yyyy HH:mm:ss"))
        ' If finding the offset fails, the error is only logged and both dates are sent without an
        ' offset.
        Try
            'get current time zone offset such as -0500
            Dim strTimeZoneOffset As String = System.TimeZoneInfo.Local.GetUtcOffset(v_datStartDate).ToString
            ' TimeSpan.ToString gives "-05:00:00" for UTC-5. Dropping the last 3 characters gives
            ' "-05:00", and removing the colon gives "-0500". A positive offset such as 5:30 comes
            ' out as "0530", with no plus sign.
            strTimeZoneOffset = strTimeZoneOffset.Substring(0, strTimeZoneOffset.Length - 3)
            strTimeZoneOffset = strTimeZoneOffset.Replace(":", "")

            'concatenate time zone offset to get full date parameters
            strEndDate = strEndDate & " " & strTimeZoneOffset
            ' The offset is taken for the start date only and appended to both dates. A range that
            ' crosses a daylight-saving change therefore sends the start date's offset with the
            ' end date as well.
            strStartDate = strStartDate & " " & strTimeZoneOffset
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(922149, "Error occurred setting time zone for get dictations. " & ex.Message.ToString, LoggingLevel.Exceptions, ex, SimpleDCServiceComponent.ClientInteractive)
        End Try

        ' Same retry pattern as the other calls: limit + 1 attempts. Every WebException is retried
        ' here, including a 401.
        While bytNumOfWebRequestAttempts <= m_bytInternetConnectionRetryAttempts
            'at top of loop create web request
            Try
                'create Web request

                If (v_blnStandardDictationOnly Or v_blnReturnFrontEndJobsOnly) And v_blnReturnAllJobs = False Then
                    'query by itemType, the client filters the dictation types client side

                    'create web request with account user name and query for specific transaction types
                    If v_blnCurrentAccountOnly Then
                        ' The user ID is escaped first and then lowercased, so "John.Doe" is sent
                        ' as "john.doe". Lowercasing also changes percent-escape hex digits, which
                        ' does not change their meaning.
                        objWebRequest = DirectCast(HttpWebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & System.Uri.EscapeDataString(m_strUserID).ToString.ToLower & "/transactions?startDate=" & strStartDate & "&endDate=" & strEndDate & "&itemType=dictation"), HttpWebRequest)
                    Else
                        objWebRequest = DirectCast(HttpWebRequest.Create(m_strServerURL & "/SCVmcServices/rest/transactions?startDate=" & strStartDate & "&endDate=" & strEndDate & "&itemType=dictation"), HttpWebRequest)
                    End If
                Else
                    'query for all dictations

                    If v_blnCurrentAccountOnly Then
                        ' With v_blnReturnAllJobs set, or with no filter flag set at all, the
                        ' query has no itemType. Every transaction in the range is fetched; with
                        ' no flag set the filter below then keeps none of them.
                        objWebRequest = DirectCast(HttpWebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & System.Uri.EscapeDataString(m_strUserID).ToString.ToLower & "/transactions?startDate=" & strStartDate & "&endDate=" & strEndDate), HttpWebRequest)
                    Else
                        objWebRequest = DirectCast(HttpWebRequest.Create(m_strServerURL & "/SCVmcServices/rest/transactions?startDate=" & strStartDate & "&endDate=" & strEndDate), HttpWebRequest)
                    End If
                End If


                'set web header method for the GET command
                objWebRequest.Method = "GET"

                'add content headers
                If m_strBearerToken <> "" Then
                    objWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    objWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(ASCIIEncoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                objWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND     'convert to milliseconds
                objWebRequest.Accept = "application/json"

                m_clsMXLogging.UpdateActivityLog(922102, "Executing GET for getting dictations from nVoq", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)

                'execute GET Web request
                objWebResponse = DirectCast(objWebRequest.GetResponse(), HttpWebResponse)

                'get transaction web response status
                m_clsMXLogging.UpdateActivityLog(922103, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objWebResponse.StatusCode), LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)

                ' Error statuses throw from GetResponse before this check, so this Else only sees
                ' non-error statuses other than 200.
                If objWebResponse.StatusCode = HttpStatusCode.OK Then
                    'web request successful so get response
                    'create new StreamReader object for reading response
                    Dim objStreamReader As New StreamReader(objWebResponse.GetResponseStream(), System.Text.Encoding.UTF8)
                    Dim strResponseText As String

                    ' The body is always decoded as UTF-8, whatever charset the server declares.
                    strResponseText = objStreamReader.ReadToEnd
                    Dim aobjDictationList As List(Of clsDictations) = JsonConvert.DeserializeObject(Of List(Of clsDictations))(strResponseText)
                    objStreamReader.Close()
                    objStreamReader = Nothing

                    'get result and filter the dictations
                    ReDim arrReturnValue(0)
                    Dim intResultIndex As Integer = 0
                    ' Each dictation is added at most once, because the checks are ElseIf.
                    ' ReturnAll wins, then the standard test, then the front-end test. A standard
                    ' dictation is one whose metadata contains "source_type=12" or equals exactly
                    ' "priority=false" or "priority=true". A front-end job is one whose
                    ' wordAudioMarkers is not the empty JSON array "[]".
                    For Each clsDictationModel As clsDictations In aobjDictationList
                        If v_blnReturnAllJobs Then
                            aobjGetDictationResponse.Add(clsDictationModel)
                        ElseIf v_blnStandardDictationOnly And (clsDictationModel.metadata.Contains("source_type=12") Or clsDictationModel.metadata = "priority=false" Or clsDictationModel.metadata = "priority=true") Then      '7.2.6 added the priority types which do not set source_type=12

                            aobjGetDictationResponse.Add(clsDictationModel)
                        ElseIf v_blnReturnFrontEndJobsOnly And clsDictationModel.wordAudioMarkers <> "[]" Then
                            'front end jobs are those which have word audio markers
                            aobjGetDictationResponse.Add(clsDictationModel)
                        End If
                    Next
                Else
                    'web request not successful so EXIT

                    objWebResponse.Close()
                    m_clsMXLogging.UpdateActivityLog(922104, "Exit", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                    ' Returns the list created at the start. It is empty unless an earlier attempt
                    ' filled it.
                    Return aobjGetDictationResponse
                End If

                'EXIT
                m_clsMXLogging.UpdateActivityLog(922105, "Exit", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                objWebResponse.Close()  'end the response
                Return aobjGetDictationResponse
            Catch ex As System.Net.WebException
                If ex.Response IsNot Nothing Then
                    ex.Response.Close()
                End If
                'WebException error occurred so test to see if should retry web request

                If bytNumOfWebRequestAttempts = m_bytInternetConnectionRetryAttempts Then
                    'max number of web request attempts have occurred, so log error and exit
                    m_clsMXLogging.UpdateActivityLog(922106, "Network connection issues. All retries failed. " & ex.Message.ToString, LoggingLevel.Exceptions, ex, SimpleDCServiceComponent.ClientInteractive)
                    m_clsMXLogging.UpdateActivityLog(922107, "Exit", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                    Return aobjGetDictationResponse
                Else
                    'perform retry, so increment retry count and sleep then try again
                    bytNumOfWebRequestAttempts += 1S
                    Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(922108, "Network connection issue. Starting retry attempt " & bytNumOfWebRequestAttempts & " of " & m_bytInternetConnectionRetryAttempts, LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                End If
            Catch ex As Exception
                'exit
                m_clsMXLogging.UpdateActivityLog(922109, "Error occurred while getting dictations from nVoq. " & ex.Message.ToString, LoggingLevel.Exceptions, ex, SimpleDCServiceComponent.ClientInteractive)
                m_clsMXLogging.UpdateActivityLog(922110, "Exit", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                Return aobjGetDictationResponse
            Finally
                If objWebResponse IsNot Nothing Then
                    objWebResponse.Close()
                End If
                objWebResponse = Nothing
                objWebRequest = Nothing
            End Try
        End While

        Return aobjGetDictationResponse
    End Function

    ''' <summary>
    ''' get dictation audio from nVoq
    ''' </summary>
    ''' <param name="v_strAudioURL">the audio URL of the dictation</param>
    ''' <returns>byte array in MP3 format</returns>
    ''' <remarks></remarks>
    Public Function GetDictationAudio(v_strAudioURL As String) As Byte()
        ' v_strAudioURL is appended directly to m_strServerURL, so it must be a path on that same
        ' server, not a full URL.
        m_clsMXLogging.UpdateActivityLog(922112, "Enter", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)

        'make single Web request
        Dim objWebResponse As HttpWebResponse = Nothing
        Dim objWebRequest As HttpWebRequest

        'variable for the number of web request attempts for failed web requests
        Dim bytNumOfWebRequestAttempts As Byte = 0      'variable to store number of web request attempts

        ' Any failure returns this initial one-element array, a single zero byte, rather than
        ' Nothing or an empty array. Callers must check the length or content to tell failure from
        ' audio.
        Dim byteReturnValue(0) As Byte

        ' Same retry pattern: limit + 1 attempts. A WebException thrown partway through reading
        ' the stream also triggers a full re-download.
        While bytNumOfWebRequestAttempts <= m_bytInternetConnectionRetryAttempts
            'at top of loop create web request
            Try
                'create Web request
                objWebRequest = CType(HttpWebRequest.Create(m_strServerURL & v_strAudioURL), HttpWebRequest)
                'set web header method for the GET command
                objWebRequest.Method = "GET"

                'add content headers
                If m_strBearerToken <> "" Then
                    objWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    objWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(ASCIIEncoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                objWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND     'convert to milliseconds
                objWebRequest.Accept = "application/xml"

                m_clsMXLogging.UpdateActivityLog(922113, "Executing GET for getting dictation audio from nVoq", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)

                'execute GET Web request
                objWebResponse = CType(objWebRequest.GetResponse(), HttpWebResponse)

                'get transaction web response status
                m_clsMXLogging.UpdateActivityLog(922114, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objWebResponse.StatusCode), LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)

                If objWebResponse.StatusCode = HttpStatusCode.OK Then
                    'web request successful so get response and copy it to the return array

                    Dim byteBuffer(1024) As Byte                'buffer to store response output as it comes in
                    Dim objMemoryStream As New MemoryStream     'Create a memory stream to hold the output
                    Dim objStream As Stream = Nothing           'Create a Stream object to hold the output from the Web request
                    'Use the ResponseStream property from the WebResponse to read the content that was returned
                    objStream = objWebResponse.GetResponseStream()
                    ' VB array bounds are inclusive, so byteBuffer holds 1025 bytes. Read can
                    ' return fewer bytes than requested, so the loop runs until Read returns 0,
                    ' which marks the end of the stream.
                    Dim intNumBytesRead As Integer = objStream.Read(byteBuffer, 0, byteBuffer.Length)

                    'write info to memory stream
                    While (intNumBytesRead > 0)
                        objMemoryStream.Write(byteBuffer, 0, intNumBytesRead)
                        intNumBytesRead = objStream.Read(byteBuffer, 0, byteBuffer.Length)
                    End While

                    objMemoryStream.Flush()
                    objMemoryStream.Close()

                    ' MemoryStream.ToArray still works after Close, so taking the bytes after
                    ' closing is valid.
                    byteReturnValue = objMemoryStream.ToArray      'returns the memory stream content as a byte array for us
                Else
                    'web request not successful so EXIT

                    objWebResponse.Close()
                    m_clsMXLogging.UpdateActivityLog(922115, "Exit", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                    Return byteReturnValue
                End If

                'EXIT
                m_clsMXLogging.UpdateActivityLog(922116, "Exit", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                ' Only the response is closed. objStream comes from the response and is closed
                ' along with it.
                objWebResponse.Close()  'end the response
                Return byteReturnValue
            Catch ex As System.Net.WebException
                If ex.Response IsNot Nothing Then
                    ex.Response.Close()
                End If
                'WebException error occurred so test to see if should retry web request

                If bytNumOfWebRequestAttempts = m_bytInternetConnectionRetryAttempts Then
                    'max number of web request attempts have occurred, so log error and exit
                    m_clsMXLogging.UpdateActivityLog(922117, "Network connection issues. All retries failed. " & ex.Message.ToString, LoggingLevel.Exceptions, ex, SimpleDCServiceComponent.ClientInteractive)
                    m_clsMXLogging.UpdateActivityLog(922118, "Exit", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                    Return byteReturnValue
                Else
                    'perform retry, so increment retry count and sleep then try again
                    bytNumOfWebRequestAttempts += 1S
                    Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(922119, "Network connection issue. Starting retry attempt " & bytNumOfWebRequestAttempts & " of " & m_bytInternetConnectionRetryAttempts, LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                End If
            Catch ex As Exception
                'exit
                m_clsMXLogging.UpdateActivityLog(922120, "Error occurred while getting dictation audio from nVoq. " & ex.Message.ToString, LoggingLevel.Exceptions, ex, SimpleDCServiceComponent.ClientInteractive)
                m_clsMXLogging.UpdateActivityLog(922121, "Exit", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                Return byteReturnValue
            Finally
                If objWebResponse IsNot Nothing Then
                    objWebResponse.Close()
                End If
                objWebResponse = Nothing
                objWebRequest = Nothing
            End Try
        End While

        Return byteReturnValue
    End Function

    ''' <summary>
    ''' get the dictation substituted text from nVoq.  This is the XML content linking the word markers with time values.
    ''' </summary>
    ''' <param name="v_strSubstitutedTextURL">the URL substituted text for calling the web service</param>
    ''' <returns>the substituted text as a string value</returns>
    ''' <remarks></remarks>
    Public Function GetDictationSubstitutedText(v_strSubstitutedTextURL As String) As String
        ' v_strSubstitutedTextURL is appended directly to m_strServerURL, so it must be a path on
        ' that server.
        m_clsMXLogging.UpdateActivityLog(922122, "Enter", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)

        'make single Web request
        Dim objWebResponse As HttpWebResponse = Nothing
        Dim objWebRequest As HttpWebRequest

        'variable for the number of web request attempts for failed web requests
        Dim bytNumOfWebRequestAttempts As Byte = 0      'variable to store number of web request attempts

        Dim byteReturnValue(0) As Byte
        ' An empty string is what callers receive when the status is not 200 or all retries fail.
        Dim strReturnValue As String = ""

        ' Same retry pattern: limit + 1 attempts, sleeping
        ' m_intInternetConnectionRetryIntervalMilliseconds between them.
        While bytNumOfWebRequestAttempts <= m_bytInternetConnectionRetryAttempts
            'at top of loop create web request
            Try
                'create Web request
                objWebRequest = CType(HttpWebRequest.Create(m_strServerURL & v_strSubstitutedTextURL), HttpWebRequest)
                'set web header method for the GET command
                objWebRequest.Method = "GET"

                'add content headers
                If m_strBearerToken <> "" Then
                    objWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    objWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(ASCIIEncoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                objWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND     'convert to milliseconds
                objWebRequest.Accept = "application/xml"

                m_clsMXLogging.UpdateActivityLog(922123, "Executing GET for getting dictation substituted text from nVoq", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)

                'execute GET Web request
                objWebResponse = CType(objWebRequest.GetResponse(), HttpWebResponse)

                'get transaction web response status
                m_clsMXLogging.UpdateActivityLog(922124, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objWebResponse.StatusCode), LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)

                If objWebResponse.StatusCode = HttpStatusCode.OK Then
                    'web request successful so read the response text

                    Dim responseStream As New StreamReader(objWebResponse.GetResponseStream(), System.Text.Encoding.UTF8)
                    ' The XML is returned as raw text decoded as UTF-8 and is not parsed here.
                    ' Callers must parse it themselves.
                    strReturnValue = responseStream.ReadToEnd()         'set the return value for XML substituted text
                    responseStream.Close()
                    responseStream = Nothing
                Else
                    'web request not successful so EXIT

                    objWebResponse.Close()
                    m_clsMXLogging.UpdateActivityLog(922125, "Exit", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                    Return strReturnValue
                End If

                'EXIT
                m_clsMXLogging.UpdateActivityLog(922126, "Exit", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                objWebResponse.Close()  'end the response
                Return strReturnValue
            Catch ex As System.Net.WebException
                If ex.Response IsNot Nothing Then
                    ex.Response.Close()
                End If
                'WebException error occurred so test to see if should retry web request

                If bytNumOfWebRequestAttempts = m_bytInternetConnectionRetryAttempts Then
                    'max number of web request attempts have occurred, so log error and exit
                    m_clsMXLogging.UpdateActivityLog(922127, "Network connection issues. All retries failed. " & ex.Message.ToString, LoggingLevel.Exceptions, ex, SimpleDCServiceComponent.ClientInteractive)
                    m_clsMXLogging.UpdateActivityLog(922128, "Exit", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                    Return strReturnValue
                Else
                    'perform retry, so increment retry count and sleep then try again

                    bytNumOfWebRequestAttempts += 1S
                    Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(922129, "Network connection issue. Starting retry attempt " & bytNumOfWebRequestAttempts & " of " & m_bytInternetConnectionRetryAttempts, LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                End If
            Catch ex As Exception
                'exit
                m_clsMXLogging.UpdateActivityLog(922130, "Error occurred while getting dictation substituted text from nVoq. " & ex.Message.ToString, LoggingLevel.Exceptions, ex, SimpleDCServiceComponent.ClientInteractive)
                m_clsMXLogging.UpdateActivityLog(922131, "Exit", LoggingLevel.Low_Activity, SimpleDCServiceComponent.ClientInteractive)
                Return ""
            Finally
                If objWebResponse IsNot Nothing Then
                    objWebResponse.Close()
                End If
                objWebResponse = Nothing
                objWebRequest = Nothing
            End Try
        End While

        Return strReturnValue
    End Function

#End Region

End Class
