' Sends REST calls that modify, delete, create and list the folders of an account under
' /SCVmcServices/rest/accounts/{account}/folders, and turns each outcome into a
' ShortcutAndFolderReturnCode or, for listing, a list of clsFolderJSON. Each method builds a new
' HttpWebRequest on every pass of a retry loop. It authenticates with the held bearer token, or
' with Basic credentials when there is none, and writes a JSON body where the call needs one. The
' methods share class state: server URL, credentials, timeout, retry limit and interval, logger,
' and m_blnAccountIssueDetected. Once any call flags an account problem and raises
' UnauthorizedException, every method here returns at its first check on later calls. A
' WebException is retried after a fixed sleep, except account problems, 412 replies and
' duplicate-name replies, which end the call at once; any other exception ends it without retry.
#Region " Option Statements "
Option Explicit On
Option Strict On
#End Region

#Region " Imports "
Imports System.Net
Imports System.Text
Imports WebSocket4Net
Imports System.IO
Imports Newtonsoft.Json
Imports MXLOGGING
Imports System.Threading

#End Region

Partial Public Class clsCommunicationInterface
#Region " Class Level Variables "
    'Define variables for passing initialisation parameters
    'Define objects to from other libraries
    'Define variables for retry logic on WebException
    'Define class variable used for BearerToken

#End Region

#Region "Shortcut and Folder API calls"
    '''<summary>
    ''' account to folders - modify
    '''</summary>
    Public Function AccountFolderModify(ByVal v_strID As String, ByVal v_strName As String, v_strDescription As String, ByVal v_strAccount As String, ByVal v_lstShortcuts As List(Of String)) As ShortcutAndFolderReturnCode
        'Error code handling
        'Error code for vocabulary A0.1.1 to A0.1.99 (;Shortcut and Folder A0.2.1 to A0.5.99)
        Dim structReturnCode As New ShortcutAndFolderReturnCode
        Dim objHTTPWebResponse As HttpWebResponse = Nothing
        Dim objHTTPWebRequest As HttpWebRequest = Nothing
        Dim strRequestData As String
        Dim bytRequestData() As Byte
        Dim dstRequest As IO.Stream
        ' Counts retries, not attempts. The loop runs while the index is at most the retry limit,
        ' so a limit of 2 allows three requests (indexes 0, 1 and 2) with two sleeps between them.
        Dim bytRetryIndex As Byte = 0

        m_clsMXLogging.UpdateActivityLog(922031, "Enter", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
        ' When an earlier call has flagged an account problem, Exit Function returns the
        ' function's default return value without the fields set below.
        If m_blnAccountIssueDetected = True Then Exit Function
        structReturnCode.blnSuccess = True 'Assume success
        structReturnCode.blnWebException = False
        structReturnCode.exException = Nothing
        structReturnCode.strID = ""

        ' Each pass either returns or increments bytRetryIndex, so the loop ends only through one
        ' of the Return statements inside it.
        While bytRetryIndex <= m_bytInternetConnectionRetryAttempts
            Try
                ' The account is lowercased and v_strID is used as given. For example, account
                ' "ABC" and id "42" give {server}/SCVmcServices/rest/accounts/abc/folders/42. The
                ' request is recreated on each pass because an HttpWebRequest cannot be sent a
                ' second time.
                objHTTPWebRequest = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & v_strAccount.ToLower & "/folders/" & v_strID), HttpWebRequest)
                objHTTPWebRequest.Method = "PUT"

                If m_strBearerToken <> "" Then
                    ' The bearer header carries the user id and the token joined by a colon, not
                    ' the token alone. Basic is used only when no token is held, and
                    ' Encoding.ASCII turns any non-ASCII character in the id or password into '?'
                    ' before Base64.
                    objHTTPWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    'Use Basic authentication
                    objHTTPWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If



                ' HttpWebRequest.Timeout is in milliseconds, so the per-request seconds setting is
                ' scaled by the constant. It covers the wait for GetRequestStream and GetResponse.
                objHTTPWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                objHTTPWebRequest.ContentType = "application/json"
                objHTTPWebRequest.Accept = "application/json"

                Dim settings As New JsonSerializerSettings
                ' With NullValueHandling.Ignore, any member that is Nothing is left out of the
                ' JSON instead of being sent as null. ownerType is never assigned in this method.
                settings.NullValueHandling = NullValueHandling.Ignore

                Dim clsNewFolder As New clsFolderJSON
                ' The id is round-tripped through Integer, so "007" is sent as "7" and "12.6" as
                ' "13". Text that CInt cannot convert throws here and reaches the general Catch,
                ' which returns at once without retry. The URL still carries v_strID exactly as
                ' passed.
                clsNewFolder.id = CStr(CInt(v_strID))
                clsNewFolder.name = v_strName
                clsNewFolder.description = v_strDescription
                ' The caller's list is serialized as it stands on each pass. If it is Nothing, the
                ' shortcuts member is omitted from the body.
                clsNewFolder.shortcuts = v_lstShortcuts

                strRequestData = JsonConvert.SerializeObject(clsNewFolder, settings)

                'Write the request data 
                bytRequestData = Encoding.UTF8.GetBytes(strRequestData)
                ' The inner Finally closes the request stream even if Write throws. The body must
                ' be finished before GetResponse is called.
                dstRequest = objHTTPWebRequest.GetRequestStream
                Try
                    dstRequest.Write(bytRequestData, 0, bytRequestData.Length)
                Finally
                    dstRequest.Close()
                End Try

                'Get the response
                m_clsMXLogging.UpdateActivityLog(922032, "Executing PUT for modify shortcut account folder to nVoq", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                ' GetResponse throws a WebException for 4xx and 5xx replies, timeouts and
                ' connection failures, so only non-error statuses reach the lines below.
                objHTTPWebResponse = DirectCast(objHTTPWebRequest.GetResponse, HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(922033, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objHTTPWebResponse.StatusCode), MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                ' Only a 200 re-sets the fields. Any other status that did not throw, such as 204,
                ' still returns the success values preset before the loop.
                If objHTTPWebResponse.StatusCode = HttpStatusCode.OK Then
                    m_clsMXLogging.UpdateActivityLog(922034, "Folder modified.", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                    structReturnCode.blnSuccess = True
                    structReturnCode.blnWebException = False
                    structReturnCode.exException = Nothing
                End If

                objHTTPWebResponse.Close()
                objHTTPWebResponse = Nothing
                m_clsMXLogging.UpdateActivityLog(922035, "Exit", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                Return structReturnCode
            Catch exWebException As WebException
                ' Account problems are checked first so they are never retried. The flag set here
                ' makes this and every other method in this file return early on later calls.
                If IsAccountIssue(exWebException) Then
                    If exWebException.Response IsNot Nothing Then exWebException.Response.Close()
                    'Account issue detected, we quit
                    m_blnAccountIssueDetected = True
                    'RaiseEvent to indicate issue with password
                    RaiseEvent UnauthorizedException()

                    structReturnCode.blnSuccess = False
                    structReturnCode.blnWebException = True
                    structReturnCode.exException = exWebException
                    ' The value returned here reports the rejected account as a failure, and
                    ' the UnauthorizedException event is raised as well.
                    Return structReturnCode
                End If
                ' A 412 is found by matching "(412)" in the exception message text, not the status
                ' code. It fails at once with blnWebException False and no exception attached,
                ' which keeps it apart from a network failure.
                If exWebException.Message.ToString().Contains("(412)") Then
                    If exWebException.Response IsNot Nothing Then exWebException.Response.Close()
                    structReturnCode.blnSuccess = False
                    structReturnCode.blnWebException = False
                    structReturnCode.exException = Nothing
                    m_clsMXLogging.UpdateActivityLog(922036, "Error occurred while modifying account folder. " & exWebException.Message.ToString, MXLOGGING.clsLogging.enmActivityLogLevel.Minimal, exWebException, MXLOGGING.clsLogging.enmMessageImportance.Minimum)
                    m_clsMXLogging.UpdateActivityLog(922037, "Exit", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                    Return structReturnCode
                End If
                ' For other errors, the reply body is read and searched for the server's
                ' duplicate-name text. When Response is Nothing, as with a timeout or
                ' name-resolution failure, this step is skipped and the error falls through to the
                ' retry logic.
                objHTTPWebResponse = CType(exWebException.Response, HttpWebResponse)
                If objHTTPWebResponse IsNot Nothing Then
                    Dim objStreamreader As New StreamReader(objHTTPWebResponse.GetResponseStream, System.Text.Encoding.UTF8)
                    Dim strResponse As String = objStreamreader.ReadToEnd
                    objStreamreader.Close()
                    objHTTPWebResponse.Close()
                    ' The match ignores case. For example, a body containing "Folder name ALREADY
                    ' EXISTS" matches once lowercased.
                    If strResponse.ToLower.Contains("already exist") Then 'we use ToLower because of the uncertain cases
                        structReturnCode.blnSuccess = False
                        structReturnCode.blnWebException = True
                        structReturnCode.exException = exWebException
                        ' This path alone sets blnNameAlreadyExist, so a rename clash can be told
                        ' apart from other failures that also carry blnWebException True.
                        structReturnCode.blnNameAlreadyExist = True
                        m_clsMXLogging.UpdateActivityLog(922040, "Rename Shortcut Folder Name Already Exist.", MXLOGGING.clsLogging.enmActivityLogLevel.Minimal, MXLOGGING.clsLogging.enmMessageImportance.Minimum)
                        m_clsMXLogging.UpdateActivityLog(922041, "Exit", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                        Return structReturnCode
                    End If
                End If
                ' This check runs after the reply body is read, so a duplicate-name reply is
                ' reported as such on every attempt.
                If bytRetryIndex = m_bytInternetConnectionRetryAttempts Then
                    ' Reached on the last allowed pass. With a limit of 2, this is the third
                    ' failure (index 2), and the last WebException is returned to the caller.
                    structReturnCode.blnSuccess = False
                    structReturnCode.blnWebException = True
                    structReturnCode.exException = exWebException
                    m_clsMXLogging.UpdateActivityLog(922038, "Network connection issues. All retries failed. " & exWebException.Message.ToString, MXLOGGING.clsLogging.enmActivityLogLevel.Minimal, exWebException, MXLOGGING.clsLogging.enmMessageImportance.Minimum)
                    m_clsMXLogging.UpdateActivityLog(922039, "Exit", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                    Return structReturnCode
                End If
                'Sleep before next try
                bytRetryIndex += CByte(1)
                ' Blocks the calling thread for the retry interval. With 2 retries at 2000 ms, the
                ' call can spend 4 seconds sleeping on top of each request's timeout.
                Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                m_clsMXLogging.UpdateActivityLog(922042, "Network connection issue. Starting retry attempt " & bytRetryIndex & " of " & m_bytInternetConnectionRetryAttempts, MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
            Catch excException As Exception
                ' Any non-web failure, such as an id CInt cannot convert or a serialization error,
                ' fails at once without retry. The exception is attached with blnWebException
                ' False.
                structReturnCode.blnSuccess = False
                structReturnCode.blnWebException = False
                structReturnCode.exException = excException
                m_clsMXLogging.UpdateActivityLog(922043, "Error occurred while modifying account folder. " & excException.Message.ToString, MXLOGGING.clsLogging.enmActivityLogLevel.Minimal, excException, MXLOGGING.clsLogging.enmMessageImportance.Minimum)
                m_clsMXLogging.UpdateActivityLog(922044, "Exit", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)

                Return structReturnCode
            Finally
                ' Finally also runs after each Return. It closes the response if one is still
                ' held and drops the references.
                If objHTTPWebResponse IsNot Nothing Then objHTTPWebResponse.Close()
                objHTTPWebResponse = Nothing
                objHTTPWebRequest = Nothing
            End Try
        End While

        ' Fallback return after the loop. It hands back structReturnCode as the last pass left it.
        Return structReturnCode
    End Function

    ''' <summary>
    ''' account to folders - delete
    ''' </summary>
    Public Function AccountFolderDelete(ByVal v_strID As String, ByVal v_strAccount As String) As ShortcutAndFolderReturnCode
        'Error code handling
        'Error code for vocabulary A0.1.1 to A0.1.99 (;Shortcut and Folder A0.2.1 to A0.5.99)
        Dim structReturnCode As New ShortcutAndFolderReturnCode
        Dim objHTTPWebResponse As HttpWebResponse = Nothing
        Dim objHTTPWebRequest As HttpWebRequest = Nothing
        Dim bytRetryIndex As Byte = 0


        m_clsMXLogging.UpdateActivityLog(922045, "Enter", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
        ' Same early exit as the other methods: the default return value comes back without the
        ' fields set below.
        If m_blnAccountIssueDetected = True Then Exit Function
        structReturnCode.blnSuccess = True 'Assume success
        structReturnCode.blnWebException = False
        structReturnCode.exException = Nothing
        structReturnCode.strID = ""

        While bytRetryIndex <= m_bytInternetConnectionRetryAttempts
            Try
                ' Unlike the other three calls, the account is not lowercased here, and the id
                ' goes into the path unchanged. No body is written, so the ContentType below only
                ' labels an empty request.
                objHTTPWebRequest = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & v_strAccount & "/folders/" & v_strID), HttpWebRequest)
                objHTTPWebRequest.Method = "DELETE"

                If m_strBearerToken <> "" Then
                    objHTTPWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    'Use Basic authentication
                    objHTTPWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If

                objHTTPWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                objHTTPWebRequest.ContentType = "application/json"
                objHTTPWebRequest.Accept = "application/json"

                'Get the response
                m_clsMXLogging.UpdateActivityLog(922046, "Executing DELETE for delete shortcut account folder to nVoq", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                ' With no request stream opened, GetResponse sends the DELETE itself.
                objHTTPWebResponse = DirectCast(objHTTPWebRequest.GetResponse, HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(922047, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objHTTPWebResponse.StatusCode), MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                ' As in modify, a non-error status other than 200 keeps the preset success values
                ' and still returns success.
                If objHTTPWebResponse.StatusCode = HttpStatusCode.OK Then
                    m_clsMXLogging.UpdateActivityLog(922048, "Folder deleted.", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                    structReturnCode.blnSuccess = True
                    structReturnCode.blnWebException = False
                    structReturnCode.exException = Nothing
                End If

                objHTTPWebResponse.Close()
                objHTTPWebResponse = Nothing
                m_clsMXLogging.UpdateActivityLog(922049, "Exit", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                Return structReturnCode
            Catch exWebException As WebException
                ' The error reply is closed before any check because delete never reads its body.
                ' A failure here is therefore an account problem, a 412, or a retry; there is no
                ' duplicate-name path.
                If exWebException.Response IsNot Nothing Then exWebException.Response.Close()
                If IsAccountIssue(exWebException) Then
                    'Account issue detected, we quit
                    m_blnAccountIssueDetected = True
                    'RaiseEvent to indicate issue with password
                    RaiseEvent UnauthorizedException()

                    structReturnCode.blnSuccess = False
                    structReturnCode.blnWebException = True
                    structReturnCode.exException = exWebException
                    Return structReturnCode
                End If
                ' Same message-text match as in modify: a 412 fails at once without retry and
                ' without an attached exception.
                If exWebException.Message.ToString().Contains("(412)") Then
                    structReturnCode.blnSuccess = False
                    structReturnCode.blnWebException = False
                    structReturnCode.exException = Nothing
                    m_clsMXLogging.UpdateActivityLog(922050, "Error occurred while deleting account folder. " & exWebException.Message.ToString, MXLOGGING.clsLogging.enmActivityLogLevel.Minimal, exWebException, MXLOGGING.clsLogging.enmMessageImportance.Minimum)
                    m_clsMXLogging.UpdateActivityLog(922051, "Exit", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                    Return structReturnCode
                End If
                ' On the final allowed pass, the network failure is returned with the last
                ' WebException. Every earlier pass sleeps and tries again below.
                If bytRetryIndex = m_bytInternetConnectionRetryAttempts Then
                    structReturnCode.blnSuccess = False
                    structReturnCode.blnWebException = True
                    structReturnCode.exException = exWebException
                    m_clsMXLogging.UpdateActivityLog(922052, "Network connection issues. All retries failed. " & exWebException.Message.ToString, MXLOGGING.clsLogging.enmActivityLogLevel.Minimal, exWebException, MXLOGGING.clsLogging.enmMessageImportance.Minimum)
                    m_clsMXLogging.UpdateActivityLog(922053, "Exit", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                    Return structReturnCode
                End If
                'Sleep before next try
                bytRetryIndex += CByte(1)
                ' Same blocking sleep as in modify. The retry number is logged after the
                ' increment, so the first retry reads "1 of" the limit.
                Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                m_clsMXLogging.UpdateActivityLog(922054, "Network connection issue. Starting retry attempt " & bytRetryIndex & " of " & m_bytInternetConnectionRetryAttempts, MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
            Catch excException As Exception
                ' Non-web failures, such as an invalid server URL raising from WebRequest.Create,
                ' return at once without retry.
                structReturnCode.blnSuccess = False
                structReturnCode.blnWebException = False
                structReturnCode.exException = excException
                m_clsMXLogging.UpdateActivityLog(922055, "Error occurred while deleting account folder. " & excException.Message.ToString, MXLOGGING.clsLogging.enmActivityLogLevel.Minimal, excException, MXLOGGING.clsLogging.enmMessageImportance.Minimum)
                m_clsMXLogging.UpdateActivityLog(922056, "Exit", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                Return structReturnCode
            Finally
                If objHTTPWebResponse IsNot Nothing Then objHTTPWebResponse.Close()
                objHTTPWebResponse = Nothing
                objHTTPWebRequest = Nothing
            End Try
        End While

        ' Fallback return after the loop, carrying whatever the last pass set.
        Return structReturnCode
    End Function

    ''' <summary>
    ''' account to folders - create
    ''' </summary>
    Public Function AccountFolderAdd(ByVal v_strName As String, ByVal v_strDescription As String, ByVal v_strAccount As String) As ShortcutAndFolderReturnCode
        'Error code handling
        'Error code for vocabulary A0.1.1 to A0.1.99 (;Shortcut and Folder A0.2.1 to A0.5.99)
        Dim structReturnCode As New ShortcutAndFolderReturnCode
        Dim objHTTPWebResponse As HttpWebResponse = Nothing
        Dim objHTTPWebRequest As HttpWebRequest = Nothing
        Dim strRequestData As String
        Dim bytRequestData() As Byte
        Dim dstRequest As IO.Stream
        Dim bytRetryIndex As Byte = 0

        m_clsMXLogging.UpdateActivityLog(922057, "Enter", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
        ' Same early exit: the default return value comes back, and strID is not set.
        If m_blnAccountIssueDetected = True Then Exit Function
        structReturnCode.blnSuccess = True 'Assume success
        structReturnCode.blnWebException = False
        structReturnCode.exException = Nothing
        structReturnCode.strID = ""

        While bytRetryIndex <= m_bytInternetConnectionRetryAttempts
            Try
                ' Posts to the folders collection of the lowercased account, with no id in the
                ' path; the new id comes back in the reply.
                objHTTPWebRequest = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & v_strAccount.ToLower & "/folders"), HttpWebRequest)
                objHTTPWebRequest.Method = "POST"

                If m_strBearerToken <> "" Then
                    objHTTPWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    'Use Basic authentication
                    objHTTPWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If

                objHTTPWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                objHTTPWebRequest.ContentType = "application/json"
                objHTTPWebRequest.Accept = "application/json"

                Dim settings As New JsonSerializerSettings
                settings.NullValueHandling = NullValueHandling.Ignore

                Dim clsNewFolder As New clsFolderJSON
                ' A new folder is sent with id "0" and ownerType "user". shortcuts is not
                ' assigned, so Ignore omits it from the body if it is Nothing.
                clsNewFolder.id = CStr(0)
                clsNewFolder.name = v_strName
                clsNewFolder.description = v_strDescription
                clsNewFolder.ownerType = "user"

                strRequestData = JsonConvert.SerializeObject(clsNewFolder, settings)

                'Write the request data 
                bytRequestData = Encoding.UTF8.GetBytes(strRequestData)
                ' The body is written and the stream closed before GetResponse, as in modify.
                dstRequest = objHTTPWebRequest.GetRequestStream
                Try
                    dstRequest.Write(bytRequestData, 0, bytRequestData.Length)
                Finally
                    dstRequest.Close()
                End Try

                'Get the response
                m_clsMXLogging.UpdateActivityLog(922058, "Executing POST for add shortcut account folder to nVoq", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                objHTTPWebResponse = DirectCast(objHTTPWebRequest.GetResponse, HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(922059, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objHTTPWebResponse.StatusCode), MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                ' Only 201 Created is treated as success with an id. Any other non-error status
                ' returns the preset success values with strID still empty.
                If objHTTPWebResponse.StatusCode = HttpStatusCode.Created Then
                    m_clsMXLogging.UpdateActivityLog(922060, "Folder added.", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                    structReturnCode.blnSuccess = True
                    structReturnCode.blnWebException = False
                    structReturnCode.exException = Nothing

                    Dim objStreamreader As New StreamReader(objHTTPWebResponse.GetResponseStream, System.Text.Encoding.UTF8)
                    Dim strResponse As String = objStreamreader.ReadToEnd
                    Dim clsFolderResponse As clsFolderJSON
                    ' The reply is parsed into clsFolderJSON, and its folderId goes into strID. A
                    ' body of "null" deserializes to Nothing, and reading folderId then throws
                    ' into the general Catch, which returns failure.
                    clsFolderResponse = CType(JsonConvert.DeserializeObject(strResponse, GetType(clsFolderJSON)), clsFolderJSON)
                    structReturnCode.strID = clsFolderResponse.folderId

                    objStreamreader.Close()
                    objStreamreader = Nothing
                End If

                objHTTPWebResponse.Close()
                objHTTPWebResponse = Nothing
                m_clsMXLogging.UpdateActivityLog(922061, "Exit", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                Return structReturnCode
            Catch exWebException As WebException
                ' Account problems end the call at once, set the shared flag and raise
                ' UnauthorizedException before returning.
                If IsAccountIssue(exWebException) Then
                    If exWebException.Response IsNot Nothing Then exWebException.Response.Close()
                    'Account issue detected, we quit
                    m_blnAccountIssueDetected = True
                    'RaiseEvent to indicate issue with password
                    RaiseEvent UnauthorizedException()

                    structReturnCode.blnSuccess = False
                    structReturnCode.blnWebException = True
                    structReturnCode.exException = exWebException
                    Return structReturnCode
                End If
                ' Message-text match for 412, as in the other calls. It returns failure with
                ' blnWebException False and no exception.
                If exWebException.Message.ToString().Contains("(412)") Then
                    If exWebException.Response IsNot Nothing Then exWebException.Response.Close()
                    structReturnCode.blnSuccess = False
                    structReturnCode.blnWebException = False
                    structReturnCode.exException = Nothing
                    m_clsMXLogging.UpdateActivityLog(922062, "Error occurred while adding account folder. " & exWebException.Message.ToString, MXLOGGING.clsLogging.enmActivityLogLevel.Minimal, exWebException, MXLOGGING.clsLogging.enmMessageImportance.Minimum)
                    m_clsMXLogging.UpdateActivityLog(922063, "Exit", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                    Return structReturnCode
                End If
                ' As in modify, the error body is read only when a reply exists. This endpoint's
                ' duplicate-name text differs, so the match below looks for a different phrase.
                objHTTPWebResponse = CType(exWebException.Response, HttpWebResponse)
                If objHTTPWebResponse IsNot Nothing Then
                    Dim objStreamreader As New StreamReader(objHTTPWebResponse.GetResponseStream, System.Text.Encoding.UTF8)
                    Dim strResponse As String = objStreamreader.ReadToEnd
                    objStreamreader.Close()
                    objHTTPWebResponse.Close()
                    ' The create endpoint reports a duplicate name as "not unique". This is
                    ' returned as blnNameAlreadyExist with blnWebException True, on every
                    ' attempt.
                    If strResponse.ToLower.Contains("not unique") Then 'we use ToLower because of the uncertain cases
                        structReturnCode.blnSuccess = False
                        structReturnCode.blnWebException = True
                        structReturnCode.exException = exWebException
                        structReturnCode.blnNameAlreadyExist = True
                        m_clsMXLogging.UpdateActivityLog(922066, "Add Shortcut Folder Name Already Exist.", MXLOGGING.clsLogging.enmActivityLogLevel.Minimal, MXLOGGING.clsLogging.enmMessageImportance.Minimum)
                        m_clsMXLogging.UpdateActivityLog(922067, "Exit", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                        Return structReturnCode
                    End If
                End If
                ' With no duplicate-name match, the error is treated as a connection problem. On
                ' the last allowed pass it is returned with the exception attached.
                If bytRetryIndex = m_bytInternetConnectionRetryAttempts Then
                    structReturnCode.blnSuccess = False
                    structReturnCode.blnWebException = True
                    structReturnCode.exException = exWebException
                    m_clsMXLogging.UpdateActivityLog(922064, "Network connection issues. All retries failed. " & exWebException.Message.ToString, MXLOGGING.clsLogging.enmActivityLogLevel.Minimal, exWebException, MXLOGGING.clsLogging.enmMessageImportance.Minimum)
                    m_clsMXLogging.UpdateActivityLog(922065, "Exit", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                    Return structReturnCode
                End If
                'Sleep before next try
                bytRetryIndex += CByte(1)
                ' Sleeps for the retry interval before the next POST. Each pass serializes and
                ' sends the body afresh.
                Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                m_clsMXLogging.UpdateActivityLog(922068, "Network connection issue. Starting retry attempt " & bytRetryIndex & " of " & m_bytInternetConnectionRetryAttempts, MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
            Catch excException As Exception
                ' Non-web failures, including a parse failure on the Created reply, end the call
                ' without retry.
                structReturnCode.blnSuccess = False
                structReturnCode.blnWebException = False
                structReturnCode.exException = excException
                m_clsMXLogging.UpdateActivityLog(922069, "Error occurred while adding account folder. " & excException.Message.ToString, MXLOGGING.clsLogging.enmActivityLogLevel.Minimal, excException, MXLOGGING.clsLogging.enmMessageImportance.Minimum)
                m_clsMXLogging.UpdateActivityLog(922070, "Exit", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                Return structReturnCode
            Finally
                If objHTTPWebResponse IsNot Nothing Then objHTTPWebResponse.Close()
                objHTTPWebResponse = Nothing
                objHTTPWebRequest = Nothing
            End Try
        End While

        ' Fallback return after the loop, as in the other methods.
        Return structReturnCode
    End Function

    ''' <summary>
    ''' account to folders - get
    ''' </summary>
    Public Function GetAccountFolders(ByVal v_strAccount As String) As List(Of clsFolderJSON)
        Dim objHTTPWebResponse As HttpWebResponse = Nothing
        Dim objHTTPWebRequest As HttpWebRequest = Nothing
        Dim strResponse As String = ""
        ' Stays Nothing unless a 200 reply is parsed.
        Dim lstfolderJSONReturn As List(Of clsFolderJSON) = Nothing
        Dim bytRetryIndex As Byte = 0

        m_clsMXLogging.UpdateActivityLog(922071, "Enter", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
        ' Here and on every failure path below, the method returns a new empty list rather than
        ' Nothing. A failed call therefore looks the same as an account that has no folders.
        If m_blnAccountIssueDetected = True Then Return New List(Of clsFolderJSON)

        While bytRetryIndex <= m_bytInternetConnectionRetryAttempts
            Try
                ' Reads the whole folder collection of the lowercased account. No request body is
                ' sent, so no ContentType is set.
                objHTTPWebRequest = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & v_strAccount.ToLower & "/folders"), HttpWebRequest)
                objHTTPWebRequest.Method = "GET"

                If m_strBearerToken <> "" Then
                    objHTTPWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    'Use Basic authentication
                    objHTTPWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If

                ' The listing waits six times as long as the timeout used by modify, add and
                ' delete.
                objHTTPWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND * 6
                objHTTPWebRequest.Accept = "application/json"

                'Get the response
                m_clsMXLogging.UpdateActivityLog(922072, "Executing GET for shortcut account folders from nVoq", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                objHTTPWebResponse = DirectCast(objHTTPWebRequest.GetResponse, HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(922073, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objHTTPWebResponse.StatusCode), MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                ' A non-error status other than 200 returns an empty list without reading the
                ' body.
                If objHTTPWebResponse.StatusCode = HttpStatusCode.OK Then
                    Dim objStreamreader As New StreamReader(objHTTPWebResponse.GetResponseStream, System.Text.Encoding.UTF8)
                    m_clsMXLogging.UpdateActivityLog(922074, "Reading data stream", MXLOGGING.clsLogging.enmActivityLogLevel.DetailedDebug)
                    strResponse = objStreamreader.ReadToEnd
                    m_clsMXLogging.UpdateActivityLog(922075, "Completed reading data stream", MXLOGGING.clsLogging.enmActivityLogLevel.DetailedDebug)
                    ' Parses a JSON array of folders; an empty array gives an empty list. A body
                    ' that is not an array throws into the general Catch.
                    lstfolderJSONReturn = JsonConvert.DeserializeObject(Of List(Of clsFolderJSON))(strResponse)

                    objStreamreader.Close()
                    objStreamreader = Nothing
                Else
                    objHTTPWebResponse.Close()
                    objHTTPWebResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(922076, "Exit", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                    Return New List(Of clsFolderJSON)

                End If
                m_clsMXLogging.UpdateActivityLog(922077, "Exit", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                ' The response is closed here, and the Finally sees Nothing, so it does not close
                ' it a second time.
                objHTTPWebResponse.Close()
                objHTTPWebResponse = Nothing
                Return lstfolderJSONReturn

            Catch exWebException As WebException
                ' The error reply is closed up front because GET never reads an error body. With
                ' no 412 or duplicate-name branch, every WebException except an account problem is
                ' retried.
                If exWebException.Response IsNot Nothing Then exWebException.Response.Close()
                If IsAccountIssue(exWebException) Then
                    'Account issue detected, we quit
                    m_blnAccountIssueDetected = True
                    'RaiseEvent to indicate issue with password
                    RaiseEvent UnauthorizedException()

                    Return New List(Of clsFolderJSON)
                End If
                ' After the last allowed retry, the failure is logged and an empty list is
                ' returned; no exception reaches the caller.
                If bytRetryIndex = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(922078, "Network connection issues. All retries failed. " & exWebException.Message.ToString, MXLOGGING.clsLogging.enmActivityLogLevel.Minimal, exWebException, MXLOGGING.clsLogging.enmMessageImportance.Minimum)
                    m_clsMXLogging.UpdateActivityLog(922079, "Exit", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                    Return New List(Of clsFolderJSON)
                End If
                'Sleep before next try
                bytRetryIndex += CByte(1)
                ' Same blocking sleep as in the other calls. The whole listing is requested again
                ' on the next pass.
                Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                m_clsMXLogging.UpdateActivityLog(922080, "Network connection issue. Starting retry attempt " & bytRetryIndex & " of " & m_bytInternetConnectionRetryAttempts, MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
            Catch excException As Exception
                ' Non-web failures, such as a reply that is not a JSON array of folders, are
                ' logged and give an empty list without retry.
                m_clsMXLogging.UpdateActivityLog(922081, "Error occurred while loading shortcut account folders from nVoq. " & excException.Message.ToString, MXLOGGING.clsLogging.enmActivityLogLevel.Minimal, excException, MXLOGGING.clsLogging.enmMessageImportance.Minimum)
                m_clsMXLogging.UpdateActivityLog(922082, "Exit", MXLOGGING.clsLogging.enmActivityLogLevel.DebugInfo)
                Return New List(Of clsFolderJSON)
            Finally
                If objHTTPWebResponse IsNot Nothing Then objHTTPWebResponse.Close()
                objHTTPWebResponse = Nothing
                objHTTPWebRequest = Nothing
            End Try
        End While
        ' Fallback after the loop, keeping the empty-list result for callers.
        Return New List(Of clsFolderJSON)
    End Function

#End Region

End Class
