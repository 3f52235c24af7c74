' Sends edits and deletions of user shortcuts and shortcut folders to a REST service and, after a
' 200 reply, applies the same change to the local cache held by m_clsShortcutsAndFolders. All four
' methods follow one pattern. Each one returns at once if an account problem was already flagged,
' builds a fresh HttpWebRequest for each attempt with Bearer or Basic authorization, and retries
' only on WebExceptions that are neither account problems nor 412 replies, sleeping between
' attempts. The ShortcutAndFolderReturnCode result separates four outcomes through blnSuccess,
' blnWebException and exException: success, a rejected request, a network failure after all
' retries, and any other exception. ShortcutModify calls ShortcutFolderModify for the shortcut's
' folder, and both ShortcutModify and ShortcutDelete then regenerate grammar and raise
' ShortcutChanged. An account problem sets the shared m_blnAccountIssueDetected flag, and none of
' these methods clears it.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json

Partial Public Class clsCommunicationInterface

#Region " Class level variables "

    'Call timeout - specify in seconds to avoid long delays if the server/network is not available
    'MXLogging object to handle logging transaction requests

#End Region

#Region "OAuthParameters"

#End Region

    ''' <summary>
    ''' delete the specified folder
    ''' </summary>
    ''' <param name="v_strID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ShortcutFolderDelete(ByVal v_strID As String) As ShortcutAndFolderReturnCode

        ' Deletes folder v_strID on the server and, on a 200 reply, removes it from the local
        ' cache; blnSuccess ends True only if both steps succeed. Unlike ShortcutModify and
        ' ShortcutDelete, it neither regenerates grammar nor raises ShortcutChanged.
        m_clsMXLogging.UpdateActivityLog(921768, "Enter", 3, 4)

        ' Once any call has flagged an account problem, no request is made.
        ' ShortcutAndFolderReturnCode is used as a value type here, because its fields are set
        ' without New, so Nothing returns a default value. In it blnSuccess is False and strID is
        ' Nothing, not the empty string set below.
        If m_blnAccountIssueDetected = True Then
            Return Nothing
        End If

        Dim httpWebRequest As HttpWebRequest = Nothing
        Dim httpWebResponse As HttpWebResponse = Nothing

        ' Counts failed attempts that were retried. Being a Byte it can hold at most 255, but it
        ' never passes m_bytInternetConnectionRetryAttempts: the catch below returns when the two
        ' are equal, before incrementing.
        Dim bytConnectionRetryCounter As Byte = 0
        Dim objReturn As ShortcutAndFolderReturnCode

        ' Defaults for a successful call. Only the branches that return change these fields, so a
        ' retried attempt starts with them unchanged.
        objReturn.blnSuccess = True
        objReturn.blnWebException = False
        objReturn.exException = Nothing
        objReturn.strID = ""

        ' Allows m_bytInternetConnectionRetryAttempts + 1 attempts in all. With the setting at 2:
        ' attempt 1 fails at counter 0 and moves it to 1, attempt 2 moves it to 2, and attempt 3
        ' fails with the counter equal to 2 and returns the network failure. The catch returns
        ' before this condition can end the loop.
        Do Until bytConnectionRetryCounter > m_bytInternetConnectionRetryAttempts
            Try
                ' A new request object is built on every pass because an HttpWebRequest can be
                ' sent only once.
                httpWebRequest = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/folders/" & v_strID), HttpWebRequest)

                httpWebRequest.Method = "DELETE"

                ' A non-empty bearer token takes precedence; the header then carries the user ID
                ' and the token joined by a colon, not the token alone. Otherwise HTTP Basic
                ' credentials are sent as Base64 of user:password.
                If (m_strBearerToken <> "") Then
                    httpWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    httpWebRequest.Headers.Add("Authorization", "Basic " & System.Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If

                ' HttpWebRequest.Timeout is in milliseconds, so the seconds setting is scaled by
                ' the constant. Each attempt can block up to this long, plus the retry sleep
                ' between attempts.
                httpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                httpWebRequest.ContentType = "application/json"
                httpWebRequest.Accept = "application/json"

                'Make the call to the web server
                'Wait for the web request to timeout if the server/network is unavailable so the app doesn't lock up
                m_clsMXLogging.UpdateActivityLog(921770, "Executing DELETE for delete shortcut folder to nVoq", 3, 4)
                ' GetResponse throws a WebException for error statuses (4xx, 5xx) and for failures
                ' such as timeouts or unreachable hosts, so those go to the catch below. Only a
                ' reply without an error status reaches the status test.
                httpWebResponse = DirectCast(httpWebRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(921771, "Web response status code:=" + m_clsUtility.WebResponseStatusCodeToString(httpWebResponse.StatusCode), 3, 4)

                ' The cache is touched only on a 200. Because the server already holds the
                ' deletion, a failed cache delete shows as blnSuccess False with no exception
                ' attached.
                If httpWebResponse.StatusCode = HttpStatusCode.OK Then
                    m_clsMXLogging.UpdateActivityLog(921772, "Folder deleted.", 3, 4)
                    objReturn.blnSuccess = True
                    objReturn.blnWebException = False
                    objReturn.exException = Nothing
                    If m_clsShortcutsAndFolders.DeleteFolder(v_strID) Then
                        objReturn.blnSuccess = True
                    Else
                        objReturn.blnSuccess = False
                    End If
                End If

                httpWebResponse.Close()
                httpWebResponse = Nothing
                m_clsMXLogging.UpdateActivityLog(921769, "Exit", 3, 4)
                Return objReturn
            Catch exWebException As System.Net.WebException
                ' The error reply is closed first so its connection is released whichever branch
                ' returns or retries.
                If exWebException.Response IsNot Nothing Then exWebException.Response.Close()
                ' These cases are told apart by the exception status and the reply's status
                ' code. Both count as account problems: there is no retry, the flag is set,
                ' blnSuccess is False and the caller learns of it through the event.
                If IsAccountIssue(exWebException) Then
                    objReturn.blnSuccess = False
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return objReturn
                ElseIf exWebException.Message.ToString().Contains("(412)") Then
                    objReturn.blnSuccess = False
                    objReturn.blnWebException = False
                    objReturn.exException = Nothing
                    m_clsMXLogging.UpdateActivityLog(921773, "Error occurred while deleting folder. " & exWebException.Message.ToString(), 1, exWebException, 4)
                    m_clsMXLogging.UpdateActivityLog(921774, "Exit", 3, 4)
                    Return objReturn
                End If
                ' Any other WebException counts as a network problem. The last allowed attempt
                ' returns it with blnWebException True and the exception attached; earlier
                ' attempts sleep and try again.
                If bytConnectionRetryCounter = m_bytInternetConnectionRetryAttempts Then
                    objReturn.blnSuccess = False
                    objReturn.blnWebException = True
                    objReturn.exException = exWebException
                    m_clsMXLogging.UpdateActivityLog(921775, "Network connection issues. All retries failed. " & exWebException.Message.ToString(), 1, exWebException, 4)
                    m_clsMXLogging.UpdateActivityLog(921776, "Exit", 3, 4)
                    Return objReturn
                Else
                    bytConnectionRetryCounter += 1
                    ' Sleep blocks the calling thread. Example: a 10 second timeout, 2 retries and
                    ' a 1000 ms interval can hold the caller about 32 seconds before the failure
                    ' returns (three 10 second attempts plus two 1 second sleeps).
                    System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(921777, "Network connection issue. Starting retry attempt " & bytConnectionRetryCounter & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
                End If
            Catch exException As Exception
                ' Non-web errors, such as one thrown by the cache call, are not retried. They are
                ' reported with blnWebException False and the exception attached.
                objReturn.blnSuccess = False
                objReturn.blnWebException = False
                objReturn.exException = exException
                m_clsMXLogging.UpdateActivityLog(921778, "Error occurred while deleting folder. " & exException.Message.ToString(), 1, exException, 4)
                m_clsMXLogging.UpdateActivityLog(921779, "Exit", 3, 4)
                Return objReturn
            Finally
                ' The response is closed on the success path above, and here where an
                ' exception left it open.
                If httpWebResponse IsNot Nothing Then httpWebResponse.Close()
                httpWebResponse = Nothing
                httpWebRequest = Nothing
            End Try
        Loop
        Return objReturn
    End Function

    ''' <summary>
    ''' Modify a shortcut folder
    ''' </summary>
    ''' <param name="v_strID"></param>
    ''' <param name="v_strName"></param>
    ''' <param name="v_strDescription"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ShortcutFolderModify(ByVal v_strID As String, ByVal v_strName As String, ByVal v_strDescription As String) As ShortcutAndFolderReturnCode

        'Set blnSuccess to false if modifying folder fails
        m_clsMXLogging.UpdateActivityLog(921756, "Enter", 3, 4)

        ' Rewrites folder v_strID on the server with the given name and description and its full
        ' list of member shortcuts, then copies the name and description into the cache.
        ' ShortcutModify also calls it, with the folder's current values, to resend the membership
        ' list. The account flag check works as in ShortcutFolderDelete.
        If m_blnAccountIssueDetected = True Then
            Return Nothing
        End If

        Dim httpWebRequest As HttpWebRequest = Nothing
        Dim httpWebResponse As HttpWebResponse = Nothing

        Dim bytConnectionRetryCounter As Byte = 0
        Dim objReturn As ShortcutAndFolderReturnCode

        objReturn.blnSuccess = True
        objReturn.blnWebException = False
        objReturn.exException = Nothing
        objReturn.strID = ""

        ' Retry rules match ShortcutFolderDelete: up to m_bytInternetConnectionRetryAttempts + 1
        ' attempts, with the JSON body below rebuilt from scratch on each one.
        Do Until bytConnectionRetryCounter > m_bytInternetConnectionRetryAttempts
            Try
                httpWebRequest = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/folders/" & v_strID), HttpWebRequest)

                httpWebRequest.Method = "PUT"

                If (m_strBearerToken <> "") Then
                    httpWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    httpWebRequest.Headers.Add("Authorization", "Basic " & System.Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If

                httpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                httpWebRequest.ContentType = "application/json"
                httpWebRequest.Accept = "application/json"

                Dim objSerializerSettings As JsonSerializerSettings = New JsonSerializerSettings()

                ' Null properties are left out of the JSON, so a Nothing description is omitted
                ' rather than sent as null; an empty string is still sent.
                objSerializerSettings.NullValueHandling = NullValueHandling.Ignore

                Dim objFolder As clsFolderJSON = New clsFolderJSON()
                ' Passes the ID through an Integer so the body carries its plain numeric form,
                ' e.g. "007" becomes "7". A non-numeric ID throws here, before any request goes
                ' out, and ends in the general catch without a retry.
                objFolder.id = CStr(CInt(v_strID))
                objFolder.name = v_strName
                objFolder.description = v_strDescription

                ' Membership is rebuilt from all shortcuts. Each shortcut whose FolderIn contains
                ' exactly v_strID contributes its ID; this compares strings, not the normalized
                ' ID. A shortcut that lists the folder twice is added twice, and a folder with no
                ' members sends an empty list rather than omitting the field.
                Dim lstFolderShortcuts As New List(Of String)

                For Each objShortcut As clsShortcutsAndFolders.clsShortcut In ShortcutsGet()

                    For Each strFolder As String In objShortcut.FolderIn

                        If strFolder = v_strID Then
                            lstFolderShortcuts.Add(objShortcut.ID)
                        End If

                    Next

                Next

                objFolder.shortcuts = lstFolderShortcuts

                Dim strRawJSONString As String = JsonConvert.SerializeObject(objFolder, objSerializerSettings)
                Dim bytByteArray As Byte() = Encoding.UTF8.GetBytes(strRawJSONString)
                ' The body must be fully written and the stream closed before GetResponse, which
                ' then sends the request. The inner Finally closes the stream even if Write
                ' throws.
                Dim dataStream As Stream = httpWebRequest.GetRequestStream()
                Try
                    'Write the data bytes to the stream
                    dataStream.Write(bytByteArray, 0, bytByteArray.Length)
                Finally
                    'Close the stream to prevent resource leak
                    dataStream.Close()
                End Try

                'Make the call to the web server
                'Wait for the web request to timeout if the server/network is unavailable so the app doesn't lock up
                m_clsMXLogging.UpdateActivityLog(921757, "Executing PUT for modify shortcut folder to nVoq", 3, 4)
                httpWebResponse = DirectCast(httpWebRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(921758, "Web response status code:=" + m_clsUtility.WebResponseStatusCodeToString(httpWebResponse.StatusCode), 3, 4)

                ' Only a 200 updates the cache. ModifyFolder receives only the name and
                ' description; the rebuilt shortcut list goes to the server alone.
                If httpWebResponse.StatusCode = HttpStatusCode.OK Then
                    m_clsMXLogging.UpdateActivityLog(921759, "Folder modified.", 3, 4)
                    'Set blnSuccess to false if modifying folder fails
                    objReturn.blnSuccess = True
                    objReturn.blnWebException = False
                    objReturn.exException = Nothing
                    'modify folder to shortcuts

                    If m_clsShortcutsAndFolders.ModifyFolder(v_strID, v_strName, v_strDescription) Then
                        objReturn.blnSuccess = True
                    Else
                        objReturn.blnSuccess = False
                    End If

                End If

                httpWebResponse.Close()
                httpWebResponse = Nothing
                m_clsMXLogging.UpdateActivityLog(921760, "Exit", 3, 4)
                Return objReturn
            Catch exWebException As System.Net.WebException
                If exWebException.Response IsNot Nothing Then exWebException.Response.Close()
                ' Account and 412 handling match ShortcutFolderDelete. In the account case
                ' blnWebException and exException keep their initial False and Nothing, the same
                ' as for a 412, so callers tell the two apart by the UnauthorizedException event
                ' and the flag.
                If IsAccountIssue(exWebException) Then
                    objReturn.blnSuccess = False
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return objReturn
                ElseIf exWebException.Message.ToString().Contains("(412)") Then
                    objReturn.blnSuccess = False
                    objReturn.blnWebException = False
                    objReturn.exException = Nothing
                    m_clsMXLogging.UpdateActivityLog(921761, "Error occurred while modifying folder. " & exWebException.Message.ToString(), 1, exWebException, 4)
                    m_clsMXLogging.UpdateActivityLog(921762, "Exit", 3, 4)
                    Return objReturn
                End If

                ' The last allowed attempt reports the network failure; any earlier attempt
                ' sleeps, then rebuilds both the request and the body.
                If bytConnectionRetryCounter = m_bytInternetConnectionRetryAttempts Then
                    objReturn.blnSuccess = False
                    objReturn.blnWebException = True
                    objReturn.exException = exWebException
                    m_clsMXLogging.UpdateActivityLog(921763, "Network connection issues. All retries failed. " & exWebException.Message.ToString(), 1, exWebException, 4)
                    m_clsMXLogging.UpdateActivityLog(921764, "Exit", 3, 4)
                    Return objReturn
                Else
                    bytConnectionRetryCounter += 1
                    System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(921765, "Network connection issue. Starting retry attempt " & bytConnectionRetryCounter & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
                End If
            Catch exException As Exception
                ' Covers failures from CInt, ShortcutsGet, serialization and the cache update;
                ' none of them is retried.
                objReturn.blnSuccess = False
                objReturn.blnWebException = False
                objReturn.exException = exException
                m_clsMXLogging.UpdateActivityLog(921766, "Error occurred while modifying folder. " & exException.Message.ToString(), 1, exException, 4)
                m_clsMXLogging.UpdateActivityLog(921767, "Exit", 3, 4)
                Return objReturn
            Finally
                If httpWebResponse IsNot Nothing Then httpWebResponse.Close()
                httpWebResponse = Nothing
                httpWebRequest = Nothing
            End Try
        Loop
        Return objReturn
    End Function

    ''' <summary>
    ''' Modify a shortcut. Shortcuts are overwritten entirely when modified
    ''' </summary>
    ''' <param name="v_strID"></param>
    ''' <param name="v_strSpokenForm"></param>
    ''' <param name="v_strWrittenForm"></param>
    ''' <param name="v_shtType"></param>
    ''' <param name="v_strApplicationParameters"></param>
    ''' <param name="v_strFolderID"></param>
    ''' <param name="v_strDescription"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ShortcutModify(ByVal v_strID As String,
                                   ByVal v_strSpokenForm As String,
                                   ByVal v_strWrittenForm As String,
                                   ByVal v_shtType As Short,
                                   ByVal v_strApplicationParameters As String,
                                   ByVal v_strFolderID As String,
                                   ByVal v_strDescription As String,
                                   ByVal v_strInternalNotes As String,
                                   ByVal v_blnIsVisible As Boolean,
                                   ByVal v_blnIsVoiceEnabled As Boolean,
                                   ByVal v_lstAlternates As List(Of clsShortcutAlternate),
                                   ByVal v_strLinks As String) As ShortcutAndFolderReturnCode


        ' Sends the complete shortcut to the server with PUT, replacing it there. On a 200 it
        ' updates the cache, resends the membership of folder v_strFolderID, regenerates grammar
        ' unless m_blnIsAdminWithNoDictation is set, and raises ShortcutChanged.
        m_clsMXLogging.UpdateActivityLog(921792, "Enter", 3, 4)

        If m_blnAccountIssueDetected = True Then
            Return Nothing
        End If

        Dim httpWebRequest As HttpWebRequest = Nothing
        Dim httpWebResponse As HttpWebResponse = Nothing


        Dim bytConnectionRetryCounter As Byte = 0
        Dim objReturn As ShortcutAndFolderReturnCode

        objReturn.blnSuccess = True
        objReturn.blnWebException = False
        objReturn.exException = Nothing
        objReturn.strID = ""

        ' Retry rules match ShortcutFolderDelete. v_strWrittenForm is a ByVal parameter whose
        ' value carries over from one pass to the next, which is why the wrapping below checks the
        ' counter.
        Do Until bytConnectionRetryCounter > m_bytInternetConnectionRetryAttempts
            Try
                httpWebRequest = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/shortcuts/" & v_strID), HttpWebRequest)

                httpWebRequest.Method = "PUT"

                If (m_strBearerToken <> "") Then
                    httpWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    httpWebRequest.Headers.Add("Authorization", "Basic " & System.Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If

                httpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                httpWebRequest.ContentType = "application/json"
                httpWebRequest.Accept = "application/json"

                Dim objSerializerSettings As JsonSerializerSettings = New JsonSerializerSettings()

                objSerializerSettings.NullValueHandling = NullValueHandling.Ignore

                Dim objShortcut As clsShortcutJSON = New clsShortcutJSON()

                Dim strTypeDescription As String = ""

                ' Maps the numeric type to the type name the server receives. Keyboard, Correction
                ' and NameAddressList are all sent as Keyboard, while the cache still receives the
                ' original v_shtType. A type that matches no case leaves the name empty;
                ' NullValueHandling.Ignore drops only nulls, so quickTypeName is then sent as an
                ' empty string.
                Select Case v_shtType
                    Case ShortcutTypes.HTML
                        strTypeDescription = "HTML"
                    Case ShortcutTypes.Template
                        strTypeDescription = "Template"
                    Case ShortcutTypes.Insert
                        strTypeDescription = "Insert"

                    Case ShortcutTypes.Keyboard, ShortcutTypes.Correction, ShortcutTypes.NameAddressList
                        strTypeDescription = "Keyboard"

                    Case ShortcutTypes.OpenFile
                        strTypeDescription = "Open File"
                    Case ShortcutTypes.OpenWeb
                        strTypeDescription = "Open Web"
                    Case ShortcutTypes.Workflow
                        strTypeDescription = "Workflow"
                        ' Workflow-type written forms are wrapped before serializing, once,
                        ' on the first attempt. The wrapped text is also what the cache
                        ' receives below.
                        If bytConnectionRetryCounter = 0 Then v_strWrittenForm = WrapWithComments(v_strWrittenForm)

                    ' These numeric type codes get the same treatment as Workflow: the written
                    ' form is wrapped once and the type is sent as Workflow. Without the counter
                    ' check, a retry would wrap text that is already wrapped.
                    Case 8, 9, 11, 12, 13, 15, 16, 17, 18, 19
                        If bytConnectionRetryCounter = 0 Then v_strWrittenForm = WrapWithComments(v_strWrittenForm)
                        strTypeDescription = "Workflow"

                End Select

                ' A non-numeric v_strID throws here, before the request body is written, and ends
                ' in the general catch without a retry.
                objShortcut.id = CInt(v_strID)
                objShortcut.description = v_strDescription
                objShortcut.internalNotes = v_strInternalNotes
                objShortcut.quickTypeName = strTypeDescription
                objShortcut.spokenForm = v_strSpokenForm
                objShortcut.writtenForm = v_strWrittenForm
                objShortcut.applicationParameters = v_strApplicationParameters
                ' ownerType and active are fixed for every modify. v_strFolderID, v_lstAlternates
                ' and v_strLinks are not part of the body and go only to the cache; folder
                ' membership reaches the server through ShortcutFolderModify below.
                objShortcut.ownerType = "user"
                objShortcut.active = True
                objShortcut.visible = v_blnIsVisible
                objShortcut.voiceEnabled = v_blnIsVoiceEnabled

                Dim strRawJSONString As String = JsonConvert.SerializeObject(objShortcut, objSerializerSettings)
                Dim bytByteArray As Byte() = Encoding.UTF8.GetBytes(strRawJSONString)

                Dim dataStream As Stream = httpWebRequest.GetRequestStream()
                Try
                    'Write the data bytes to the stream
                    dataStream.Write(bytByteArray, 0, bytByteArray.Length)
                Finally
                    'Close the stream to prevent resource leak
                    dataStream.Close()
                End Try

                'Make the call to the web server
                'Wait for the web request to timeout if the server/network is unavailable so the app doesn't lock up
                m_clsMXLogging.UpdateActivityLog(921793, "Executing PUT for modifying shortcut to nVoq", 3, 4)
                httpWebResponse = DirectCast(httpWebRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(921794, "Web response status code:=" + m_clsUtility.WebResponseStatusCodeToString(httpWebResponse.StatusCode), 3, 4)

                ' Every step in this block runs only on a 200. An exception from any of them lands
                ' in the general catch, so the result then reports failure even though the server
                ' already accepted the change.
                If httpWebResponse.StatusCode = HttpStatusCode.OK Then
                    m_clsMXLogging.UpdateActivityLog(921795, "Shortcut modified.", 3, 4)
                    objReturn.blnSuccess = True
                    objReturn.blnWebException = False
                    objReturn.exException = Nothing
                    'modify shortcut to cache folder
                    If m_clsShortcutsAndFolders.ModifyShortcut(v_strID, v_strWrittenForm, v_strSpokenForm, v_strDescription, v_strFolderID, v_strApplicationParameters, v_shtType, strTypeDescription, v_strInternalNotes, v_blnIsVisible,
                                                               v_blnIsVoiceEnabled, v_lstAlternates, v_strLinks) Then
                        objReturn.blnSuccess = True
                    Else
                        objReturn.blnSuccess = False
                    End If

                    ' Runs after the cache update. Only the first folder whose ID equals
                    ' v_strFolderID is resent, with its current name and description; if none
                    ' matches, no folder request is made. The nested call's return value is
                    ' ignored, so a folder failure does not change objReturn, but an account
                    ' problem there still sets the flag and raises UnauthorizedException.
                    For Each objFolder As clsShortcutsAndFolders.clsFolder In ShortcutFoldersGet()
                        If objFolder.ID = v_strFolderID Then
                            ShortcutFolderModify(objFolder.ID, objFolder.FolderName, objFolder.Description)
                            Exit For
                        End If
                    Next

                    ' GenerateGrammarForMatchingService is called before ShortcutChanged is
                    ' raised, and is skipped entirely when m_blnIsAdminWithNoDictation is True.
                    If m_blnIsAdminWithNoDictation = False Then
                        GenerateGrammarForMatchingService()
                    End If

                    RaiseEvent ShortcutChanged()

                End If

                httpWebResponse.Close()
                httpWebResponse = Nothing
                m_clsMXLogging.UpdateActivityLog(921796, "Exit", 3, 4)
                Return objReturn
            Catch exWebException As System.Net.WebException
                If exWebException.Response IsNot Nothing Then exWebException.Response.Close()
                If IsAccountIssue(exWebException) Then
                    objReturn.blnSuccess = False
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return objReturn
                ElseIf exWebException.Message.ToString().Contains("(412)") Then
                    objReturn.blnSuccess = False
                    objReturn.blnWebException = False
                    objReturn.exException = Nothing
                    m_clsMXLogging.UpdateActivityLog(921797, "Error occurred while modifying shortcut. Possible duplicate spoken/written form. " & exWebException.Message.ToString(), 1, exWebException, 4)
                    m_clsMXLogging.UpdateActivityLog(921798, "Exit", 3, 4)
                    Return objReturn
                End If

                ' On every network failure, including the last, the cache, the folder and the
                ' grammar are left untouched.
                If bytConnectionRetryCounter = m_bytInternetConnectionRetryAttempts Then
                    objReturn.blnSuccess = False
                    objReturn.blnWebException = True
                    objReturn.exException = exWebException
                    m_clsMXLogging.UpdateActivityLog(921799, "Network connection issues. All retries failed. " & exWebException.Message.ToString(), 1, exWebException, 4)
                    m_clsMXLogging.UpdateActivityLog(921800, "Exit", 3, 4)
                    Return objReturn
                Else
                    bytConnectionRetryCounter += 1
                    System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(921801, "Network connection issue. Starting retry attempt " & bytConnectionRetryCounter & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
                End If
            Catch exException As Exception
                ' Covers failures thrown after a 200 as well as before the request, and none of
                ' them is retried.
                objReturn.blnSuccess = False
                objReturn.blnWebException = False
                objReturn.exException = exException
                m_clsMXLogging.UpdateActivityLog(921802, "Error occurred while modifying shortcut. " & exException.Message.ToString(), 1, exException, 4)
                m_clsMXLogging.UpdateActivityLog(921803, "Exit", 3, 4)
                Return objReturn
            Finally
                If httpWebResponse IsNot Nothing Then httpWebResponse.Close()
                httpWebResponse = Nothing
                httpWebRequest = Nothing
            End Try
        Loop
        Return objReturn
    End Function

    ''' <summary>
    ''' delete the specified shortcut
    ''' </summary>
    ''' <param name="v_strID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ShortcutDelete(ByVal v_strID As String) As ShortcutAndFolderReturnCode

        ' Deletes shortcut v_strID on the server and, on a 200, from the cache. It then
        ' regenerates grammar unless m_blnIsAdminWithNoDictation is set, and raises
        ' ShortcutChanged. Unlike ShortcutModify, it sends no folder update.
        m_clsMXLogging.UpdateActivityLog(921804, "Enter", 3, 4)

        If m_blnAccountIssueDetected = True Then
            Return Nothing
        End If

        Dim httpWebRequest As HttpWebRequest = Nothing
        Dim httpWebResponse As HttpWebResponse = Nothing


        Dim bytConnectionRetryCounter As Byte = 0
        Dim objReturn As ShortcutAndFolderReturnCode

        objReturn.blnSuccess = True
        objReturn.blnWebException = False
        objReturn.exException = Nothing
        objReturn.strID = ""

        ' Same retry rules as the other methods: m_bytInternetConnectionRetryAttempts + 1
        ' attempts, with a sleep between them.
        Do Until bytConnectionRetryCounter > m_bytInternetConnectionRetryAttempts
            Try
                httpWebRequest = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/shortcuts/" & v_strID), HttpWebRequest)

                httpWebRequest.Method = "DELETE"

                If (m_strBearerToken <> "") Then
                    httpWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    httpWebRequest.Headers.Add("Authorization", "Basic " & System.Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If

                httpWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                httpWebRequest.ContentType = "application/json"
                httpWebRequest.Accept = "application/json"

                'Make the call to the web server
                'Wait for the web request to timeout if the server/network is unavailable so the app doesn't lock up
                m_clsMXLogging.UpdateActivityLog(921805, "Executing DELETE for delete shortcut to nVoq", 3, 4)
                httpWebResponse = DirectCast(httpWebRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(921806, "Web response status code:=" + m_clsUtility.WebResponseStatusCodeToString(httpWebResponse.StatusCode), 3, 4)

                ' A 200 alone does not make blnSuccess True. If DeleteShortcut returns False,
                ' blnSuccess turns False even though the server-side delete stands.
                If httpWebResponse.StatusCode = HttpStatusCode.OK Then
                    m_clsMXLogging.UpdateActivityLog(921807, "Shortcut deleted.", 3, 4)
                    objReturn.blnSuccess = True
                    objReturn.blnWebException = False
                    objReturn.exException = Nothing
                    If m_clsShortcutsAndFolders.DeleteShortcut(v_strID) Then
                        objReturn.blnSuccess = True
                    Else
                        objReturn.blnSuccess = False
                    End If

                    ' Grammar regeneration and the event still follow when the cache delete
                    ' reported False, since both sit outside that test.
                    If m_blnIsAdminWithNoDictation = False Then
                        GenerateGrammarForMatchingService()
                    End If
                    RaiseEvent ShortcutChanged()

                End If

                httpWebResponse.Close()
                httpWebResponse = Nothing
                m_clsMXLogging.UpdateActivityLog(921808, "Exit", 3, 4)
                Return objReturn
            Catch exWebException As System.Net.WebException
                If exWebException.Response IsNot Nothing Then exWebException.Response.Close()
                ' An account problem sets the shared flag, after which all four methods here
                ' return Nothing at once.
                If IsAccountIssue(exWebException) Then
                    objReturn.blnSuccess = False
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return objReturn
                ElseIf exWebException.Message.ToString().Contains("(412)") Then
                    objReturn.blnSuccess = False
                    objReturn.blnWebException = False
                    objReturn.exException = Nothing
                    m_clsMXLogging.UpdateActivityLog(921809, "Error occurred while deleting shortcut. " & exWebException.Message.ToString(), 1, exWebException, 4)
                    m_clsMXLogging.UpdateActivityLog(921810, "Exit", 3, 4)
                    Return objReturn
                End If
                ' The last allowed attempt returns the network failure with the exception
                ' attached; any earlier attempt sleeps and sends a fresh DELETE.
                If bytConnectionRetryCounter = m_bytInternetConnectionRetryAttempts Then
                    objReturn.blnSuccess = False
                    objReturn.blnWebException = True
                    objReturn.exException = exWebException
                    m_clsMXLogging.UpdateActivityLog(921811, "Network connection issues. All retries failed. " & exWebException.Message.ToString(), 1, exWebException, 4)
                    m_clsMXLogging.UpdateActivityLog(921812, "Exit", 3, 4)
                    Return objReturn
                Else
                    bytConnectionRetryCounter += 1
                    System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(921813, "Network connection issue. Starting retry attempt " & bytConnectionRetryCounter & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
                End If
            Catch exException As Exception
                objReturn.blnSuccess = False
                objReturn.blnWebException = False
                objReturn.exException = exException
                m_clsMXLogging.UpdateActivityLog(921814, "Error occurred while deleting shortcut. " & exException.Message.ToString(), 1, exException, 4)
                m_clsMXLogging.UpdateActivityLog(921815, "Exit", 3, 4)
                Return objReturn
            Finally
                ' Closes a response left open by an exception thrown after GetResponse; on the
                ' success path it is already Nothing.
                If httpWebResponse IsNot Nothing Then httpWebResponse.Close()
                httpWebResponse = Nothing
                httpWebRequest = Nothing
            End Try
        Loop
        Return objReturn
    End Function

End Class
