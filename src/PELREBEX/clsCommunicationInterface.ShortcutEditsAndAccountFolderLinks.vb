' Sends shortcut edits and folder-link changes for an organization or account to a REST server and
' reports the outcome to callers. Each method builds a fresh HttpWebRequest on every attempt and
' signs it with a bearer or basic Authorization header from the shared credential fields. Most
' WebException failures are retried up to m_bytInternetConnectionRetryAttempts extra times, with a
' fixed sleep between tries. All methods share m_blnAccountIssueDetected: once IsAccountIssue
' flags a failure, the flag is set, UnauthorizedException is raised, and every later call here
' returns at once without touching the network. Results come back as a Boolean, a deserialized
' list or a ShortcutAndFolderReturnCode.
Imports System.Net
Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Imports MXLOGGING

Partial Public Class clsCommunicationInterface

#Region "Member variables"

#End Region

#Region "Events"

#End Region

#Region "Methods: server"

#Region "Method: Update organization shortcut"

    ''' <summary>
    ''' Sends a PUT with the shortcut serialized as JSON and returns True only when the server
    ''' answers 200 OK. It returns False at once if the account flag is already set, and False after
    ''' an account issue, after the last failed retry, or on any non-web error. The type code in
    ''' v_shtType picks the quickTypeName sent to the server and, for workflow codes, also changes
    ''' the written form before sending.
    ''' </summary>
    Public Function UpdateOrganizationShortcut(v_strOrganizationIdentifier As String, v_intShortcutID As Integer, v_strSpokenForm As String, v_strWrittenForm As String,
                                               v_strDescription As String, v_strArguments As String, v_strOrganizationName As String,
                                               v_blnActive As Boolean, v_blnVisible As Boolean, v_blnVoiceEnabled As Boolean, v_intParentID As Integer,
                                               v_shtType As Short, v_strInternalNotes As String, v_clsAlternates As List(Of clsCommunicationInterface.clsShortcutAlternate)) As Boolean

        Dim strJSON As String

        Dim byteJSONBuffer() As Byte
        Dim objHTTPStatusCode As HttpStatusCode
        Dim objRequestStream As IO.Stream
        Dim objHTTPRequest As HttpWebRequest = Nothing
        Dim objHTTPResponse As HttpWebResponse = Nothing
        Dim blnReturnValue As Boolean
        Dim strResponseString As String
        Dim objOrganizationShortcut As clsOrganizationShortcut
        Dim bytWebRequestRetryCounter As Byte
        Dim objStreamReader As StreamReader

        m_clsMXLogging.UpdateActivityLog(921402, "Enter", 3, 4)

        'return error of there is an unauthorized exception
        If m_blnAccountIssueDetected = True Then Return False

        ' The account flag is tested before any of this setup, so a blocked call logs Enter but
        ' never logs an Exit.
        strResponseString = ""
        ' One object is built before the loop and its fields are overwritten on every pass, so
        ' each retry serializes the same values from the parameters.
        objOrganizationShortcut = New clsOrganizationShortcut
        bytWebRequestRetryCounter = 0
        blnReturnValue = False

        ' The counter starts at 0 and the last allowed pass runs at counter =
        ' m_bytInternetConnectionRetryAttempts, so a setting of 3 allows four requests and three
        ' sleeps. Every pass ends in a Return except a retried WebException. The last failed pass
        ' returns before the Byte counter could go past 255.
        Do Until bytWebRequestRetryCounter > m_bytInternetConnectionRetryAttempts

            Try

                ' With a server URL S, organization acme and shortcut 7, the request goes to
                ' S/SCVmcServices/rest/organizations/acme/shortcuts/7, with the values
                ' concatenated as given.
                objHTTPRequest = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/organizations/" & v_strOrganizationIdentifier & "/shortcuts/" & v_intShortcutID), HttpWebRequest)
                objHTTPRequest.Method = "PUT"

                ' A non-empty m_strBearerToken takes precedence over the password. The header then
                ' carries the user ID and the token, joined by a colon, after the word Bearer,
                ' without encoding. The Basic form with the password is used only when the token
                ' is empty.
                If m_strBearerToken <> "" Then
                    objHTTPRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    ' Basic credentials are the ASCII bytes of user:password in Base64. For
                    ' example, user a with password b gives a:b and the header Basic YTpi.
                    objHTTPRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If

                ' Seconds are converted to milliseconds. The Short widens to Integer against the
                ' constant, so even 32767 seconds gives 32,767,000 ms without overflow. A setting
                ' of 30 gives a timeout of 30000.
                objHTTPRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

                objHTTPRequest.ContentType = "application/json"


                ' Set type name
                Select Case v_shtType
                    ' Maps the numeric type to the server's type name: 0 HTML, 1 Template, 2
                    ' Insert, 3 to 5 Keyboard, 6 Open File, 7 Open Web, and 8 to 13 plus 15 to 19
                    ' Workflow. Any other value, 14 or 20 for instance, matches no case and leaves
                    ' quickTypeName as the new object holds it.
                    Case 0
                        objOrganizationShortcut.quickTypeName = "HTML"
                    Case 1
                        objOrganizationShortcut.quickTypeName = "Template"
                    Case 2
                        objOrganizationShortcut.quickTypeName = "Insert"
                    Case 3, 4, 5
                        objOrganizationShortcut.quickTypeName = "Keyboard"
                    Case 6
                        objOrganizationShortcut.quickTypeName = "Open File"
                    Case 7
                        objOrganizationShortcut.quickTypeName = "Open Web"
                    Case 8, 9, 10, 11, 12, 13, 15, 16, 17, 18, 19
                        objOrganizationShortcut.quickTypeName = "Workflow"
                        ' The wrapped text is written back into the ByVal parameter, which keeps
                        ' its value across passes. Wrapping only when the counter is 0 stops a
                        ' retry from wrapping an already wrapped form a second time.
                        If bytWebRequestRetryCounter = 0 Then v_strWrittenForm = WrapWithComments(v_strWrittenForm)
                End Select

                objOrganizationShortcut.id = v_intShortcutID
                objOrganizationShortcut.spokenForm = v_strSpokenForm
                objOrganizationShortcut.writtenForm = v_strWrittenForm
                objOrganizationShortcut.description = v_strDescription
                objOrganizationShortcut.applicationParameters = v_strArguments
                objOrganizationShortcut.ownerName = v_strOrganizationName
                objOrganizationShortcut.active = v_blnActive
                objOrganizationShortcut.visible = v_blnVisible
                objOrganizationShortcut.voiceEnabled = v_blnVoiceEnabled
                objOrganizationShortcut.parentId = v_intParentID
                ' ownerType is always sent as organization here, and id repeats the shortcut ID
                ' that is also in the URL.
                objOrganizationShortcut.ownerType = "organization"
                objOrganizationShortcut.internalNotes = v_strInternalNotes
                ' The default serializer settings write Nothing strings as JSON null instead of
                ' leaving them out, unlike the folder copy below, which ignores nulls.
                strJSON = JsonConvert.SerializeObject(objOrganizationShortcut)

                ' Convert JSON to buffer and its length to prepare for upload to nVoq
                byteJSONBuffer = Encoding.UTF8.GetBytes(strJSON)
                ' Get request stream
                objRequestStream = objHTTPRequest.GetRequestStream()
                ' Closing the stream in Finally releases it even when Write throws. The exception
                ' then goes to the outer handlers and, if it is a WebException, can lead to a
                ' retry.
                Try
                    ' Write JSON buffer contents to output stream for upoad to nVoq
                    objRequestStream.Write(byteJSONBuffer, 0, byteJSONBuffer.Length)
                Finally
                    ' Close the request stream object
                    objRequestStream.Close()
                End Try

                ' GetResponse throws a WebException for error statuses such as 404 or 500, so only
                ' replies the framework treats as non-errors reach the status check below.
                m_clsMXLogging.UpdateActivityLog(921403, "Executing PUT for organization shortcut update to nVoq", 3, 4)
                'send PUT request to update resource 
                objHTTPResponse = DirectCast(objHTTPRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(921404, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objHTTPResponse.StatusCode), 3, 4)

                ' Only 200 counts as success. Any other status that arrives without an exception
                ' closes the reply and returns False with no retry.
                If objHTTPResponse.StatusCode = HttpStatusCode.OK Then
                    blnReturnValue = True
                Else
                    objHTTPResponse.Close()
                    objHTTPResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(921405, "Exit", 3, 4)
                    Return blnReturnValue
                End If

                m_clsMXLogging.UpdateActivityLog(921406, "Exit", 3, 4)
                objHTTPResponse.Close()
                objHTTPResponse = Nothing
                Return blnReturnValue
            Catch objException As WebException
                ' Closing the error reply first frees its connection before any retry or return.
                If objException.Response IsNot Nothing Then objException.Response.Close()
                ' The authorization check uses the exception status and the reply's status code. A
                ' TLS channel failure is handled the same way as a 401: it is not retried, the
                ' account flag is set so later calls here return at once, and the event is raised.
                If IsAccountIssue(objException) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                Else
                    ' This runs on a failure at the last permitted pass, so with a setting of 2 it
                    ' fires on the third failed request. The error is logged with the exception
                    ' and False is returned.
                    If bytWebRequestRetryCounter = m_bytInternetConnectionRetryAttempts Then
                        m_clsMXLogging.UpdateActivityLog(921407, "Network connection issues. All retries failed. " & objException.Message.ToString, 1, objException, 4)
                        m_clsMXLogging.UpdateActivityLog(921408, "Exit", 3, 4)
                        Return blnReturnValue
                    End If

                    ' The counter goes up before the sleep, so the log shows the number of the
                    ' attempt about to run. With an interval of 500 and a setting of 2, two failed
                    ' passes add one second of waiting on top of the request timeouts.
                    bytWebRequestRetryCounter = bytWebRequestRetryCounter + 1
                    Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(921409, "Network connection issue. Starting retry attempt " & bytWebRequestRetryCounter & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
                End If
            Catch objException As Exception
                ' Non-web errors are not retried and return False at once. Examples are a
                ' malformed URL from Create, a failed cast or a serializer error.
                m_clsMXLogging.UpdateActivityLog(921410, "Error occurred while updating organization shortcut to nVoq. " & objException.Message.ToString, 1, objException, 4)
                m_clsMXLogging.UpdateActivityLog(921411, "Exit", 3, 4)
                Return blnReturnValue
            Finally
                ' On the normal paths the response has already been closed above. Closing it
                ' again here releases it on the exception paths.
                If objHTTPResponse IsNot Nothing Then objHTTPResponse.Close()
                objHTTPResponse = Nothing
                ' Clearing the request makes the next pass build a new HttpWebRequest, because a
                ' request that has already been sent cannot be sent again.
                objHTTPRequest = Nothing
            End Try
        Loop

        Return blnReturnValue

    End Function


#End Region

#Region "Method: Delete organization shortcut"

    ''' <summary>
    ''' Sends a DELETE for one organization shortcut, on the same URL as the update, and returns
    ''' True only on a 200 reply. It uses the same flag check, retry loop and account-issue handling
    ''' as UpdateOrganizationShortcut, but it sends no body, so no request stream is opened.
    ''' </summary>
    Public Function DeleteOrganizationShortcut(v_strOrganizationIdentifier As String, v_intShortcutID As Integer) As Boolean

        Dim bytWebRequestRetryCounter As Byte
        Dim objHTTPResponse As HttpWebResponse = Nothing
        Dim objHTTPRequest As HttpWebRequest = Nothing
        Dim blnReturnValue As Boolean
        Dim objHTTPStatusCode As HttpStatusCode

        m_clsMXLogging.UpdateActivityLog(921412, "Enter", 3, 4)

        'return error of there is an unauthorized exception
        If m_blnAccountIssueDetected = True Then Return False

        bytWebRequestRetryCounter = 0
        blnReturnValue = False

        Do Until bytWebRequestRetryCounter > m_bytInternetConnectionRetryAttempts

            Try

                objHTTPRequest = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/organizations/" & v_strOrganizationIdentifier & "/shortcuts/" & v_intShortcutID), HttpWebRequest)
                objHTTPRequest.Method = "DELETE"

                If m_strBearerToken <> "" Then
                    objHTTPRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    objHTTPRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If

                objHTTPRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

                ' The reply body is never read here; only the status code decides the result.
                objHTTPRequest.Accept = "application/json"

                m_clsMXLogging.UpdateActivityLog(921413, "Executing DELETE for organization shortcut to nVoq", 3, 4)
                ' Error statuses reach the WebException handler instead of the status check below.
                objHTTPResponse = DirectCast(objHTTPRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(921414, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objHTTPResponse.StatusCode), 3, 4)

                If objHTTPResponse.StatusCode = HttpStatusCode.OK Then
                    blnReturnValue = True
                Else
                    objHTTPResponse.Close()
                    objHTTPResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(921415, "Exit", 3, 4)
                    Return blnReturnValue
                End If

                m_clsMXLogging.UpdateActivityLog(921416, "Exit", 3, 4)
                objHTTPResponse.Close()
                objHTTPResponse = Nothing
                Return blnReturnValue
            Catch objException As WebException
                If objException.Response IsNot Nothing Then objException.Response.Close()
                ' The same account rule as in the update applies: no retry, the shared flag is
                ' set, the event is raised and False is returned.
                If IsAccountIssue(objException) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                Else
                    If bytWebRequestRetryCounter = m_bytInternetConnectionRetryAttempts Then
                        m_clsMXLogging.UpdateActivityLog(921417, "Network connection issues. All retries failed. " & objException.Message.ToString, 1, objException, 4)
                        m_clsMXLogging.UpdateActivityLog(921418, "Exit", 3, 4)
                        Return blnReturnValue
                    End If
                    bytWebRequestRetryCounter = bytWebRequestRetryCounter + 1
                    Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(921419, "Network connection issue. Starting retry attempt " & bytWebRequestRetryCounter & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
                End If
            Catch objException As Exception
                m_clsMXLogging.UpdateActivityLog(921420, "Error occurred while deleting organization shortcut to nVoq. " & objException.Message.ToString, 1, objException, 4)
                m_clsMXLogging.UpdateActivityLog(921421, "Exit", 3, 4)
                Return blnReturnValue
            Finally
                If objHTTPResponse IsNot Nothing Then objHTTPResponse.Close()
                objHTTPResponse = Nothing
                objHTTPRequest = Nothing
            End Try
        Loop

        Return blnReturnValue

    End Function

#End Region

#Region "Method: Get organization shortcut history"

    ''' <summary>
    ''' Fetches the version history of one organization shortcut with a GET on its /history path and
    ''' parses the JSON array into a list. Callers must tell three results apart: an empty list when
    ''' the account flag was already set on entry, the parsed list on a 200 reply, and Nothing on
    ''' the failure paths. Those paths are a non-200 reply, an account issue found during this call,
    ''' exhausted retries and a parse error.
    ''' </summary>
    Public Function GetOrganizationShortcutHistory(v_strOrganizationIdentifier As String, v_intShortcutID As Integer) As List(Of clsCommunicationInterface.clsOrganizationShortcutVersion)

        Dim objHTTPResponse As HttpWebResponse = Nothing
        Dim objHTTPRequest As HttpWebRequest = Nothing
        Dim objHTTPStatusCode As HttpStatusCode
        Dim objStreamReader As StreamReader = Nothing
        Dim strResponseString As String
        Dim objOrganizationShortcuts As List(Of clsOrganizationShortcutVersion)
        Dim bytWebRequestRetryCounter As Byte

        m_clsMXLogging.UpdateActivityLog(921422, "Enter", 3, 4)

        'return error of there is an unauthorized exception
        If m_blnAccountIssueDetected = True Then Return New List(Of clsCommunicationInterface.clsOrganizationShortcutVersion)

        strResponseString = ""
        ' Nothing stays the value returned by every failure path, because no branch assigns a list
        ' until a 200 body has been parsed.
        objOrganizationShortcuts = Nothing
        bytWebRequestRetryCounter = 0

        Do Until bytWebRequestRetryCounter > m_bytInternetConnectionRetryAttempts

            Try

                ' For organization acme and shortcut 7, the path ends in
                ' /organizations/acme/shortcuts/7/history.
                objHTTPRequest = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/organizations/" & v_strOrganizationIdentifier & "/shortcuts/" & v_intShortcutID & "/history"), HttpWebRequest)
                objHTTPRequest.Method = "GET"

                If m_strBearerToken <> "" Then
                    objHTTPRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    objHTTPRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If

                objHTTPRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

                objHTTPRequest.Accept = "application/json"

                m_clsMXLogging.UpdateActivityLog(921423, "Executing GET for organization shortcut history from nVoq", 3, 4)

                objHTTPResponse = DirectCast(objHTTPRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(921424, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objHTTPResponse.StatusCode), 3, 4)

                If objHTTPResponse.StatusCode = HttpStatusCode.OK Then
                    ' The whole body is read as UTF-8 into one string before parsing.
                    objStreamReader = New StreamReader(objHTTPResponse.GetResponseStream(), Encoding.UTF8)
                    strResponseString = objStreamReader.ReadToEnd()
                    ' A body of [] gives an empty list and a body of null gives Nothing, so even a
                    ' 200 reply can return Nothing.
                    objOrganizationShortcuts = JsonConvert.DeserializeObject(Of List(Of clsOrganizationShortcutVersion))(strResponseString)
                    ' Closing the reader also closes the response stream; the response itself is
                    ' closed further down.
                    objStreamReader.Close()
                    objStreamReader = Nothing
                Else
                    objHTTPResponse.Close()
                    objHTTPResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(921425, "Exit", 3, 4)
                    ' objOrganizationShortcuts is still Nothing here, so a non-200 reply without
                    ' an exception returns Nothing.
                    Return objOrganizationShortcuts
                End If

                m_clsMXLogging.UpdateActivityLog(921426, "Exit", 3, 4)
                objHTTPResponse.Close()
                objHTTPResponse = Nothing
                Return objOrganizationShortcuts
            Catch objException As WebException
                If objException.Response IsNot Nothing Then objException.Response.Close()
                If IsAccountIssue(objException) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    ' Unlike the early return on entry, an account issue found during this call
                    ' returns Nothing, not an empty list.
                    Return objOrganizationShortcuts
                Else
                    If bytWebRequestRetryCounter = m_bytInternetConnectionRetryAttempts Then
                        m_clsMXLogging.UpdateActivityLog(921427, "Network connection issues. All retries failed. " & objException.Message.ToString, 1, objException, 4)
                        m_clsMXLogging.UpdateActivityLog(921428, "Exit", 3, 4)
                        Return objOrganizationShortcuts
                    End If
                    bytWebRequestRetryCounter = bytWebRequestRetryCounter + 1
                    System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(921429, "Network connection issue. Starting retry attempt " & bytWebRequestRetryCounter & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
                End If
            Catch objException As Exception
                ' A parse error from a malformed body ends up here. It is not retried, and Nothing
                ' is returned because the list was never assigned.
                m_clsMXLogging.UpdateActivityLog(921430, "Error occurred while loading organization shortcut history from nVoq. " & objException.Message.ToString, 1, objException, 4)
                m_clsMXLogging.UpdateActivityLog(921431, "Exit", 3, 4)
                Return objOrganizationShortcuts
            Finally
                ' The reader is still open here only when ReadToEnd or the parse threw, so this
                ' closes it on that path before the response is released.
                If objStreamReader IsNot Nothing Then objStreamReader.Close()
                objStreamReader = Nothing
                If objHTTPResponse IsNot Nothing Then objHTTPResponse.Close()
                objHTTPResponse = Nothing
                objHTTPRequest = Nothing
            End Try
        Loop
        Return objOrganizationShortcuts

    End Function


#End Region

#End Region

#Region "Method: copy account shortcut to folder"

    ''' <summary>
    ''' Links an existing account shortcut into a folder by POSTing a one-element JSON array of IDs
    ''' to the folder's shortcuts path, and reports the result in a ShortcutAndFolderReturnCode. An
    ''' account issue sets only blnSuccess to False. A 412 reply gives blnSuccess False with no web
    ''' flag and no exception. Exhausted retries give blnWebException True with the last
    ''' WebException. Any other error gives blnWebException False with that exception attached.
    ''' </summary>
    Public Function AccountShortcutCopyToFolder(v_strID As String, v_strToFolderID As String, v_strAccount As String) As clsCommunicationInterface.ShortcutAndFolderReturnCode
        Dim objHTTPResponse As HttpWebResponse = Nothing
        Dim objHTTPRequest As HttpWebRequest = Nothing
        Dim objHTTPStatusCode As HttpStatusCode
        Dim bytWebRequestRetryCounter As Byte
        Dim objReturnCode As ShortcutAndFolderReturnCode
        Dim objRequestStream As IO.Stream

        m_clsMXLogging.UpdateActivityLog(922008, "Enter", 3, 4)

        'return error of there is an unauthorized exception
        If m_blnAccountIssueDetected = True Then Return New ShortcutAndFolderReturnCode

        bytWebRequestRetryCounter = 0
        ' Initialize return code
        objReturnCode = New ShortcutAndFolderReturnCode
        ' The code starts in its success state, with no exception and an empty strID. The failure
        ' branches below overwrite the fields they need.
        objReturnCode.blnSuccess = True
        objReturnCode.blnWebException = False
        objReturnCode.exException = Nothing
        objReturnCode.strID = ""

        Do Until bytWebRequestRetryCounter > m_bytInternetConnectionRetryAttempts
            Try

                ' The account name is lower-cased before it goes into the path, so Smith and smith
                ' reach the same URL. A Nothing account throws inside the Try and comes back
                ' through the general handler with the exception attached.
                objHTTPRequest = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & v_strAccount.ToLower & "/folders/" & v_strToFolderID & "/shortcuts"), HttpWebRequest)
                objHTTPRequest.Method = "POST"

                If Me.m_strBearerToken <> "" Then
                    objHTTPRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    objHTTPRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If

                objHTTPRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

                objHTTPRequest.ContentType = "application/json"

                objHTTPRequest.Accept = "application/json"

                ' Declare JSON serialize object
                Dim objJSONSerializerSettings As New JsonSerializerSettings
                ' For an ID of 42 the request body is the JSON array ["42"], which is six UTF-8
                ' bytes.
                Dim strArrayID As String
                Dim bytJSONBuffer() As Byte
                Dim objShortcutIDs As List(Of String)

                ' Ignore null values
                objJSONSerializerSettings.NullValueHandling = NullValueHandling.Ignore
                ' Create array for shortcut id
                objShortcutIDs = New List(Of String)
                ' Assign passed ID to array for JSON serialization
                objShortcutIDs.Add(v_strID)
                ' Serialize shortcut id to JSON
                strArrayID = JsonConvert.SerializeObject(objShortcutIDs, objJSONSerializerSettings)

                ' Convert JSON to buffer and its length to prepare for upload to nVoq
                bytJSONBuffer = Encoding.UTF8.GetBytes(strArrayID)
                ' Get request stream
                objRequestStream = objHTTPRequest.GetRequestStream()
                Try
                    ' Write JSON buffer contents to output stream for upoad to nVoq
                    objRequestStream.Write(bytJSONBuffer, 0, bytJSONBuffer.Length)
                Finally
                    ' Close the request stream object
                    objRequestStream.Close()
                End Try

                m_clsMXLogging.UpdateActivityLog(922009, "Executing POST for add shortcut to an account folder nVoq", 3, 4)

                objHTTPResponse = DirectCast(objHTTPRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(922010, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objHTTPResponse.StatusCode), 3, 4)

                ' The log line and these assignments only restate the success state set before the
                ' loop.
                If objHTTPResponse.StatusCode = HttpStatusCode.OK Then
                    m_clsMXLogging.UpdateActivityLog(922011, "Shortcut added to folder.", 3, 4)
                    objReturnCode.blnSuccess = True
                    objReturnCode.blnWebException = False
                    objReturnCode.exException = Nothing
                End If

                objHTTPResponse.Close()
                objHTTPResponse = Nothing
                m_clsMXLogging.UpdateActivityLog(921856, "Exit", 3, 4)
                Return objReturnCode

            Catch objException As WebException
                If objException.Response IsNot Nothing Then objException.Response.Close()
                ' An account issue sets the shared flag, raises the event and returns blnSuccess
                ' False. The web flag and exception keep their initial values.
                If IsAccountIssue(objException) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    objReturnCode.blnSuccess = False
                    Return objReturnCode
                Else
                    ' A 412 is recognized by finding its code in the exception message text. It is
                    ' treated as a final answer from the server: there is no retry, blnSuccess is
                    ' False, and both the web flag and the exception are cleared so callers can
                    ' tell it apart from a network failure.
                    If objException.Message.ToString.Contains("(412)") Then
                        ' Set return code
                        objReturnCode.blnSuccess = False
                        objReturnCode.blnWebException = False
                        objReturnCode.exException = Nothing

                        m_clsMXLogging.UpdateActivityLog(922012, "Error occurred while adding shortcut to an account folder. " & objException.Message.ToString, 1, objException, 4)
                        m_clsMXLogging.UpdateActivityLog(922013, "Exit", 3, 4)
                        Return objReturnCode
                    End If

                    ' Only the last permitted pass sets blnWebException True and attaches the
                    ' exception. This marks the result as a connection failure rather than a
                    ' refusal from the server.
                    If bytWebRequestRetryCounter = m_bytInternetConnectionRetryAttempts Then
                        objReturnCode.blnSuccess = False
                        objReturnCode.blnWebException = True
                        objReturnCode.exException = objException
                        m_clsMXLogging.UpdateActivityLog(922014, "Network connection issues. All retries failed. " & objException.Message.ToString, 1, objException, 4)
                        m_clsMXLogging.UpdateActivityLog(922015, "Exit", 3, 4)
                        Return objReturnCode
                    End If

                    bytWebRequestRetryCounter = bytWebRequestRetryCounter + 1
                    Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(922016, "Network connection issue. Starting retry attempt " & bytWebRequestRetryCounter & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
                End If

            Catch objException As Exception
                ' Set return code
                objReturnCode.blnSuccess = False
                ' Non-web errors are not retried. Keeping blnWebException False while attaching
                ' the exception separates them from the exhausted-retry case.
                objReturnCode.blnWebException = False
                objReturnCode.exException = objException
                m_clsMXLogging.UpdateActivityLog(922017, "Error occurred while adding shortcut to an account folder. " & objException.Message.ToString, 1, objException, 4)
                m_clsMXLogging.UpdateActivityLog(922018, "Exit", 3, 4)
                Return objReturnCode
            Finally
                If objHTTPResponse IsNot Nothing Then objHTTPResponse.Close()
                objHTTPResponse = Nothing
                objHTTPRequest = Nothing
            End Try

        Loop
        Return objReturnCode

    End Function

#End Region

#Region "Method: remove account shortcut from folder"

    ''' <summary>
    ''' Unlinks a shortcut from an account folder with a DELETE on the folder's shortcut path. It
    ''' matches AccountShortcutCopyToFolder in its return-code shapes, 412 handling and retries, but
    ''' it sends no body.
    ''' </summary>
    Public Function AccountDeleteShortcutFromFolder(v_strID As String, v_strFolderID As String, v_strAccount As String) As clsCommunicationInterface.ShortcutAndFolderReturnCode
        Dim objHTTPResponse As HttpWebResponse = Nothing
        Dim objHTTPRequest As HttpWebRequest = Nothing
        Dim objHTTPStatusCode As HttpStatusCode
        Dim bytWebRequestRetryCounter As Byte
        Dim objReturnCode As ShortcutAndFolderReturnCode

        m_clsMXLogging.UpdateActivityLog(922019, "Enter", 3, 4)

        'return error of there is an unauthorized exception
        If m_blnAccountIssueDetected = True Then Return New ShortcutAndFolderReturnCode

        bytWebRequestRetryCounter = 0
        ' Initialize return code
        objReturnCode = New ShortcutAndFolderReturnCode
        objReturnCode.blnSuccess = True
        objReturnCode.blnWebException = False
        objReturnCode.exException = Nothing
        objReturnCode.strID = ""

        Do Until bytWebRequestRetryCounter > m_bytInternetConnectionRetryAttempts
            Try

                ' With account Smith, folder 12 and shortcut 42, the path ends in
                ' /accounts/smith/folders/12/shortcuts/42.
                objHTTPRequest = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & v_strAccount.ToLower & "/folders/" & v_strFolderID & "/shortcuts/" & v_strID), HttpWebRequest)
                objHTTPRequest.Method = "DELETE"

                If Me.m_strBearerToken <> "" Then
                    objHTTPRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    objHTTPRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If

                objHTTPRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

                objHTTPRequest.ContentType = "application/json"

                objHTTPRequest.Accept = "application/json"

                m_clsMXLogging.UpdateActivityLog(922020, "Executing DELETE for delete from shortcut account folder to nVoq", 3, 4)
                objHTTPResponse = DirectCast(objHTTPRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(922021, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objHTTPResponse.StatusCode), 3, 4)

                ' Error statuses come through the WebException handler, so this check sees only
                ' replies the framework accepts.
                If objHTTPResponse.StatusCode = HttpStatusCode.OK Then
                    m_clsMXLogging.UpdateActivityLog(922022, "Shortcut removed from folder.", 3, 4)
                    objReturnCode.blnSuccess = True
                    objReturnCode.blnWebException = False
                    objReturnCode.exException = Nothing
                End If

                objHTTPResponse.Close()
                objHTTPResponse = Nothing
                m_clsMXLogging.UpdateActivityLog(922023, "Exit", 3, 4)
                Return objReturnCode

            Catch objException As WebException
                If objException.Response IsNot Nothing Then objException.Response.Close()
                If IsAccountIssue(objException) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    objReturnCode.blnSuccess = False
                    Return objReturnCode
                Else
                    ' The same message-text test for 412 as in the copy method ends the call here
                    ' with no retry.
                    If objException.Message.ToString.Contains("(412)") Then
                        ' Set return code
                        objReturnCode.blnSuccess = False
                        objReturnCode.blnWebException = False
                        objReturnCode.exException = Nothing

                        m_clsMXLogging.UpdateActivityLog(922024, "Error occurred while removing shortcut from account folder. " & objException.Message.ToString, 1, objException, 4)
                        m_clsMXLogging.UpdateActivityLog(922025, "Exit", 3, 4)
                        Return objReturnCode
                    End If

                    ' As in the copy method, only the final failed pass marks the result as a web
                    ' failure and keeps the exception for the caller.
                    If bytWebRequestRetryCounter = m_bytInternetConnectionRetryAttempts Then
                        objReturnCode.blnSuccess = False
                        objReturnCode.blnWebException = True
                        objReturnCode.exException = objException
                        m_clsMXLogging.UpdateActivityLog(922026, "Network connection issues. All retries failed. " & objException.Message.ToString, 1, objException, 4)
                        m_clsMXLogging.UpdateActivityLog(922027, "Exit", 3, 4)
                        Return objReturnCode
                    End If

                    bytWebRequestRetryCounter = bytWebRequestRetryCounter + 1
                    Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(922028, "Network connection issue. Starting retry attempt " & bytWebRequestRetryCounter & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
                End If
            Catch objException As Exception
                ' Set return code
                objReturnCode.blnSuccess = False
                objReturnCode.blnWebException = False
                objReturnCode.exException = objException
                m_clsMXLogging.UpdateActivityLog(922029, "Error occurred while removing shortcut from account folder. " & objException.Message.ToString, 1, objException, 4)
                m_clsMXLogging.UpdateActivityLog(922030, "Exit", 3, 4)
                Return objReturnCode
            Finally
                If objHTTPResponse IsNot Nothing Then objHTTPResponse.Close()
                objHTTPResponse = Nothing
                objHTTPRequest = Nothing
            End Try
        Loop

        Return objReturnCode

    End Function

#End Region


End Class
