' Wraps the server's REST endpoints for organization shortcut folders: three calls change one
' folder (PUT to rewrite its name, description and shortcut list, POST to create one, DELETE to
' remove one), one reads the folder list, and a last helper copies a server shortcut record into
' the older clsShortcut shape. Each request method first checks the shared
' m_blnAccountIssueDetected flag. Any of them sets that flag when IsAccountIssue matches, and from
' then on they all return at once without sending a request. Each builds a new HttpWebRequest per
' attempt with the same bearer-or-basic authorization header. Each retries in a loop that sleeps
' m_intInternetConnectionRetryIntervalMilliseconds between attempts. The change calls report
' through a ShortcutAndFolderReturnCode, while the read returns a list that is empty on every
' failure.
Option Explicit On
Option Strict On

Imports MXLOGGING
Imports Newtonsoft.Json
Imports System.Net
Imports System.IO
Imports WebSocket4Net
Imports System.Threading
Imports SuperSocket.ClientEngine
Imports System.Text
Imports Microsoft.VisualBasic

Partial Public Class clsCommunicationInterface

    ''' <summary>
    ''' Sends the folder's new state with PUT to .../folders/{v_strID} and reports the outcome in
    ''' the return code. The code starts out as success, and each failure branch overwrites it.
    ''' strID stays empty here because the PUT reply body is never read.
    ''' </summary>
    Public Function OrganizationFolderModify(v_strID As String, v_strName As String, v_strDescription As String, v_strOrganizationIdentifier As String, v_lstShortcuts As List(Of String)) As ShortcutAndFolderReturnCode
        m_clsMXLogging.UpdateActivityLog(921958, "Enter", eLogLevel.medium, eTraceLayer.DataAccess)
        ' When an earlier call flagged an account issue, this returns Nothing rather than a return
        ' code, so callers must test for Nothing before reading blnSuccess.
        If m_blnAccountIssueDetected Then
            Return Nothing
        End If
        Dim objHttpWebRequest As HttpWebRequest = Nothing
        Dim objHttpWebResponse As HttpWebResponse = Nothing

        ' Counts the retries already made. The first try runs with 0, and a failing try whose
        ' count equals m_bytInternetConnectionRetryAttempts returns, so with a setting of 3 the
        ' request goes out at most four times with three sleeps between them.
        Dim bytNumberOfRetriesAttempted As Byte = 0
        ' Created once, outside the loop, so every try writes into the same object;
        ' blnNameAlreadyExist is set only on the clash path, which returns at once.
        Dim objReturnCode As New ShortcutAndFolderReturnCode
        objReturnCode.blnSuccess = True
        objReturnCode.blnWebException = False
        objReturnCode.exException = Nothing
        objReturnCode.strID = ""
        Do Until bytNumberOfRetriesAttempted > m_bytInternetConnectionRetryAttempts

            Try
                ' A new request is built on every pass because an HttpWebRequest cannot be sent a
                ' second time once GetResponse has been called.
                objHttpWebRequest = DirectCast(HttpWebRequest.Create((m_strServerURL & "/SCVmcServices/rest/organizations/" & v_strOrganizationIdentifier & "/folders/" & v_strID)), HttpWebRequest)

                objHttpWebRequest.Method = "PUT"

                ' A non-empty bearer token takes precedence, and the header then carries the user
                ' ID and token joined by a colon. Only without a token are the user ID and
                ' password sent Base64-encoded as Basic credentials.
                If m_strBearerToken <> "" Then
                    objHttpWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken) 'Add Bearer Token 
                Else
                    objHttpWebRequest.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                ' HttpWebRequest.Timeout is measured in milliseconds, so the seconds setting is
                ' scaled by the class constant before it is assigned.
                objHttpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                objHttpWebRequest.ContentType = "application/json"
                objHttpWebRequest.Accept = "application/json"

                Dim v_objjsonSetting As New JsonSerializerSettings
                ' With Ignore, any folder property left Nothing is omitted from the JSON rather
                ' than sent as null, so fields this call does not set are not written.
                v_objjsonSetting.NullValueHandling = NullValueHandling.Ignore
                Dim v_clsFolder = New clsFolderJSON
                With v_clsFolder
                    ' Passing the ID through CInt makes the body carry plain integer text, so "
                    ' 042" becomes "42". Text that is not a number throws InvalidCastException
                    ' here, before the request stream is opened, and lands in the general Catch
                    ' with no retry.
                    .id = CStr(CInt(v_strID))
                    .name = v_strName
                    .description = v_strDescription
                    ' The list is sent exactly as given; if it is Nothing, the Ignore setting
                    ' leaves shortcuts out of the body altogether.
                    .shortcuts = v_lstShortcuts
                End With

                Dim v_jsonString = JsonConvert.SerializeObject(v_clsFolder, v_objjsonSetting)

                ' The body is encoded as UTF-8, and the count written below is the encoded byte
                ' length, which can exceed the string length for non-ASCII names.
                Dim byteData As Byte() = Encoding.UTF8.GetBytes(v_jsonString)

                ' The body is written and the stream closed before GetResponse is called. The
                ' inner Finally closes the stream even if the write throws, and that exception
                ' then reaches one of the Catch blocks.
                Dim postStream As Stream = objHttpWebRequest.GetRequestStream()
                Try
                    postStream.Write(byteData, 0, byteData.Length)
                Finally
                    postStream.Close()
                End Try

                m_clsMXLogging.UpdateActivityLog(921959, "Executing PUT for modify shortcut organization folder to nVoq", eLogLevel.medium, eTraceLayer.DataAccess)

                ' GetResponse raises HTTP error statuses as a WebException, so only a non-error
                ' status reaches the lines below.
                objHttpWebResponse = DirectCast(objHttpWebRequest.GetResponse, HttpWebResponse)

                m_clsMXLogging.UpdateActivityLog(921960, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objHttpWebResponse.StatusCode), eLogLevel.medium, eTraceLayer.DataAccess)

                ' The flags already read as success from the setup, so a non-error status other
                ' than 200 is reported the same way. This branch adds the log line and sets the
                ' same values again.
                If objHttpWebResponse.StatusCode = HttpStatusCode.OK Then
                    m_clsMXLogging.UpdateActivityLog(921961, "Folder modified.", eLogLevel.medium, eTraceLayer.DataAccess)
                    objReturnCode.blnSuccess = True
                    objReturnCode.blnWebException = False
                    objReturnCode.exException = Nothing

                End If

                ' Cleared after closing so the Finally block finds Nothing and skips a second
                ' Close.
                objHttpWebResponse.Close()
                objHttpWebResponse = Nothing

                m_clsMXLogging.UpdateActivityLog(921760, "Exit", eLogLevel.medium, eTraceLayer.DataAccess)

                Return objReturnCode

            Catch objException As WebException

                ' Detection uses the exception's status and the reply's status code. Either match
                ' sets the account flag, so every later call on this instance returns without
                ' contacting the server.
                If IsAccountIssue(objException) Then
                    If objException.Response IsNot Nothing Then objException.Response.Close()
                    Me.m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    ' Only blnSuccess changes on this path. blnWebException stays False and
                    ' exException stays Nothing from the setup, so the raised event and the flag
                    ' that blocks later calls are what mark it.
                    objReturnCode.blnSuccess = False
                    Return objReturnCode
                ElseIf objException.Message.ToString.Contains("(412)") Then
                    If objException.Response IsNot Nothing Then objException.Response.Close()
                    objReturnCode.blnSuccess = False
                    objReturnCode.blnWebException = False
                    objReturnCode.exException = Nothing
                    m_clsMXLogging.UpdateActivityLog(921962, "Error occurred while modifying organization folder. " & objException.Message.ToString, eLogLevel.high, objException, eTraceLayer.DataAccess)
                    m_clsMXLogging.UpdateActivityLog(921963, "Exit", eLogLevel.medium, eTraceLayer.DataAccess)
                    Return objReturnCode
                Else
                    ' The error body is read only to tell a name clash from a connection problem.
                    ' A clash is returned at once and not retried, on every attempt. Any other
                    ' body, or no response at all, leads to a retry, or on the last allowed
                    ' attempt to a network failure with blnWebException True.
                    objHttpWebResponse = CType(objException.Response, HttpWebResponse)
                    Dim v_strReadData As String = ""
                    If objHttpWebResponse IsNot Nothing Then
                        Dim v_objStreamReaderData = New StreamReader(objHttpWebResponse.GetResponseStream, System.Text.Encoding.UTF8)
                        v_strReadData = v_objStreamReaderData.ReadToEnd()
                    End If
                    If objException.Response IsNot Nothing Then objException.Response.Close()

                    ' Lower-casing makes the match ignore case, so a body containing "Already
                    ' Exists" is treated as a clash too.
                    If v_strReadData.ToLower.Contains("already exist") Then
                        objReturnCode.blnSuccess = False
                        objReturnCode.blnWebException = True
                        objReturnCode.exException = objException
                        objReturnCode.blnNameAlreadyExist = True
                        m_clsMXLogging.UpdateActivityLog(921966, "Rename Shortcut Folder Name Already Exist.", eLogLevel.high, eTraceLayer.DataAccess)
                        m_clsMXLogging.UpdateActivityLog(921967, "Exit", eLogLevel.medium, eTraceLayer.DataAccess)
                        Return objReturnCode
                    Else
                        ' This is checked before the count is raised, so it fires on the try whose
                        ' count equals the limit. With a limit of 0, the first failure returns at
                        ' once and nothing is retried.
                        If bytNumberOfRetriesAttempted = m_bytInternetConnectionRetryAttempts Then
                            objReturnCode.blnSuccess = False
                            objReturnCode.blnWebException = True
                            objReturnCode.exException = objException
                            m_clsMXLogging.UpdateActivityLog(921964, "Network connection issues. All retries failed. " & objException.Message.ToString, eLogLevel.high, objException, eTraceLayer.DataAccess)
                            m_clsMXLogging.UpdateActivityLog(921965, "Exit", eLogLevel.medium, eTraceLayer.DataAccess)
                            Return objReturnCode
                        End If
                        bytNumberOfRetriesAttempted += CByte(1)
                        ' Blocks the calling thread for the whole interval before the loop builds
                        ' the next request.
                        Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                        m_clsMXLogging.UpdateActivityLog(921968, "Network connection issue. Starting retry attempt " & bytNumberOfRetriesAttempted & " of " & m_bytInternetConnectionRetryAttempts, eLogLevel.medium, eTraceLayer.DataAccess)
                    End If
                End If
            Catch objException As Exception
                ' Any failure that is not a WebException, such as the CInt conversion or a stream
                ' error, ends the call without a retry. It returns with blnWebException False and
                ' the exception attached.
                objReturnCode.blnSuccess = False
                objReturnCode.blnWebException = False
                objReturnCode.exException = objException
                m_clsMXLogging.UpdateActivityLog(921969, "Error occurred while modifying organization folder. " & objException.Message.ToString, eLogLevel.high, objException, eTraceLayer.DataAccess)
                m_clsMXLogging.UpdateActivityLog(921970, "Exit", eLogLevel.medium, eTraceLayer.DataAccess)
                Return objReturnCode
            Finally
                ' This runs on every Return as well, so no request or response reference outlives
                ' an attempt, and a response an exception left open is closed.
                If objHttpWebResponse IsNot Nothing Then objHttpWebResponse.Close()
                objHttpWebResponse = Nothing
                objHttpWebRequest = Nothing
            End Try
        Loop
        Return objReturnCode
    End Function

    ''' <summary>
    ''' Creates a folder with POST and, on 201 Created, returns the server-assigned ID in strID. An
    ''' earlier account issue yields Nothing, as in OrganizationFolderModify. The account, 412,
    ''' retry and general-exception paths match that method; only the clash text checked in the
    ''' error body differs.
    ''' </summary>
    Public Function OrganizationFolderAdd(v_strName As String, v_strDescription As String, v_strOrganizationIdentifier As String) As ShortcutAndFolderReturnCode
        m_clsMXLogging.UpdateActivityLog(921971, "Enter", eLogLevel.medium, eTraceLayer.DataAccess)
        If m_blnAccountIssueDetected Then
            Return Nothing
        End If
        Dim objHttpWebRequest As HttpWebRequest = Nothing
        Dim objHttpWebResponse As HttpWebResponse = Nothing

        Dim bytNumberOfRetriesAttempted As Byte = 0
        Dim objReturnCode As New ShortcutAndFolderReturnCode
        objReturnCode.blnSuccess = True
        objReturnCode.blnWebException = False
        objReturnCode.exException = Nothing
        objReturnCode.strID = ""
        Do Until bytNumberOfRetriesAttempted > m_bytInternetConnectionRetryAttempts

            Try
                ' Posted to the folder collection URL with no folder ID, unlike the PUT and DELETE
                ' URLs.
                objHttpWebRequest = DirectCast(HttpWebRequest.Create((m_strServerURL & "/SCVmcServices/rest/organizations/" & v_strOrganizationIdentifier & "/folders")), HttpWebRequest)

                objHttpWebRequest.Method = "POST"

                If m_strBearerToken <> "" Then
                    objHttpWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken) 'Add Bearer Token 
                Else
                    objHttpWebRequest.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                objHttpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                objHttpWebRequest.ContentType = "application/json"
                objHttpWebRequest.Accept = "application/json"

                Dim v_objjsonSetting As New JsonSerializerSettings
                v_objjsonSetting.NullValueHandling = NullValueHandling.Ignore
                Dim v_clsFolder = New clsFolderJSON
                With v_clsFolder
                    ' New folders are sent with id "0" and ownerType "organization". The real ID
                    ' comes back from the server in the reply.
                    .id = CStr(0)
                    .name = v_strName
                    .description = v_strDescription
                    .ownerType = "organization"
                End With

                Dim v_jsonString = JsonConvert.SerializeObject(v_clsFolder, v_objjsonSetting)

                Dim byteData As Byte() = Encoding.UTF8.GetBytes(v_jsonString)

                Dim postStream As Stream = objHttpWebRequest.GetRequestStream()
                Try
                    postStream.Write(byteData, 0, byteData.Length)
                Finally
                    postStream.Close()
                End Try

                m_clsMXLogging.UpdateActivityLog(921972, "Executing POST for add shortcut organization folder to nVoq", eLogLevel.medium, eTraceLayer.DataAccess)

                objHttpWebResponse = DirectCast(objHttpWebRequest.GetResponse, HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(921973, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objHttpWebResponse.StatusCode), eLogLevel.medium, eTraceLayer.DataAccess)
                ' Only 201 Created leads to reading the reply body. Any other non-error status
                ' still returns success, with strID left empty, so callers that need the new ID
                ' must check that it is not empty.
                If objHttpWebResponse.StatusCode = HttpStatusCode.Created Then
                    m_clsMXLogging.UpdateActivityLog(921974, "Folder added.", eLogLevel.medium, eTraceLayer.DataAccess)
                    objReturnCode.blnSuccess = True
                    objReturnCode.blnWebException = False
                    objReturnCode.exException = Nothing

                    Dim v_objStreamReaderData = New StreamReader(objHttpWebResponse.GetResponseStream, System.Text.Encoding.UTF8)
                    Dim v_strData = v_objStreamReaderData.ReadToEnd()
                    ' The reply is parsed as clsFolderJSON, and its folderId, not its id, is
                    ' copied into strID. If the body parses to Nothing, reading folderId throws
                    ' NullReferenceException, which the general Catch reports as a failure.
                    Dim clsFolderResponse = DirectCast(JsonConvert.DeserializeObject(v_strData, GetType(clsFolderJSON)), clsFolderJSON)
                    objReturnCode.strID = clsFolderResponse.folderId

                    v_objStreamReaderData.Close()
                    v_objStreamReaderData = Nothing

                End If

                objHttpWebResponse.Close()
                objHttpWebResponse = Nothing

                m_clsMXLogging.UpdateActivityLog(921784, "Exit", eLogLevel.medium, eTraceLayer.DataAccess)

                Return objReturnCode

            Catch objException As WebException

                If IsAccountIssue(objException) Then
                    If objException.Response IsNot Nothing Then objException.Response.Close()
                    Me.m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    objReturnCode.blnSuccess = False
                    Return objReturnCode
                ElseIf objException.Message.ToString.Contains("(412)") Then
                    If objException.Response IsNot Nothing Then objException.Response.Close()
                    objReturnCode.blnSuccess = False
                    objReturnCode.blnWebException = False
                    objReturnCode.exException = Nothing
                    m_clsMXLogging.UpdateActivityLog(921975, "Error occurred while adding organization folder. " & objException.Message.ToString, eLogLevel.high, objException, eTraceLayer.DataAccess)
                    m_clsMXLogging.UpdateActivityLog(921976, "Exit", eLogLevel.medium, eTraceLayer.DataAccess)
                    Return objReturnCode
                Else
                    ' The body has to be read before the reply is closed a few lines below,
                    ' because the clash test needs its text.
                    objHttpWebResponse = CType(objException.Response, HttpWebResponse)
                    Dim v_strReadData As String = ""
                    If objHttpWebResponse IsNot Nothing Then
                        Dim v_objStreamReaderData = New StreamReader(objHttpWebResponse.GetResponseStream, System.Text.Encoding.UTF8)
                        v_strReadData = v_objStreamReaderData.ReadToEnd()
                    End If
                    If objException.Response IsNot Nothing Then objException.Response.Close()

                    ' An add clash is recognized by "not unique" in the error body and is reported
                    ' with blnNameAlreadyExist set, on every attempt.
                    If v_strReadData.ToLower.Contains("not unique") Then
                        objReturnCode.blnSuccess = False
                        objReturnCode.blnWebException = True
                        objReturnCode.exException = objException
                        objReturnCode.blnNameAlreadyExist = True
                        m_clsMXLogging.UpdateActivityLog(921979, "Add Shortcut Folder Name Already Exist.", eLogLevel.high, eTraceLayer.DataAccess)
                        m_clsMXLogging.UpdateActivityLog(921980, "Exit", eLogLevel.medium, eTraceLayer.DataAccess)
                        Return objReturnCode
                    Else
                        ' Any other error, such as a 500 or a timeout with no reply, falls through
                        ' to here. Until the limit is reached, the same folder body is posted
                        ' again on the next pass.
                        If bytNumberOfRetriesAttempted = m_bytInternetConnectionRetryAttempts Then
                            objReturnCode.blnSuccess = False
                            objReturnCode.blnWebException = True
                            objReturnCode.exException = objException
                            m_clsMXLogging.UpdateActivityLog(921977, "Network connection issues. All retries failed. " & objException.Message.ToString, eLogLevel.high, objException, eTraceLayer.DataAccess)
                            m_clsMXLogging.UpdateActivityLog(921978, "Exit", eLogLevel.medium, eTraceLayer.DataAccess)
                            Return objReturnCode
                        End If
                        bytNumberOfRetriesAttempted += CByte(1)
                        Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                        m_clsMXLogging.UpdateActivityLog(921981, "Network connection issue. Starting retry attempt " & bytNumberOfRetriesAttempted & " of " & m_bytInternetConnectionRetryAttempts, eLogLevel.medium, eTraceLayer.DataAccess)
                    End If
                End If
            Catch objException As Exception
                objReturnCode.blnSuccess = False
                objReturnCode.blnWebException = False
                objReturnCode.exException = objException
                m_clsMXLogging.UpdateActivityLog(921982, "Error occurred while adding organization folder. " & objException.Message.ToString, eLogLevel.high, objException, eTraceLayer.DataAccess)
                m_clsMXLogging.UpdateActivityLog(921983, "Exit", eLogLevel.medium, eTraceLayer.DataAccess)
                Return objReturnCode
            Finally
                If objHttpWebResponse IsNot Nothing Then objHttpWebResponse.Close()
                objHttpWebResponse = Nothing
                objHttpWebRequest = Nothing
            End Try
        Loop
        Return objReturnCode
    End Function

    ''' <summary>
    ''' Removes one folder with DELETE to .../folders/{v_strID}; no body is sent and none is read.
    ''' Error handling follows OrganizationFolderModify, except that there is no clash check, so
    ''' every WebException that is neither an account issue nor a 412 is retried.
    ''' </summary>
    Public Function OrganizationFolderDelete(v_strID As String, v_strOrganizationIdentifier As String) As ShortcutAndFolderReturnCode
        m_clsMXLogging.UpdateActivityLog(921984, "Enter", eLogLevel.medium, eTraceLayer.DataAccess)
        If m_blnAccountIssueDetected Then
            Return Nothing
        End If
        Dim objHttpWebRequest As HttpWebRequest = Nothing
        Dim objHttpWebResponse As HttpWebResponse = Nothing

        Dim bytNumberOfRetriesAttempted As Byte = 0
        Dim objReturnCode As New ShortcutAndFolderReturnCode
        objReturnCode.blnSuccess = True
        objReturnCode.blnWebException = False
        objReturnCode.exException = Nothing
        objReturnCode.strID = ""
        Do Until bytNumberOfRetriesAttempted > m_bytInternetConnectionRetryAttempts

            Try
                objHttpWebRequest = DirectCast(HttpWebRequest.Create((m_strServerURL & "/SCVmcServices/rest/organizations/" & v_strOrganizationIdentifier & "/folders/" & v_strID)), HttpWebRequest)

                objHttpWebRequest.Method = "DELETE"

                If m_strBearerToken <> "" Then
                    objHttpWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken) 'Add Bearer Token 
                Else
                    objHttpWebRequest.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                objHttpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                objHttpWebRequest.ContentType = "application/json"
                objHttpWebRequest.Accept = "application/json"

                m_clsMXLogging.UpdateActivityLog(921985, "Executing DELETE for delete shortcut organization folder to nVoq", eLogLevel.medium, eTraceLayer.DataAccess)

                objHttpWebResponse = DirectCast(objHttpWebRequest.GetResponse, HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(921986, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objHttpWebResponse.StatusCode), eLogLevel.medium, eTraceLayer.DataAccess)
                ' As with the PUT, a non-error status other than 200 still leaves the result
                ' reading as success.
                If objHttpWebResponse.StatusCode = HttpStatusCode.OK Then
                    m_clsMXLogging.UpdateActivityLog(921987, "Folder deleted.", eLogLevel.medium, eTraceLayer.DataAccess)
                    objReturnCode.blnSuccess = True
                    objReturnCode.blnWebException = False
                    objReturnCode.exException = Nothing
                End If

                objHttpWebResponse.Close()
                objHttpWebResponse = Nothing

                m_clsMXLogging.UpdateActivityLog(921988, "Exit", eLogLevel.medium, eTraceLayer.DataAccess)
                Return objReturnCode

            Catch objException As WebException
                ' The error reply is closed first because no branch below reads its body.
                ' objHttpWebResponse is still Nothing on this path, so the Finally block has
                ' nothing more to close.
                If objException.Response IsNot Nothing Then objException.Response.Close()
                If IsAccountIssue(objException) Then
                    Me.m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    objReturnCode.blnSuccess = False
                    Return objReturnCode
                ElseIf objException.Message.ToString.Contains("(412)") Then
                    objReturnCode.blnSuccess = False
                    objReturnCode.blnWebException = False
                    objReturnCode.exException = Nothing
                    m_clsMXLogging.UpdateActivityLog(921989, "Error occurred while deleting organization folder. " & objException.Message.ToString, eLogLevel.high, objException, eTraceLayer.DataAccess)
                    m_clsMXLogging.UpdateActivityLog(921990, "Exit", eLogLevel.medium, eTraceLayer.DataAccess)
                    Return objReturnCode
                Else
                    ' With a limit of 2, a server that keeps failing receives three DELETE
                    ' requests for the same ID before this returns.
                    If bytNumberOfRetriesAttempted = m_bytInternetConnectionRetryAttempts Then
                        objReturnCode.blnSuccess = False
                        objReturnCode.blnWebException = True
                        objReturnCode.exException = objException
                        m_clsMXLogging.UpdateActivityLog(921991, "Network connection issues. All retries failed. " & objException.Message.ToString, eLogLevel.high, objException, eTraceLayer.DataAccess)
                        m_clsMXLogging.UpdateActivityLog(921992, "Exit", eLogLevel.medium, eTraceLayer.DataAccess)
                        Return objReturnCode
                    End If
                    bytNumberOfRetriesAttempted += CByte(1)
                    Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(921993, "Network connection issue. Starting retry attempt " & bytNumberOfRetriesAttempted & " of " & m_bytInternetConnectionRetryAttempts, eLogLevel.medium, eTraceLayer.DataAccess)

                End If
            Catch objException As Exception
                objReturnCode.blnSuccess = False
                objReturnCode.blnWebException = False
                objReturnCode.exException = objException
                m_clsMXLogging.UpdateActivityLog(921994, "Error occurred while deleting organization folder. " & objException.Message.ToString, eLogLevel.high, objException, eTraceLayer.DataAccess)
                m_clsMXLogging.UpdateActivityLog(921995, "Exit", eLogLevel.medium, eTraceLayer.DataAccess)
                Return objReturnCode
            Finally
                If objHttpWebResponse IsNot Nothing Then objHttpWebResponse.Close()
                objHttpWebResponse = Nothing
                objHttpWebRequest = Nothing
            End Try
        Loop
        Return objReturnCode
    End Function

    ''' <summary>
    ''' Fetches the organization's folders and returns them parsed as clsFolderJSON; v_blnAllBelow
    ''' adds the show=below query. Every failure, including an earlier account issue, returns a new
    ''' empty list. An empty result therefore does not by itself show whether the organization has
    ''' no folders.
    ''' </summary>
    Public Function GetOrganizationFolders(v_strOrganizationIdentifier As String, v_blnAllBelow As Boolean) As List(Of clsFolderJSON)
        m_clsMXLogging.UpdateActivityLog(921996, "Enter", eLogLevel.medium, eTraceLayer.DataAccess)
        If m_blnAccountIssueDetected Then
            Return New List(Of clsFolderJSON)
        End If
        Dim objHttpWebRequest As HttpWebRequest = Nothing
        Dim objHttpWebResponse As HttpWebResponse = Nothing
        Dim v_strReadData = ""
        ' This stays Nothing unless a 200 reply is parsed, and it is the value returned on
        ' success.
        Dim v_lstData As List(Of clsFolderJSON) = Nothing
        Dim bytNumberOfRetriesAttempted As Byte = 0
        Do Until bytNumberOfRetriesAttempted > m_bytInternetConnectionRetryAttempts

            Try
                If v_blnAllBelow Then
                    ' The show=below query string is the only difference between the two URLs.
                    objHttpWebRequest = DirectCast(HttpWebRequest.Create((m_strServerURL & "/SCVmcServices/rest/organizations/" & v_strOrganizationIdentifier & "/folders?show=below")), HttpWebRequest)
                Else
                    objHttpWebRequest = DirectCast(HttpWebRequest.Create((m_strServerURL & "/SCVmcServices/rest/organizations/" & v_strOrganizationIdentifier & "/folders")), HttpWebRequest)
                End If
                objHttpWebRequest.Method = "GET"

                If m_strBearerToken <> "" Then
                    objHttpWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken) 'Add Bearer Token 
                Else
                    objHttpWebRequest.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                ' This GET is allowed six times the usual timeout. For example, a 30 second
                ' setting gives it 180 seconds per attempt, and each retry gets the full amount
                ' again.
                objHttpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND * 6
                objHttpWebRequest.Accept = "application/json"

                m_clsMXLogging.UpdateActivityLog(921997, "Executing GET for shortcut organization folders from nVoq", eLogLevel.medium, eTraceLayer.DataAccess)

                objHttpWebResponse = DirectCast(objHttpWebRequest.GetResponse, HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(921998, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objHttpWebResponse.StatusCode), eLogLevel.medium, eTraceLayer.DataAccess)
                If objHttpWebResponse.StatusCode = HttpStatusCode.OK Then

                    Dim v_objStreamReaderData = New StreamReader(objHttpWebResponse.GetResponseStream, System.Text.Encoding.UTF8)
                    m_clsMXLogging.UpdateActivityLog(921999, "Reading data stream", eLogLevel.low, eTraceLayer.DataAccess)
                    v_strReadData = v_objStreamReaderData.ReadToEnd()
                    m_clsMXLogging.UpdateActivityLog(922000, "Completed reading data stream", eLogLevel.low, eTraceLayer.DataAccess)
                    ' A body that is the JSON literal null parses to Nothing and is returned as it
                    ' is. That is the one path on which this method returns Nothing instead of a
                    ' list.
                    v_lstData = JsonConvert.DeserializeObject(Of List(Of clsFolderJSON))(v_strReadData)

                    v_objStreamReaderData.Close()
                    v_objStreamReaderData = Nothing

                Else
                    ' A non-error status other than 200 returns an empty list without reading the
                    ' body or retrying.
                    objHttpWebResponse.Close()
                    objHttpWebResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(922001, "Exit", eLogLevel.medium, eTraceLayer.DataAccess)
                    Return New List(Of clsFolderJSON)
                End If

                m_clsMXLogging.UpdateActivityLog(922002, "Exit", eLogLevel.medium, eTraceLayer.DataAccess)

                objHttpWebResponse.Close()
                objHttpWebResponse = Nothing

                Return v_lstData

            Catch objException As WebException
                If objException.Response IsNot Nothing Then objException.Response.Close()

                If IsAccountIssue(objException) Then
                    Me.m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return New List(Of clsFolderJSON)
                Else
                    ' There is no 412 or clash check here, so every other WebException, whatever
                    ' its status, is retried until the limit is reached.
                    If bytNumberOfRetriesAttempted = m_bytInternetConnectionRetryAttempts Then
                        m_clsMXLogging.UpdateActivityLog(922003, "Network connection issues. All retries failed. " & objException.Message.ToString, eLogLevel.high, objException, eTraceLayer.DataAccess)
                        m_clsMXLogging.UpdateActivityLog(922004, "Exit", eLogLevel.medium, eTraceLayer.DataAccess)
                        Return New List(Of clsFolderJSON)
                    End If
                    bytNumberOfRetriesAttempted += CByte(1)
                    Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(922005, "Network connection issue. Starting retry attempt " & bytNumberOfRetriesAttempted & " of " & m_bytInternetConnectionRetryAttempts, eLogLevel.medium, eTraceLayer.DataAccess)
                End If
            Catch objException As Exception
                ' A JSON parse error or any other failure that is not a WebException is logged and
                ' returns an empty list at once, without a retry.
                m_clsMXLogging.UpdateActivityLog(922006, "Error occurred while loading shortcut organization folders from nVoq. " & objException.Message.ToString, eLogLevel.high, objException, eTraceLayer.DataAccess)
                m_clsMXLogging.UpdateActivityLog(922007, "Exit", eLogLevel.medium, eTraceLayer.DataAccess)
                Return New List(Of clsFolderJSON)
            Finally
                If objHttpWebResponse IsNot Nothing Then objHttpWebResponse.Close()
                objHttpWebResponse = Nothing
                objHttpWebRequest = Nothing
            End Try

        Loop

        Return New List(Of clsFolderJSON)
    End Function
    ''' <summary>
    ''' Copies one server shortcut record, field by field, into a new
    ''' clsShortcutsAndFolders.clsShortcut without making any request. v_blnUser alone decides both
    ''' Category ("User" or "Organization") and IsUser, while the record's ownerType is copied
    ''' separately into OwnerType. There is no Try, so a Nothing argument throws
    ''' NullReferenceException to the caller.
    ''' </summary>
    Public Function ConvertNewShortcutToOld(v_clsOrganizationShortcut As clsOrganizationShortcut, v_blnUser As Boolean) As clsShortcutsAndFolders.clsShortcut
        Dim v_clsShortcut As New clsShortcutsAndFolders.clsShortcut
        ' id, visible, favorite and parentId are turned into text with CStr, and the other fields
        ' are assigned directly.
        v_clsShortcut.ID = CStr(v_clsOrganizationShortcut.id)
        If v_blnUser Then
            v_clsShortcut.Category = "User"
            v_clsShortcut.IsUser = True
        Else
            v_clsShortcut.Category = "Organization"
            v_clsShortcut.IsUser = False
        End If
        v_clsShortcut.ApplicationParameters = v_clsOrganizationShortcut.applicationParameters
        v_clsShortcut.Description = v_clsOrganizationShortcut.description
        v_clsShortcut.IsVisible = CStr(v_clsOrganizationShortcut.visible)
        v_clsShortcut.IsFavorite = CStr(v_clsOrganizationShortcut.favorite)
        v_clsShortcut.ParentID = CStr(v_clsOrganizationShortcut.parentId)
        v_clsShortcut.SpokenForm = v_clsOrganizationShortcut.spokenForm
        v_clsShortcut.WrittenForm = v_clsOrganizationShortcut.writtenForm
        v_clsShortcut.Active = v_clsOrganizationShortcut.active
        v_clsShortcut.VoiceEnabled = v_clsOrganizationShortcut.voiceEnabled
        v_clsShortcut.OwnerType = v_clsOrganizationShortcut.ownerType
        v_clsShortcut.OwnerName = v_clsOrganizationShortcut.ownerName
        v_clsShortcut.OwnerID = v_clsOrganizationShortcut.ownerId
        v_clsShortcut.InternalNotes = v_clsOrganizationShortcut.internalNotes
        v_clsShortcut.QuickTypeName = v_clsOrganizationShortcut.quickTypeName
        v_clsShortcut.Alternates = v_clsOrganizationShortcut.alternatives


        ' ShortcutType is set only when quickTypeName is one of these seven names, and then to the
        ' same text. Any other value, Nothing included, leaves ShortcutType as the new object
        ' holds it, while QuickTypeName above still carries the original name.
        Select Case v_clsOrganizationShortcut.quickTypeName
            Case "Open File"
                v_clsShortcut.ShortcutType = "Open File"
            Case "Open Web"
                v_clsShortcut.ShortcutType = "Open Web"
            Case "Template"
                v_clsShortcut.ShortcutType = "Template"
            Case "Insert"
                v_clsShortcut.ShortcutType = "Insert"
            Case "HTML"
                v_clsShortcut.ShortcutType = "HTML"
            Case "Workflow"
                v_clsShortcut.ShortcutType = "Workflow"
            Case "Keyboard"
                v_clsShortcut.ShortcutType = "Keyboard"
        End Select

        Return v_clsShortcut

    End Function


End Class
