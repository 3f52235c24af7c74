Option Explicit On
Option Strict On

Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports MXLOGGING
Imports Newtonsoft.Json

Imports SuperSocket.ClientEngine
Imports WebSocket4Net
Imports RALDEREN
Imports Microsoft.ClearScript

Partial Public Class clsCommunicationInterface

#Region "Member Variables And Events"

#End Region

#Region "User Shortcut Subs"

    ''' <summary>
    ''' Searches and returns a complete user shortcut list from the nVoq server.
    ''' </summary>
    ''' <param name="v_strUserName">User for whom the shortcut list is loaded.</param>
    ''' <remarks> Implemented In Releases 6.1.5
    ''' ''' </remarks>
    Public Function SearchAccountShortcuts(v_strUserName As String) As List(Of clsShortcutsAndFolders.clsShortcut)
        ' This method always requests show=only and returns clsShortcutsAndFolders.clsShortcut
        ' items. GetUserShortcutList sends the same request with a chosen level and returns
        ' clsOrganizationShortcut items.
        m_clsMXLogging.UpdateActivityLog(921912, "Enter", 3)

        'if there is an account issue detected with the classes current account. Then immediately return from here.
        If (m_blnAccountIssueDetected) Then Return New List(Of clsShortcutsAndFolders.clsShortcut)

        'declare web request and response objects
        Dim WebRequestNQConnect As HttpWebRequest
        Dim WebResponseNQConnect As HttpWebResponse = Nothing

        'declare and initialize other needed variables
        Dim bytWebRequestIteration As Byte = 0
        Dim strJSONData As String = ""
        Dim shtShortcut As New clsSearchOrganizationShortcut
        ' Every failure path returns this list while it is still empty, so a failed request looks
        ' the same to the caller as an account with no shortcuts.
        Dim arrShortcutList As New List(Of clsShortcutsAndFolders.clsShortcut) ' temp list for saving JSON

        ' The counter runs from 0 through m_bytInternetConnectionRetryAttempts inclusive, so a
        ' setting of 3 allows up to 4 requests with 3 sleeps between them. With a 30 second
        ' timeout and a 2000 ms interval, one call can block for about 4 x 30 + 3 x 2 = 126
        ' seconds.
        Do While bytWebRequestIteration <= m_bytInternetConnectionRetryAttempts
            Try

                ' A new HttpWebRequest is built on every attempt because one cannot be sent again
                ' after GetResponse. Uri.EscapeDataString keeps the user name inside one path
                ' segment, so "a b@c" becomes "a%20b%40c".
                WebRequestNQConnect = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & Uri.EscapeDataString(v_strUserName) & "/shortcuts?show=only"), HttpWebRequest)

                'Load the web request.
                With WebRequestNQConnect
                    'Load required header information
                    .Method = "GET"
                    'Add authorization token
                    If m_strBearerToken <> "" Then
                        ' Whenever a token is set, the bearer form is used and the password is
                        ' ignored. The user ID and token are joined by a colon.
                        .Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                    Else
                        ' Basic credentials are the Base64 of "userID:password", so "user:pw"
                        ' becomes "dXNlcjpwdw==". Encoding.ASCII turns any non-ASCII character
                        ' into "?" before encoding.
                        .Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                    End If
                    ' The setting is in seconds and Timeout takes milliseconds, so 30 becomes
                    ' 30000. The largest Short, 32767, times 1000 still fits in an Integer.
                    .Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                    .Accept = "application/json"
                End With

                'get response from nVoq
                m_clsMXLogging.UpdateActivityLog(921913, "Executing GET For Search User Shortcut List from nVoq", 3)
                WebResponseNQConnect = DirectCast(WebRequestNQConnect.GetResponse, HttpWebResponse)

                m_clsMXLogging.UpdateActivityLog(921914, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(WebResponseNQConnect.StatusCode), 3)
                ' GetResponse throws for 4xx and 5xx, so the Else branch only sees other non-error
                ' statuses such as 204. It returns the empty list without retrying.
                If WebResponseNQConnect.StatusCode = HttpStatusCode.OK Then
                    'Retrieve the returned data
                    Dim JSONDataReader As New StreamReader(WebResponseNQConnect.GetResponseStream, System.Text.Encoding.UTF8)
                    strJSONData = JSONDataReader.ReadToEnd()

                    ' DeserializeObject gives Nothing for an empty body or the literal null, and
                    ' that Nothing is returned to the caller in place of a list.
                    arrShortcutList = JsonConvert.DeserializeObject(Of List(Of clsShortcutsAndFolders.clsShortcut))(strJSONData)
                    'In the list of shortcuts remove all that are the type html
                    If (arrShortcutList IsNot Nothing) Then
                        ' The loop runs backwards so RemoveAt does not shift items not yet
                        ' checked. The comparison ignores case, so "HTML" and "Html"
                        ' are removed too.
                        For i = arrShortcutList.Count - 1 To 0 Step -1
                            If String.Equals(arrShortcutList(i).QuickTypeName, "html", StringComparison.OrdinalIgnoreCase) Then
                                arrShortcutList.RemoveAt(i)
                            End If
                        Next
                    End If


                    JSONDataReader.Close()
                    JSONDataReader = Nothing

                    m_clsMXLogging.UpdateActivityLog(921915, "Exit.", 3)

                Else 'Return response status code is not ok, terminate the call
                    WebResponseNQConnect.Close()
                    WebResponseNQConnect = Nothing

                    m_clsMXLogging.UpdateActivityLog(921916, "Exit", 3)
                    Return arrShortcutList
                End If

                m_clsMXLogging.UpdateActivityLog(921917, "Exit", 3)

                WebResponseNQConnect.Close()
                WebResponseNQConnect = Nothing
                Return arrShortcutList

            Catch e As WebException
                If e.Response IsNot Nothing Then e.Response.Close()
                ' Only a TLS channel failure or a 401 reply counts as an account issue, and the match is
                ' on the status, not the message text. Every other WebException goes on to the retry
                ' path below. That includes HTTP errors such as 404 or 500, which GetResponse
                ' throws rather than returns.
                If IsAccountIssue(e) Then
                    ' The flag is set before the event is raised, so a handler already sees the
                    ' account as failed. From here on every shortcut method returns its empty
                    ' result without sending a request.
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return arrShortcutList
                End If

                'check if retry attempts have been exhausted.
                If bytWebRequestIteration = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(921918, "Network connection issues. All retries failed. " & e.Message.ToString, 1, e)
                    m_clsMXLogging.UpdateActivityLog(921919, "Exit", 3)
                    Return arrShortcutList
                End If

                'Still have retry attempts to perform. so sleep for a while.
                bytWebRequestIteration += CType(1, Byte)
                Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                m_clsMXLogging.UpdateActivityLog(921920, "Network connection issue. Starting retry attempt " & bytWebRequestIteration & " of " & m_bytInternetConnectionRetryAttempts, 3)

            Catch ex As Exception
                m_clsMXLogging.UpdateActivityLog(921921, "Error occurred while searching user shortcuts from nVoq. " & ex.Message.ToString, 1, ex)
                m_clsMXLogging.UpdateActivityLog(921922, "Exit", 3)
                Return arrShortcutList
            Finally
                If WebResponseNQConnect IsNot Nothing Then WebResponseNQConnect.Close()
                WebResponseNQConnect = Nothing
                WebRequestNQConnect = Nothing
            End Try
        Loop

        Return arrShortcutList
    End Function

    ''' <summary>
    ''' Loads and returns a complete user shortcut list from the nVoq server.
    ''' </summary>
    ''' <param name="v_strUserName">User for whom the shortcut list is loaded.</param>
    ''' <param name="v_olUserLevel">Level of shortcuts to retrieve.</param>
    ''' <remarks></remarks>
    Public Function GetUserShortcutList(v_strUserName As String, v_olUserLevel As OrganizationLevel) As List(Of clsOrganizationShortcut)
        m_clsMXLogging.UpdateActivityLog(921432, "Enter", 3)

        'if there is an account issue detected with the classes current account. Then immediately return from here.
        If (m_blnAccountIssueDetected) Then Return New List(Of clsOrganizationShortcut)

        'declare web request and response objects
        Dim WebRequestNQConnect As HttpWebRequest
        Dim WebResponseNQConnect As HttpWebResponse = Nothing

        'declare and initialize other needed variables
        Dim bytWebRequestIteration As Byte = 0
        Dim strJSONData As String = ""
        Dim shtShortcut As New clsOrganizationShortcut
        Dim arrShortcutList As New List(Of clsOrganizationShortcut) ' temp list for saving JSON

        Do While bytWebRequestIteration <= m_bytInternetConnectionRetryAttempts
            Try
                Dim strUserLevel As String = ""
                ' Any OrganizationLevel other than these three leaves strUserLevel empty, so the
                ' request goes out with "show=" and no value.
                Select Case v_olUserLevel
                    Case OrganizationLevel.only
                        strUserLevel = "only"
                    Case OrganizationLevel.below
                        strUserLevel = "below"
                    Case OrganizationLevel.above
                        strUserLevel = "above"
                End Select
                WebRequestNQConnect = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & Uri.EscapeDataString(v_strUserName) & "/shortcuts?show=" & strUserLevel), HttpWebRequest)

                'Load the web request.
                With WebRequestNQConnect
                    'Load required header information
                    .Method = "GET"
                    'Add authorization token
                    If m_strBearerToken <> "" Then
                        .Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                    Else
                        .Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                    End If
                    .Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                    .Accept = "application/json"
                End With

                'get response from nVoq
                m_clsMXLogging.UpdateActivityLog(921433, "Executing GET User Shortcut List from nVoq", 3)
                WebResponseNQConnect = DirectCast(WebRequestNQConnect.GetResponse, HttpWebResponse)

                m_clsMXLogging.UpdateActivityLog(921434, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(WebResponseNQConnect.StatusCode), 3)
                If WebResponseNQConnect.StatusCode = HttpStatusCode.OK Then
                    'Retrieve the returned data
                    Dim JSONDataReader As New StreamReader(WebResponseNQConnect.GetResponseStream, System.Text.Encoding.UTF8)
                    strJSONData = JSONDataReader.ReadToEnd()

                    arrShortcutList = JsonConvert.DeserializeObject(Of List(Of clsOrganizationShortcut))(strJSONData)
                    'In the list of shortcuts remove all that are the type html
                    If (arrShortcutList IsNot Nothing) Then
                        For i = arrShortcutList.Count - 1 To 0 Step -1
                            If String.Equals(arrShortcutList(i).quickTypeName, "html", StringComparison.OrdinalIgnoreCase) Then
                                arrShortcutList.RemoveAt(i)
                            End If
                        Next
                    End If


                    JSONDataReader.Close()
                    JSONDataReader = Nothing

                    m_clsMXLogging.UpdateActivityLog(921435, "Exit.", 3)

                Else 'Return response status code is not ok, terminate the call
                    WebResponseNQConnect.Close()
                    WebResponseNQConnect = Nothing

                    m_clsMXLogging.UpdateActivityLog(921436, "Exit", 3)
                    Return arrShortcutList
                End If

                m_clsMXLogging.UpdateActivityLog(921437, "Exit", 3)

                WebResponseNQConnect.Close()
                WebResponseNQConnect = Nothing
                Return arrShortcutList

            Catch e As WebException
                If e.Response IsNot Nothing Then e.Response.Close()
                ' Same rule as in SearchAccountShortcuts: on a TLS channel failure or a 401 the flag
                ' is set and the empty list is returned without retrying.
                If IsAccountIssue(e) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return arrShortcutList
                End If

                'check if retry attempts have been exhausted.
                If bytWebRequestIteration = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(921438, "Network connection issues. All retries failed. " & e.Message.ToString, 1, e)
                    m_clsMXLogging.UpdateActivityLog(921439, "Exit", 3)
                    Return arrShortcutList
                End If

                'Still have retry attempts to perform. so sleep for a while.
                bytWebRequestIteration += CType(1, Byte)
                Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                m_clsMXLogging.UpdateActivityLog(921440, "Network connection issue. Starting retry attempt " & bytWebRequestIteration & " of " & m_bytInternetConnectionRetryAttempts, 3)

            Catch ex As Exception
                m_clsMXLogging.UpdateActivityLog(921441, "Error occurred while loading user shortcuts from nVoq. " & ex.Message.ToString, 1, ex)
                m_clsMXLogging.UpdateActivityLog(921442, "Exit", 3)
                Return arrShortcutList
            Finally
                If WebResponseNQConnect IsNot Nothing Then WebResponseNQConnect.Close()
                WebResponseNQConnect = Nothing
                WebRequestNQConnect = Nothing
            End Try
        Loop

        Return arrShortcutList
    End Function

    ''' <summary>
    ''' Loads a user shortcut from the the nVoq server.
    ''' </summary>
    ''' <param name="v_strUserName">User whose's shortcut is to be retrieved</param>
    ''' <param name="v_intShortcutID">Desired shortcut ID</param>
    Public Function GetUserShortcut(v_strUserName As String, ByVal v_intShortcutID As Integer) As clsOrganizationShortcut
        m_clsMXLogging.UpdateActivityLog(921443, "Enter", 3)

        'if there is an account issue detected with the classes current account. Then immediately return from here.
        If (m_blnAccountIssueDetected) Then Return New clsOrganizationShortcut

        'declare web request and response objects
        Dim WebRequestNQConnect As HttpWebRequest
        Dim WebResponseNQConnect As HttpWebResponse = Nothing

        'declare and initialize other needed variables
        Dim bytWebRequestIteration As Byte = 0
        Dim strJSONData As String = ""
        ' Every failure path returns this freshly constructed shortcut rather than Nothing. Only a
        ' 200 response replaces it.
        Dim shtShortcut As New clsOrganizationShortcut
        Dim blnGetSuccessful As Boolean = False


        Do While bytWebRequestIteration <= m_bytInternetConnectionRetryAttempts
            Try
                'create web request object to connect
                WebRequestNQConnect = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & Uri.EscapeDataString(v_strUserName) & "/shortcuts/" & v_intShortcutID.ToString), HttpWebRequest)

                'Load the web request.
                With WebRequestNQConnect
                    'Load required header information
                    .Method = "GET"
                    'Add authorization token
                    If m_strBearerToken <> "" Then
                        .Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                    Else
                        .Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))

                    End If
                    .Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                    .Accept = "application/json"
                End With

                'get response from nVoq
                m_clsMXLogging.UpdateActivityLog(921444, "Executing GET for organization shortcut from nVoq", 3)
                WebResponseNQConnect = DirectCast(WebRequestNQConnect.GetResponse, HttpWebResponse)

                m_clsMXLogging.UpdateActivityLog(921445, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(WebResponseNQConnect.StatusCode), 3)
                If WebResponseNQConnect.StatusCode = HttpStatusCode.OK Then
                    'Retrieve the returned data
                    Dim JSONDataReader As New StreamReader(WebResponseNQConnect.GetResponseStream, System.Text.Encoding.UTF8)
                    strJSONData = JSONDataReader.ReadToEnd()

                    ' An empty body or the literal null makes this Nothing, which is then returned
                    ' as the result.
                    shtShortcut = CType(JsonConvert.DeserializeObject(strJSONData, GetType(clsOrganizationShortcut)), clsOrganizationShortcut)

                    JSONDataReader.Close()
                    JSONDataReader = Nothing
                Else 'Return response status code is not ok, terminate the call
                    WebResponseNQConnect.Close()
                    WebResponseNQConnect = Nothing

                    m_clsMXLogging.UpdateActivityLog(921446, "Exit", 3)
                    Return shtShortcut
                End If

                m_clsMXLogging.UpdateActivityLog(921386, "Exit", 3)

                WebResponseNQConnect.Close()
                WebResponseNQConnect = Nothing
                Return shtShortcut

            Catch e As WebException
                If e.Response IsNot Nothing Then e.Response.Close()
                ' On a TLS channel failure or a 401 the new, unfilled shortcut is returned and no
                ' retry is made.
                If IsAccountIssue(e) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return shtShortcut
                End If

                'check if retry attempts have been exhausted.
                If bytWebRequestIteration = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(921447, "Network connection issues. All retries failed. " & e.Message.ToString, 1, e)
                    m_clsMXLogging.UpdateActivityLog(921448, "Exit", 3)
                    Return shtShortcut
                End If

                'Still have retry attempts to perform. so sleep for a while.
                bytWebRequestIteration += CType(1, Byte)
                Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                m_clsMXLogging.UpdateActivityLog(921449, "Network connection issue. Starting retry attempt " & bytWebRequestIteration & " of " & m_bytInternetConnectionRetryAttempts, 3)

            Catch ex As Exception
                m_clsMXLogging.UpdateActivityLog(921450, "Error occurred while loading user shortcut from nVoq. " & ex.Message.ToString, 1, ex)
                m_clsMXLogging.UpdateActivityLog(921451, "Exit", 3)
                Return shtShortcut
            Finally
                If WebResponseNQConnect IsNot Nothing Then WebResponseNQConnect.Close()
                WebResponseNQConnect = Nothing
                WebRequestNQConnect = Nothing
            End Try

        Loop

        Return shtShortcut
    End Function

    ''' <summary>
    ''' Saves a user shortcut to the nVoq server.
    ''' </summary>
    ''' <param name="v_strUserName">User for whom shortcut is being created.</param>
    ''' <param name="v_strSpokenForm">User's spoken form. Must be unique.</param>
    ''' <param name="v_strWrittenForm">User defined writtenform.</param>
    ''' <param name="v_strDescription">User defined description.</param>
    ''' <param name="v_strArguments">Shortcut arguments.</param>
    ''' <param name="v_strOrganizationName">Name of the user's organization [nVoq defined].</param>
    ''' <param name="v_blnActive">True if the shortcut is active.</param>
    ''' <param name="v_blnVisible">True if the shortcut is visible.</param>
    ''' <param name="v_blnVoiceEnabled">True if the shortcut is voice enabled.</param>
    ''' <param name="v_intParentID">ID of the parent folder.</param>
    ''' <param name="v_shtType">The shortcut type.</param>
    ''' <remarks></remarks>
    Public Function SaveUserShortcut(v_strUserName As String, v_strSpokenForm As String, v_strWrittenForm As String, v_strDescription As String, _
                                     v_strArguments As String, v_strOrganizationName As String, v_blnActive As Boolean, v_blnVisible As Boolean, v_blnVoiceEnabled As Boolean, v_intParentID As Integer, _
                                     v_shtType As Short, v_strInternalNotes As String, v_lstAlternates As List(Of clsShortcutAlternate)) As Integer
        m_clsMXLogging.UpdateActivityLog(921452, "Enter", 3)

        'if there is an account issue detected with the classes current account. Then immediately return from here.
        If (m_blnAccountIssueDetected) Then Return 0

        'declare web request and response objects
        Dim WebRequestNQConnect As HttpWebRequest
        Dim WebResponseNQConnect As HttpWebResponse = Nothing

        'declare and initialize other needed variables
        Dim strJSONData As String = ""
        Dim shtShortcut As clsOrganizationShortcut = Nothing
        Dim shtShortcutHolder As clsOrganizationShortcutReturnData = Nothing
        Dim ShtShortcut1 As New clsOrganizationShortcut
        Dim intNewID As Integer = 0
        Dim bytWebRequestIteration As Byte = 0

        ' Each attempt rebuilds the request and resends the whole POST body, so up to
        ' m_bytInternetConnectionRetryAttempts + 1 POSTs can be made.
        Do While bytWebRequestIteration <= m_bytInternetConnectionRetryAttempts
            ' Only this method lower-cases the user name in the URL, so "AbC" posts to the path
            ' for "abc".
            Try
                'create web request
                WebRequestNQConnect = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & Uri.EscapeDataString(v_strUserName.ToLower) & "/shortcuts"), HttpWebRequest)

                'Load the web request.
                With WebRequestNQConnect
                    'Load required header information
                    .Method = "POST"
                    'Add authorization token
                    If m_strBearerToken <> "" Then
                        .Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                    Else
                        .Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                    End If
                    .Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                    .ContentType = "application/json"
                    .Accept = "application/json"
                End With

                Dim strQuickTypeName As String = ""
                ' A type not listed here, such as 14 or anything above 19, leaves quickTypeName
                ' empty in the uploaded JSON. Types 3, 4 and 5 all upload as "Keyboard", so which
                ' one was used is not sent.
                Select Case v_shtType
                    Case 0
                        strQuickTypeName = "HTML"
                    Case 1
                        strQuickTypeName = "Template"
                    Case 2
                        strQuickTypeName = "Insert"
                    Case 3, 4, 5
                        strQuickTypeName = "Keyboard"
                    Case 6
                        strQuickTypeName = "Open File"
                    Case 7
                        strQuickTypeName = "Open Web"
                    ' Here only type 10 has its written form passed through WrapWithComments. The
                    ' other Workflow types are sent as given.
                    Case 10
                        strQuickTypeName = "Workflow"
                        If bytWebRequestIteration = 0 Then v_strWrittenForm = WrapWithComments(v_strWrittenForm)
                    Case 8, 9, 11, 12, 13, 15, 16, 17, 18, 19
                        strQuickTypeName = "Workflow"
                End Select


                'We have a confirmed new shortcut. Now save it to nVoq server to be synchronized
                'Create the shortcut to upload
                ShtShortcut1.quickTypeName = strQuickTypeName
                ShtShortcut1.spokenForm = v_strSpokenForm
                ShtShortcut1.writtenForm = v_strWrittenForm
                ShtShortcut1.description = v_strDescription
                ShtShortcut1.applicationParameters = v_strArguments
                ShtShortcut1.ownerName = v_strOrganizationName
                ShtShortcut1.active = v_blnActive
                ShtShortcut1.visible = v_blnVisible
                ShtShortcut1.voiceEnabled = v_blnVoiceEnabled
                ShtShortcut1.parentId = v_intParentID
                ' ownerType is always "user", while ownerName comes from v_strOrganizationName.
                ShtShortcut1.ownerType = "user"
                ShtShortcut1.internalNotes = v_strInternalNotes

                'Upload the shortcut
                strJSONData = JsonConvert.SerializeObject(ShtShortcut1)

                ' The body goes out as UTF-8 bytes to match the JSON content type. The stream is
                ' closed before GetResponse so the whole body is handed over before the response
                ' is awaited.
                Dim byteArray() As Byte = Encoding.UTF8.GetBytes(strJSONData)
                Dim dataStream As Stream = WebRequestNQConnect.GetRequestStream()
                Try
                    dataStream.Write(byteArray, 0, byteArray.Length)
                Finally
                    dataStream.Close()
                End Try

                m_clsMXLogging.UpdateActivityLog(921453, "Executing POST for organization shortcut to nVoq", 3)
                WebResponseNQConnect = DirectCast(WebRequestNQConnect.GetResponse, HttpWebResponse)

                m_clsMXLogging.UpdateActivityLog(921454, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(WebResponseNQConnect.StatusCode), 3)
                ' Creation counts only with 201 Created. A 200 OK or any other status returns 0.
                If WebResponseNQConnect.StatusCode = HttpStatusCode.Created Then
                    'Retrieve the returned data
                    Dim JSONDataReader As New StreamReader(WebResponseNQConnect.GetResponseStream, System.Text.Encoding.UTF8)
                    strJSONData = JSONDataReader.ReadToEnd()

                    shtShortcutHolder = CType(JsonConvert.DeserializeObject(strJSONData, GetType(clsOrganizationShortcutReturnData)), clsOrganizationShortcutReturnData)
                    ' The new ID comes from the response body. Every failure path returns 0, so 0
                    ' means nothing was created.
                    intNewID = shtShortcutHolder.id

                    JSONDataReader.Close()
                    JSONDataReader = Nothing

                Else 'Return response status code is not ok, terminate the call
                    WebResponseNQConnect.Close()
                    WebResponseNQConnect = Nothing

                    m_clsMXLogging.UpdateActivityLog(921455, "Exit", 3)
                    Return intNewID
                End If

                m_clsMXLogging.UpdateActivityLog(921456, "Exit", 3)

                WebResponseNQConnect.Close()
                WebResponseNQConnect = Nothing
                Return intNewID

            Catch e As WebException
                If e.Response IsNot Nothing Then e.Response.Close()
                ' On a TLS channel failure or a 401 the method returns 0 at once, with no retry.
                If IsAccountIssue(e) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return intNewID
                End If

                'check if retry attempts have been exhausted.
                If bytWebRequestIteration = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(921457, "Network connection issues. All retries failed. " & e.Message.ToString, 1, e)
                    m_clsMXLogging.UpdateActivityLog(921458, "Exit", 3)
                    Return intNewID
                End If

                'Still have retry attempts to perform. so sleep for a while.
                bytWebRequestIteration += CType(1, Byte)
                Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                m_clsMXLogging.UpdateActivityLog(921459, "Network connection issue. Starting retry attempt " & bytWebRequestIteration & " of " & m_bytInternetConnectionRetryAttempts, 3)

            Catch ex As Exception
                m_clsMXLogging.UpdateActivityLog(921460, "Error occurred while saving user shortcut to nVoq. " & ex.Message.ToString, 1, ex)
                m_clsMXLogging.UpdateActivityLog(921461, "Exit", 3)
                Return intNewID
            Finally
                If WebResponseNQConnect IsNot Nothing Then WebResponseNQConnect.Close()
                WebResponseNQConnect = Nothing
                WebRequestNQConnect = Nothing
            End Try
        Loop

        Return intNewID
    End Function

    ''' <summary>
    ''' Updates a user shortcut on the nVoq server
    ''' </summary>
    ''' <param name="v_strUserName">Name of the user whose shortcut is being updated.</param>
    ''' <param name="v_intShortcutID">ID of the shortcut being updated.</param>
    ''' <param name="v_strSpokenForm">User's spoken form. Must be unique.</param>
    ''' <param name="v_strWrittenForm">User defined writtenform.</param>
    ''' <param name="v_strDescription">User defined description.</param>
    ''' <param name="v_strArguments">Shortcut arguments.</param>
    ''' <param name="v_blnActive">True if the shortcut is active.</param>
    ''' <param name="v_blnVisible">True if the shortcut is visible.</param>
    ''' <param name="v_blnVoiceEnabled">True if the shortcut is voice enabled.</param>
    ''' <param name="v_intParentID">Parent folder ID of the shortcut.</param>
    ''' <param name="v_shtType">Short that identifies the type of the shortcut.</param>
    ''' <remarks></remarks>
    Public Function UpdateUserShortcut(v_strUserName As String, v_intShortcutID As Integer, v_strSpokenForm As String, v_strWrittenForm As String, v_strDescription As String, v_strArguments As String, _
                                       v_strOwnerID As String, v_blnActive As Boolean, v_blnVisible As Boolean, v_blnVoiceEnabled As Boolean, v_intParentID As Integer, v_shtType As Short, v_strInternalNote As String, _
                                       v_lstAlternates As List(Of clsShortcutAlternate)) As Boolean
        m_clsMXLogging.UpdateActivityLog(921462, "Enter", 3)

        'if there is an account issue detected with the classes current account. Then immediately return from here.
        If (m_blnAccountIssueDetected) Then Return False

        'declare web request and response objects
        Dim WebRequestNQConnect As HttpWebRequest
        Dim WebResponseNQConnect As HttpWebResponse = Nothing

        'declare and initialize other needed variables
        Dim bytWebRequestIteration As Byte = 0
        Dim strJSONData As String = ""
        Dim shtShortcut As New clsOrganizationShortcut
        Dim blnPutSuccessful As Boolean = False

        ' Same retry rule as the other methods: up to m_bytInternetConnectionRetryAttempts + 1 PUT
        ' requests, the body rebuilt and resent each time.
        Do While bytWebRequestIteration <= m_bytInternetConnectionRetryAttempts
            Try


                'create web request
                WebRequestNQConnect = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & Uri.EscapeDataString(v_strUserName) & "/shortcuts/" & v_intShortcutID.ToString), HttpWebRequest)

                'Load the web request.
                With WebRequestNQConnect
                    'Load required header information
                    .Method = "PUT"
                    'Add authorization token
                    If m_strBearerToken <> "" Then
                        .Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                    Else
                        .Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                    End If

                    .Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                    .ContentType = "application/json"
                    .Accept = "application/json"

                End With

                'Populate the shortcut that is going to be sent to the server
                Select Case v_shtType
                    Case 0
                        shtShortcut.quickTypeName = "HTML"
                    Case 1
                        shtShortcut.quickTypeName = "Template"
                    Case 2
                        shtShortcut.quickTypeName = "Insert"
                    Case 3, 4, 5
                        shtShortcut.quickTypeName = "Keyboard"
                    Case 6
                        shtShortcut.quickTypeName = "Open File"
                    Case 7
                        shtShortcut.quickTypeName = "Open Web"
                    ' Every Workflow type in this list, 10 included, has its written form passed
                    ' through WrapWithComments before upload.
                    Case 8, 9, 10, 11, 12, 13, 15, 16, 17, 18, 19
                        shtShortcut.quickTypeName = "Workflow"
                        If bytWebRequestIteration = 0 Then v_strWrittenForm = WrapWithComments(v_strWrittenForm)
                End Select

                ' The ID in the body repeats the one in the URL. ownerName is set from
                ' v_strUserName, not from v_strOwnerID.
                shtShortcut.id = v_intShortcutID
                shtShortcut.spokenForm = v_strSpokenForm
                shtShortcut.writtenForm = v_strWrittenForm
                shtShortcut.description = v_strDescription
                shtShortcut.applicationParameters = v_strArguments
                shtShortcut.ownerName = v_strUserName
                shtShortcut.active = v_blnActive
                shtShortcut.visible = v_blnVisible
                shtShortcut.voiceEnabled = v_blnVoiceEnabled
                shtShortcut.parentId = v_intParentID
                shtShortcut.ownerType = "user"
                shtShortcut.internalNotes = v_strInternalNote


                'serialize the shortcut and send it to the server
                strJSONData = JsonConvert.SerializeObject(shtShortcut)

                Dim byteArray() As Byte = Encoding.UTF8.GetBytes(strJSONData)
                Dim dataStream As Stream = WebRequestNQConnect.GetRequestStream()
                Try
                    dataStream.Write(byteArray, 0, byteArray.Length)
                Finally
                    dataStream.Close()
                End Try

                'get response from nVoq
                m_clsMXLogging.UpdateActivityLog(921463, "Executing PUT Update User shortcut to nVoq", 3)
                WebResponseNQConnect = DirectCast(WebRequestNQConnect.GetResponse, HttpWebResponse)

                m_clsMXLogging.UpdateActivityLog(921464, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(WebResponseNQConnect.StatusCode), 3)
                ' Only 200 OK counts as updated. Another success status, such as 204 No Content,
                ' returns False.
                If WebResponseNQConnect.StatusCode = HttpStatusCode.OK Then
                    blnPutSuccessful = True
                Else 'Return response status code is not ok, terminate the call
                    WebResponseNQConnect.Close()
                    WebResponseNQConnect = Nothing

                    m_clsMXLogging.UpdateActivityLog(921465, "Exit", 3)
                    Return blnPutSuccessful
                End If

                m_clsMXLogging.UpdateActivityLog(921466, "Exit", 3)

                WebResponseNQConnect.Close()
                WebResponseNQConnect = Nothing
                Return blnPutSuccessful

            Catch e As WebException
                If e.Response IsNot Nothing Then e.Response.Close()
                ' On a TLS channel failure or a 401 the method returns False at once, with no retry.
                If IsAccountIssue(e) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                End If

                'check if retry attempts have been exhausted.
                If bytWebRequestIteration = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(921407, "Network connection issues. All retries failed. " & e.Message.ToString, 1, e)
                    m_clsMXLogging.UpdateActivityLog(921408, "Exit", 3)
                    Return blnPutSuccessful
                End If

                'Still have retry attempts to perform. so sleep for a while.
                bytWebRequestIteration += CType(1, Byte)
                Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)

                m_clsMXLogging.UpdateActivityLog(921409, "Network connection issue. Starting retry attempt " & bytWebRequestIteration & " of " & m_bytInternetConnectionRetryAttempts, 3)

            Catch ex As Exception
                m_clsMXLogging.UpdateActivityLog(921410, "Error occurred while updating user shortcut to nVoq. " & ex.Message.ToString, 1, ex)
                m_clsMXLogging.UpdateActivityLog(921411, "Exit", 3)
                Return blnPutSuccessful
            Finally
                If WebResponseNQConnect IsNot Nothing Then WebResponseNQConnect.Close()
                WebResponseNQConnect = Nothing
                WebRequestNQConnect = Nothing
            End Try

        Loop

        Return blnPutSuccessful
    End Function

#End Region

End Class
