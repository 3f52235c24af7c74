' Sends shortcut-folder and favorite changes to the server's REST service and, when the server
' accepts them, makes the same change in the local m_clsShortcutsAndFolders model. Each public
' function follows the same path. It returns at once if m_blnAccountIssueDetected is set, builds
' an HttpWebRequest with Bearer or Basic credentials, sends it and checks for one expected status
' code. It then applies the local update and reports the outcome in a ShortcutAndFolderReturnCode.
' WebExceptions are split three ways by IsAccountIssue, a "(412)" message test and the retry
' counter, so only the remaining failures are retried, with a sleep of
' m_intInternetConnectionRetryIntervalMilliseconds between tries. An account failure sets the
' shared flag and raises UnauthorizedException, which stops every later call in this file from
' reaching the server.
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports MXLOGGING
Imports Newtonsoft.Json

Partial Public Class clsCommunicationInterface


    ''' <summary>
    ''' Removing shortcut from a folder. 
    ''' Direct return of result from nVoq web service, as well as local update of shortcut/folder assigment.
    ''' </summary>
    ''' <param name="v_strID">Shortcut ID</param>
    ''' <param name="v_strFolderID">Folder ID</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ShortcutDeleteFromFolder(ByVal v_strID As String,
                                 ByVal v_strFolderID As String) As ShortcutAndFolderReturnCode
        ' Sends a DELETE for the folder and shortcut pair and, on a 200 reply, removes the
        ' shortcut from that folder locally. blnSuccess then carries the outcome of the local
        ' removal.
        m_clsMXLogging.UpdateActivityLog(921840,
                                                        "Enter", 3, 4)
        ' Once any call has flagged an account problem, this returns a new, unpopulated
        ' ShortcutAndFolderReturnCode without logging Exit or contacting the server;
        ' UnauthorizedException is not raised again here.
        If m_blnAccountIssueDetected Then
            Return New ShortcutAndFolderReturnCode
        End If
        Dim clsHttpRequest As HttpWebRequest = Nothing
        Dim clsHttpResponse As HttpWebResponse = Nothing

        ' Counts failed tries. With m_bytInternetConnectionRetryAttempts = 2 the request is sent
        ' at counts 0, 1 and 2, three sends in all. The branch taken when the count equals the
        ' limit returns, so the loop never passes the limit and the Byte cannot overflow.
        Dim bytRetryAttempt As Byte = 0
        Dim udtReturnCode As New ShortcutAndFolderReturnCode
        ' Starts as success. A non-error reply other than 200, such as 204, raises no exception
        ' and skips the status check, so it returns blnSuccess True with the local folder list
        ' unchanged.
        udtReturnCode.blnSuccess = True
        udtReturnCode.blnWebException = False
        udtReturnCode.exException = Nothing
        udtReturnCode.strID = ""

        Do Until bytRetryAttempt > m_bytInternetConnectionRetryAttempts
            Try
                ' A new request is built on every pass because an HttpWebRequest can be sent only
                ' once. The IDs are joined into the path as given, so they must already be valid
                ' URL path segments.
                clsHttpRequest = CType(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/folders/" & v_strFolderID & "/shortcuts/" & v_strID), HttpWebRequest)
                clsHttpRequest.Method = "DELETE"
                ' In Visual Basic a Nothing string compares equal to "", so both an unset and an
                ' empty token fall back to Basic authentication built from the user ID and
                ' password.
                If Not m_strBearerToken = "" Then
                    clsHttpRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    clsHttpRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                clsHttpRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND 'Convert seconds to milliseconds
                clsHttpRequest.ContentType = "application/json"
                clsHttpRequest.Accept = "application/json"
                m_clsMXLogging.UpdateActivityLog(921841,
                                            "Executing DELETE for delete shortcut folder to nVoq",
                                             3, 4)
                ' GetResponse throws a WebException for 4xx and 5xx replies, so the status test
                ' below only sees non-error codes, and failures are sorted in the WebException
                ' handler.
                clsHttpResponse = CType(clsHttpRequest.GetResponse(), HttpWebResponse)

                m_clsMXLogging.UpdateActivityLog(921842,
                                                "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(clsHttpResponse.StatusCode),
                                                 3, 4)

                If clsHttpResponse.StatusCode = HttpStatusCode.OK Then 'We delete the shortcut from the folder only on the server shortcuts are refrshed only start of calling client
                    m_clsMXLogging.UpdateActivityLog(921843,
                                                    "Shortcut removed from folder.",
                                                     3, 4)

                    udtReturnCode.blnSuccess = True
                    udtReturnCode.blnWebException = False
                    udtReturnCode.exException = Nothing

                    ' The server has already applied the change here, so a False from the local
                    ' removal gives blnSuccess False even though the server folder no longer holds
                    ' the shortcut.
                    If m_clsShortcutsAndFolders.DeleteShortcutFromFolder(v_strID, v_strFolderID) Then
                        udtReturnCode.blnSuccess = True
                    Else
                        udtReturnCode.blnSuccess = False
                    End If
                End If

                ' Closing the response releases its connection. The Finally block below closes it
                ' too where an exception left it open.
                clsHttpResponse.Close()
                clsHttpResponse = Nothing
                m_clsMXLogging.UpdateActivityLog(921844,
                                                "Exit",
                                                 3, 4)
                Return udtReturnCode
            Catch ex As Net.WebException
                ' The error reply is closed first, so its connection is released whichever branch
                ' below returns or retries.
                If ex.Response IsNot Nothing Then ex.Response.Close()
                ' Account problems are recognised by the exception status and the reply's status
                ' code, whatever the language of the framework's messages. A TLS handshake failure
                ' is handled the same way as a 401.
                If IsAccountIssue(ex) Then 'Problem with account
                    m_blnAccountIssueDetected = True 'Don't seem to be able to reset it. appdomain must be set at runtime exec

                    ' Handlers run synchronously before the return. The returned record reports
                    ' blnSuccess False, and the event signals the account problem.
                    RaiseEvent UnauthorizedException()
                    udtReturnCode.blnSuccess = False
                    Return udtReturnCode
                ElseIf ex.Message.ToString.Contains("(412)") Then
                    udtReturnCode.blnSuccess = False
                    udtReturnCode.blnWebException = False
                    udtReturnCode.exException = Nothing
                    m_clsMXLogging.UpdateActivityLog(921845,
                                                    "Error occurred while removing shortcut from folder. " & ex.Message.ToString,
                                                     1,
                                                     ex,
                                                     4)
                    m_clsMXLogging.UpdateActivityLog(921846,
                                                    "Exit",
                                                     3, 4)

                    Return udtReturnCode
                ElseIf bytRetryAttempt = m_bytInternetConnectionRetryAttempts Then
                    udtReturnCode.blnSuccess = False
                    udtReturnCode.blnWebException = True
                    udtReturnCode.exException = ex
                    m_clsMXLogging.UpdateActivityLog(921847,
                                                    "Network connection issues. All retries failed. " & ex.Message.ToString,
                                                     1,
                                                     ex,
                                                     4)
                    m_clsMXLogging.UpdateActivityLog(921848,
                                                   "Exit",
                                                    3, 4)

                    Return udtReturnCode
                Else
                    ' The counter is raised before logging, so with a limit of 3 the first failure
                    ' logs "attempt 1 of 3". The Finally block then drops the response and
                    ' request, and the loop re-checks the counter.
                    bytRetryAttempt += 1
                    Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(921849,
                                                    "Network connection issue. Starting retry attempt " & bytRetryAttempt & " of " & m_bytInternetConnectionRetryAttempts,
                                                     3, 4)
                End If
            Catch ex As Exception
                udtReturnCode.blnSuccess = False
                udtReturnCode.blnWebException = False
                udtReturnCode.exException = ex
                m_clsMXLogging.UpdateActivityLog(921850,
                                                "Error occurred while removing shortcut from folder. " & ex.Message.ToString,
                                                 1,
                                                 ex,
                                                 4)
                m_clsMXLogging.UpdateActivityLog(921851,
                                                "Exit",
                                                 3, 4)

                Return udtReturnCode
            Finally
                ' Runs on every exit from the Try, including the Returns above and the retry path,
                ' so a response left open by an exception is closed before the next try builds its
                ' own.
                If clsHttpResponse IsNot Nothing Then clsHttpResponse.Close()
                clsHttpResponse = Nothing
                clsHttpRequest = Nothing
            End Try
        Loop

        Return udtReturnCode
    End Function


    ''' <summary>
    ''' Unmarking shortcut as favorite
    ''' Direct return of result from nVoq web service, as well as local update of shortcut // only local favorite.
    ''' </summary>
    ''' <param name="v_strID">Shortcut ID</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RemoveShortcutAsFavoriteToNVOQ(ByVal v_strID As String) As ShortcutAndFolderReturnCode
        ' Sends a PATCH to the shortcut's URL with a JSON body that sets favorite to False, then
        ' on 200 clears the local favorite mark. Retries and error handling work as in
        ' ShortcutDeleteFromFolder.
        m_clsMXLogging.UpdateActivityLog(921828,
                                                        "Enter", 3, 4)
        ' Same early exit as the other functions here: once the shared account flag is set,
        ' nothing is sent and no Exit entry is logged.
        If m_blnAccountIssueDetected Then
            Return New ShortcutAndFolderReturnCode
        End If
        Dim clsHttpRequest As HttpWebRequest = Nothing
        Dim clsHttpResponse As HttpWebResponse = Nothing

        Dim bytRetryAttempt As Byte = 0
        Dim udtReturnCode As New ShortcutAndFolderReturnCode
        udtReturnCode.blnSuccess = True
        udtReturnCode.blnWebException = False
        udtReturnCode.exException = Nothing
        udtReturnCode.strID = ""

        Do Until bytRetryAttempt > m_bytInternetConnectionRetryAttempts
            Try
                ' The shortcut ID is the last path segment. SetShortcutAsFavoriteToNVOQ uses this
                ' same URL and method, and only the favorite value in the body differs.
                clsHttpRequest = CType(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/shortcuts/" & v_strID), HttpWebRequest)
                clsHttpRequest.Method = "PATCH"
                If Not m_strBearerToken = "" Then
                    clsHttpRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    clsHttpRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                clsHttpRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND 'Convert seconds to milliseconds
                clsHttpRequest.ContentType = "application/json"
                clsHttpRequest.Accept = "application/json"
                ' With Ignore, members left as Nothing are left out of the serialized body rather
                ' than sent as null.
                Dim jSetting As New JsonSerializerSettings With {
                   .NullValueHandling = NullValueHandling.Ignore
                }
                Dim shortcutPatchJSON As New clsShortcutPatchJSON
                ' favorite is set only when ShortcutsGet returns a shortcut whose ID equals
                ' v_strID exactly. If none matches, the body carries only the class's defaults and
                ' the PATCH is still sent.
                For Each shortcut As clsShortcutsAndFolders.clsShortcut In ShortcutsGet()
                    If shortcut.ID = v_strID Then
                        shortcutPatchJSON.favorite = False
                        Exit For
                    End If
                Next
                Dim myShortcutPatchJSON As String = JsonConvert.SerializeObject(shortcutPatchJSON, jSetting)
                Dim data As Byte() = Encoding.UTF8.GetBytes(myShortcutPatchJSON)
                ' Headers and content type must be set before this call, because HttpWebRequest
                ' rejects header changes once the request stream is open. Closing the stream in
                ' Finally completes the body before GetResponse reads the reply.
                Dim objStream As Stream = clsHttpRequest.GetRequestStream()
                Try
                    objStream.Write(data, 0, data.Length)
                Finally
                    objStream.Close()
                End Try
                m_clsMXLogging.UpdateActivityLog(921829,
                                            "Executing PATCH for remove shortcut as favorite to nVoq",
                                             3, 4)
                clsHttpResponse = CType(clsHttpRequest.GetResponse(), HttpWebResponse)

                m_clsMXLogging.UpdateActivityLog(921830,
                                                "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(clsHttpResponse.StatusCode),
                                                 3, 4)

                ' Only a 200 reply updates the local copy; any other non-error status leaves it
                ' untouched, and blnSuccess stays True from the start of the call.
                If clsHttpResponse.StatusCode = HttpStatusCode.OK Then
                    m_clsMXLogging.UpdateActivityLog(921831,
                                                    "Shortcut unmarked as favorite.",
                                                     3, 4)

                    udtReturnCode.blnSuccess = True
                    udtReturnCode.blnWebException = False
                    udtReturnCode.exException = Nothing

                    ' A False from the local model means the server has cleared the mark but the
                    ' local list has not, and this is reported as blnSuccess False.
                    If m_clsShortcutsAndFolders.RemoveAsFavoriteShortcut(v_strID) Then
                        udtReturnCode.blnSuccess = True
                    Else
                        udtReturnCode.blnSuccess = False
                    End If
                End If

                clsHttpResponse.Close()
                clsHttpResponse = Nothing
                m_clsMXLogging.UpdateActivityLog(921832,
                                                "Exit",
                                                 3, 4)
                Return udtReturnCode
            Catch ex As Net.WebException
                If ex.Response IsNot Nothing Then ex.Response.Close()
                ' The account branch sets only blnSuccess False. blnWebException and exException
                ' keep their initial False and Nothing, and no Exit entry is logged before
                ' returning.
                If IsAccountIssue(ex) Then 'Problem with account
                    m_blnAccountIssueDetected = True 'Don't seem to be able to reset it. appdomain must be set at runtime exec

                    RaiseEvent UnauthorizedException()
                    udtReturnCode.blnSuccess = False
                    Return udtReturnCode
                ElseIf ex.Message.ToString.Contains("(412)") Then
                    udtReturnCode.blnSuccess = False
                    udtReturnCode.blnWebException = False
                    udtReturnCode.exException = Nothing
                    m_clsMXLogging.UpdateActivityLog(921833,
                                                    "Error occurred while unmarking shortcut as favorite. " & ex.Message.ToString,
                                                     1,
                                                     ex,
                                                     4)
                    m_clsMXLogging.UpdateActivityLog(921834,
                                                    "Exit",
                                                     3, 4)

                    Return udtReturnCode
                ElseIf bytRetryAttempt = m_bytInternetConnectionRetryAttempts Then
                    udtReturnCode.blnSuccess = False
                    udtReturnCode.blnWebException = True
                    udtReturnCode.exException = ex
                    m_clsMXLogging.UpdateActivityLog(921835,
                                                    "Network connection issues. All retries failed. " & ex.Message.ToString,
                                                     1,
                                                     ex,
                                                     4)
                    m_clsMXLogging.UpdateActivityLog(921836,
                                                   "Exit",
                                                    3, 4)

                    Return udtReturnCode
                Else
                    ' The next pass rebuilds the whole request, including a fresh serialization of
                    ' the body from the current ShortcutsGet list.
                    bytRetryAttempt += 1
                    Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(921837,
                                                    "Network connection issue. Starting retry attempt " & bytRetryAttempt & " of " & m_bytInternetConnectionRetryAttempts,
                                                     3, 4)
                End If
            Catch ex As Exception
                udtReturnCode.blnSuccess = False
                udtReturnCode.blnWebException = False
                udtReturnCode.exException = ex
                m_clsMXLogging.UpdateActivityLog(921838,
                                                "Error occurred while unmarking shortcut as favorite. " & ex.Message.ToString,
                                                 1,
                                                 ex,
                                                 4)
                m_clsMXLogging.UpdateActivityLog(921839,
                                                "Exit",
                                                 3, 4)

                Return udtReturnCode
            Finally
                ' Also runs after the Returns above, so on the success path it only clears
                ' variables the Try body has already closed.
                If clsHttpResponse IsNot Nothing Then clsHttpResponse.Close()
                clsHttpResponse = Nothing
                clsHttpRequest = Nothing
            End Try
        Loop

        Return udtReturnCode
    End Function


    ''' <summary>
    ''' Marking shortcut as favorite
    ''' Direct return of result from nVoq web service, as well as local update of shortcut // only local favorite.
    ''' </summary>
    ''' <param name="v_strID">Shortcut ID</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetShortcutAsFavoriteToNVOQ(ByVal v_strID As String) As ShortcutAndFolderReturnCode
        ' Mirrors RemoveShortcutAsFavoriteToNVOQ, with favorite set True and SetAsFavoriteShortcut
        ' as the local step. The two share URL, body handling, retry limits and error branches, so
        ' a change to a shared step needs making in both.
        m_clsMXLogging.UpdateActivityLog(921816,
                                                        "Enter", 3, 4)
        ' No request is built while the account flag is set; the returned record is a new one, not
        ' the one initialised below.
        If m_blnAccountIssueDetected Then
            Return New ShortcutAndFolderReturnCode
        End If
        Dim clsHttpRequest As HttpWebRequest = Nothing
        Dim clsHttpResponse As HttpWebResponse = Nothing

        Dim bytRetryAttempt As Byte = 0
        Dim udtReturnCode As New ShortcutAndFolderReturnCode
        udtReturnCode.blnSuccess = True
        udtReturnCode.blnWebException = False
        udtReturnCode.exException = Nothing
        udtReturnCode.strID = ""

        Do Until bytRetryAttempt > m_bytInternetConnectionRetryAttempts
            Try
                ' PATCH changes only the fields present in the body, so the shortcut's other
                ' properties on the server are not resent here.
                clsHttpRequest = CType(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/shortcuts/" & v_strID), HttpWebRequest)
                clsHttpRequest.Method = "PATCH"
                If Not m_strBearerToken = "" Then
                    clsHttpRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    clsHttpRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                clsHttpRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND 'Convert seconds to milliseconds
                clsHttpRequest.ContentType = "application/json"
                clsHttpRequest.Accept = "application/json"
                Dim jSetting As New JsonSerializerSettings With {
                   .NullValueHandling = NullValueHandling.Ignore
                }
                Dim shortcutPatchJSON As New clsShortcutPatchJSON
                ' The local list decides whether favorite is set. A shortcut missing from
                ' ShortcutsGet leaves favorite unset, and the request goes out without an explicit
                ' True.
                For Each shortcut As clsShortcutsAndFolders.clsShortcut In ShortcutsGet()
                    If shortcut.ID = v_strID Then
                        shortcutPatchJSON.favorite = True
                        Exit For
                    End If
                Next
                Dim myShortcutPatchJSON As String = JsonConvert.SerializeObject(shortcutPatchJSON, jSetting)
                Dim data As Byte() = Encoding.UTF8.GetBytes(myShortcutPatchJSON)
                ' The body is written and closed before GetResponse, so each retry opens and
                ' writes a new request stream.
                Dim objStream As Stream = clsHttpRequest.GetRequestStream()
                Try
                    objStream.Write(data, 0, data.Length)
                Finally
                    objStream.Close()
                End Try
                m_clsMXLogging.UpdateActivityLog(921817,
                                            "Executing PATCH for add shortcut as favorite to nVoq",
                                             3, 4)
                clsHttpResponse = CType(clsHttpRequest.GetResponse(), HttpWebResponse)

                m_clsMXLogging.UpdateActivityLog(921818,
                                                "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(clsHttpResponse.StatusCode),
                                                 3, 4)

                ' The local favorite mark is set only after the server confirms with 200.
                If clsHttpResponse.StatusCode = HttpStatusCode.OK Then
                    m_clsMXLogging.UpdateActivityLog(921819,
                                                    "Shortcut marked as favorite.",
                                                     3, 4)

                    udtReturnCode.blnSuccess = True
                    udtReturnCode.blnWebException = False
                    udtReturnCode.exException = Nothing

                    ' blnSuccess ends as the outcome of the local update, even though the server
                    ' already holds the new favorite state.
                    If m_clsShortcutsAndFolders.SetAsFavoriteShortcut(v_strID) Then
                        udtReturnCode.blnSuccess = True
                    Else
                        udtReturnCode.blnSuccess = False
                    End If
                End If

                clsHttpResponse.Close()
                clsHttpResponse = Nothing
                m_clsMXLogging.UpdateActivityLog(921820,
                                                "Exit",
                                                 3, 4)
                Return udtReturnCode
            Catch ex As Net.WebException
                If ex.Response IsNot Nothing Then ex.Response.Close()
                ' The shared flag set here blocks all four functions in this file from then on,
                ' and the event is raised once, from this call.
                If IsAccountIssue(ex) Then 'Problem with account
                    m_blnAccountIssueDetected = True 'Don't seem to be able to reset it. appdomain must be set at runtime exec

                    RaiseEvent UnauthorizedException()
                    udtReturnCode.blnSuccess = False
                    Return udtReturnCode
                ElseIf ex.Message.ToString.Contains("(412)") Then
                    udtReturnCode.blnSuccess = False
                    udtReturnCode.blnWebException = False
                    udtReturnCode.exException = Nothing
                    m_clsMXLogging.UpdateActivityLog(921821,
                                                    "Error occurred while marking shortcut as favorite. " & ex.Message.ToString,
                                                     1,
                                                     ex,
                                                     4)
                    m_clsMXLogging.UpdateActivityLog(921822,
                                                    "Exit",
                                                     3, 4)

                    Return udtReturnCode
                ElseIf bytRetryAttempt = m_bytInternetConnectionRetryAttempts Then
                    udtReturnCode.blnSuccess = False
                    udtReturnCode.blnWebException = True
                    udtReturnCode.exException = ex
                    m_clsMXLogging.UpdateActivityLog(921823,
                                                    "Network connection issues. All retries failed. " & ex.Message.ToString,
                                                     1,
                                                     ex,
                                                     4)
                    m_clsMXLogging.UpdateActivityLog(921824,
                                                   "Exit",
                                                    3, 4)

                    Return udtReturnCode
                Else
                    ' The sleep blocks the calling thread for the whole retry interval before the
                    ' next try.
                    bytRetryAttempt += 1
                    Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(921825,
                                                    "Network connection issue. Starting retry attempt " & bytRetryAttempt & " of " & m_bytInternetConnectionRetryAttempts,
                                                     3, 4)
                End If
            Catch ex As Exception
                udtReturnCode.blnSuccess = False
                udtReturnCode.blnWebException = False
                udtReturnCode.exException = ex
                m_clsMXLogging.UpdateActivityLog(921826,
                                                "Error occurred while marking shortcut as favorite. " & ex.Message.ToString,
                                                 1,
                                                 ex,
                                                 4)
                m_clsMXLogging.UpdateActivityLog(921827,
                                                "Exit",
                                                 3, 4)

                Return udtReturnCode
            Finally
                ' Clearing clsHttpRequest lets the next pass start from a fresh request object.
                If clsHttpResponse IsNot Nothing Then clsHttpResponse.Close()
                clsHttpResponse = Nothing
                clsHttpRequest = Nothing
            End Try
        Loop

        Return udtReturnCode
    End Function


    ''' <summary>
    ''' Adding shortcut folder.   Does not add any shortcuts to the folder.  Also does not include subfolders here.
    ''' Direct return of result from nVoq web service, as well as local add of folder.
    ''' </summary>
    ''' <param name="v_strName">Name</param>
    ''' <param name="v_strDescription">Description</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ShortcutFolderAdd(ByVal v_strName As String,
                         ByVal v_strDescription As String) As ShortcutAndFolderReturnCode
        ' Creates a user-owned folder with a POST built from the name and description, then reads
        ' the server-assigned folderId from the 201 reply. The folder is added to the local model
        ' under that ID, and the ID is returned in strID.
        m_clsMXLogging.UpdateActivityLog(921780,
                                                        "Enter", 3, 4)
        ' While the account flag is set, no folder is created and strID is not filled in.
        If m_blnAccountIssueDetected Then
            Return New ShortcutAndFolderReturnCode
        End If
        Dim clsHttpRequest As HttpWebRequest = Nothing
        Dim clsHttpResponse As HttpWebResponse = Nothing

        Dim bytRetryAttempt As Byte = 0
        Dim udtReturnCode As New ShortcutAndFolderReturnCode
        udtReturnCode.blnSuccess = True
        udtReturnCode.blnWebException = False
        udtReturnCode.exException = Nothing
        udtReturnCode.strID = ""

        Do Until bytRetryAttempt > m_bytInternetConnectionRetryAttempts
            Try
                ' The POST goes to the folders collection rather than to a folder URL, because the
                ' server assigns the new folder's ID.
                clsHttpRequest = CType(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/folders"), HttpWebRequest)
                clsHttpRequest.Method = "POST"
                If Not m_strBearerToken = "" Then
                    clsHttpRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    clsHttpRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                clsHttpRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND 'Convert seconds to milliseconds
                clsHttpRequest.ContentType = "application/json"
                clsHttpRequest.Accept = "application/json"
                Dim jSetting As New JsonSerializerSettings With {
                    .NullValueHandling = NullValueHandling.Ignore
                }
                ' id is sent as 0 and ownerType is fixed to "user". Under the Ignore setting, a
                ' name or description of Nothing is left out of the body.
                Dim folderJSON As New clsFolderJSON
                folderJSON.id = 0
                folderJSON.name = v_strName
                folderJSON.description = v_strDescription
                folderJSON.ownerType = "user"
                Dim myFolderJSON As String = JsonConvert.SerializeObject(folderJSON, jSetting)
                Dim data As Byte() = Encoding.UTF8.GetBytes(myFolderJSON)
                Dim objStream As Stream = clsHttpRequest.GetRequestStream()
                Try
                    objStream.Write(data, 0, data.Length)
                Finally
                    objStream.Close()
                End Try

                m_clsMXLogging.UpdateActivityLog(921781,
                                            "Executing POST for add shortcut folder to nVoq",
                                             3, 4)
                ' GetRequestStream has already been closed, so this call completes the POST and
                ' waits for the reply up to the timeout.
                clsHttpResponse = CType(clsHttpRequest.GetResponse(), HttpWebResponse)

                m_clsMXLogging.UpdateActivityLog(921782,
                                                "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(clsHttpResponse.StatusCode),
                                                 3, 4)

                ' Only 201 Created counts here. A 200 reply would return blnSuccess True with
                ' strID still "" and no local folder added.
                If clsHttpResponse.StatusCode = HttpStatusCode.Created Then 'We add the folder to the system.  This does not include subfolders
                    m_clsMXLogging.UpdateActivityLog(921783,
                                                    "Folder added.",
                                                     3, 4)

                    udtReturnCode.blnSuccess = True
                    udtReturnCode.blnWebException = False
                    udtReturnCode.exException = Nothing

                    ' Reads the whole reply as UTF-8. A body that is not valid JSON, or the
                    ' literal null, makes deserialization or the folderId access throw, and the
                    ' general handler then reports blnSuccess False.
                    Dim oResponseReader As StreamReader = New StreamReader(clsHttpResponse.GetResponseStream(), System.Text.Encoding.UTF8)
                    Dim myShortCutFolderJSON As String = oResponseReader.ReadToEnd()
                    Dim folder As clsFolderJSON = DirectCast(JsonConvert.DeserializeObject(myShortCutFolderJSON, GetType(clsFolderJSON)), clsFolderJSON)
                    ' strID is set before the local add, so it holds the server's ID even when
                    ' AddFolder fails and blnSuccess comes back False.
                    udtReturnCode.strID = folder.folderId
                    oResponseReader.Close()
                    oResponseReader = Nothing

                    ' The local folder is created with the server's ID and the caller's name and
                    ' description, not values read back from the reply.
                    If Me.m_clsShortcutsAndFolders.AddFolder(udtReturnCode.strID, v_strName, v_strDescription) Then
                        udtReturnCode.blnSuccess = True
                    Else
                        udtReturnCode.blnSuccess = False
                    End If
                End If

                clsHttpResponse.Close()
                clsHttpResponse = Nothing
                m_clsMXLogging.UpdateActivityLog(921784,
                                                "Exit",
                                                 3, 4)
                Return udtReturnCode
            Catch ex As Net.WebException
                If ex.Response IsNot Nothing Then ex.Response.Close()
                ' An account problem here leaves strID "", since the reply is never parsed.
                If IsAccountIssue(ex) Then 'Problem with account
                    m_blnAccountIssueDetected = True 'Don't seem to be able to reset it. appdomain must be set at runtime exec

                    RaiseEvent UnauthorizedException()
                    udtReturnCode.blnSuccess = False
                    Return udtReturnCode
                ElseIf ex.Message.ToString.Contains("(412)") Then
                    udtReturnCode.blnSuccess = False
                    udtReturnCode.blnWebException = False
                    udtReturnCode.exException = Nothing
                    m_clsMXLogging.UpdateActivityLog(921785,
                                                    "Error occurred while adding folder. " & ex.Message.ToString,
                                                     1,
                                                     ex,
                                                     4)
                    m_clsMXLogging.UpdateActivityLog(921786,
                                                    "Exit",
                                                     3, 4)

                    Return udtReturnCode
                ElseIf bytRetryAttempt = m_bytInternetConnectionRetryAttempts Then
                    udtReturnCode.blnSuccess = False
                    udtReturnCode.blnWebException = True
                    udtReturnCode.exException = ex
                    m_clsMXLogging.UpdateActivityLog(921787,
                                                    "Network connection issues. All retries failed. " & ex.Message.ToString,
                                                     1,
                                                     ex,
                                                     4)
                    m_clsMXLogging.UpdateActivityLog(921788,
                                                   "Exit",
                                                    3, 4)

                    Return udtReturnCode
                Else
                    ' A retry repeats the whole POST. If the server created the folder but the
                    ' reply was lost, a second folder with the same name may result.
                    bytRetryAttempt += 1
                    Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(921789,
                                                    "Network connection issue. Starting retry attempt " & bytRetryAttempt & " of " & m_bytInternetConnectionRetryAttempts,
                                                     3, 4)
                End If
            Catch ex As Exception
                udtReturnCode.blnSuccess = False
                udtReturnCode.blnWebException = False
                udtReturnCode.exException = ex
                m_clsMXLogging.UpdateActivityLog(921790,
                                                "Error occurred while adding folder. " & ex.Message.ToString,
                                                 1,
                                                 ex,
                                                 4)
                m_clsMXLogging.UpdateActivityLog(921791,
                                                "Exit",
                                                 3, 4)

                Return udtReturnCode
            Finally
                ' A response left open by a failed parse is closed here, because the Return in the
                ' general handler does not close it.
                If clsHttpResponse IsNot Nothing Then clsHttpResponse.Close()
                clsHttpResponse = Nothing
                clsHttpRequest = Nothing
            End Try
        Loop

        Return udtReturnCode
    End Function
End Class
