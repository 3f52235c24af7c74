' Fetches shortcut folders, shortcuts and shortcut modify times from a REST server and loads them
' into this class's shortcut and folder stores. The three network methods share one pattern: check
' m_blnAccountIssueDetected, build a GET with Bearer or Basic authorization, and retry only on
' WebException, up to m_bytInternetConnectionRetryAttempts extra times with a sleep between
' attempts. On an authentication or TLS failure they set that flag and raise
' UnauthorizedException. Server copies of the modify times land in the ...DB properties, which
' LogLastShortcutModifyTimeInfo prints next to their local counterparts.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml.Serialization

Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.Xml
Imports System.Diagnostics.Eventing.Reader
Imports System.Threading
Imports MXLOGGING.clsLogging
Imports Microsoft.ClearScript.V8
Imports System.ComponentModel

Partial Public Class clsCommunicationInterface

    ''Properties for all interfaces

    Public Function GetFolders() As Boolean

        Dim lstrWebResponseContent As String = ""
        Dim lobjJSONFolders As List(Of clsFolderJSON) = Nothing

        m_clsMXLogging.UpdateActivityLog(921732, "Enter", MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Debug_3, MXLOGGING.clsLogging.LOG_TYPE.Technical)

        ' Once any call has flagged an account issue, this returns False at once without sending a
        ' request, and the flag is never reset here.
        If m_blnAccountIssueDetected Then
            Return False
        End If

        Dim lobjRequest As System.Net.HttpWebRequest = Nothing
        Dim lobjResponse As System.Net.HttpWebResponse = Nothing

        Dim byteRetryCounter As Byte = 0

        ' The counter starts at 0 and the loop runs while it is at most the limit, so a limit of 3
        ' allows 4 attempts with 3 sleeps between them. The final failing attempt returns before
        ' the counter is raised again, so the Byte counter never passes the limit.
        Do While byteRetryCounter <= m_bytInternetConnectionRetryAttempts

            Try
                lobjRequest = System.Net.WebRequest.Create(Me.m_strServerURL & "/SCVmcServices/rest/folders?show=above")

                lobjRequest.Method = "GET"

                ' A non-empty bearer token takes precedence and is sent with the user ID as
                ' 'Bearer user:token'. Otherwise the user ID and password go out as Basic
                ' credentials: the Base64 of 'user:password'.
                If m_strBearerToken <> "" Then
                    lobjRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    lobjRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.ASCIIEncoding.ASCII.GetBytes(Me.m_strUserID & ":" & Me.m_strPassword)))
                End If

                ' The folder request gets six times the timeout of the settings and modify-time
                ' requests in this file, because it is the same base value multiplied by 6.
                lobjRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND * 6
                lobjRequest.Accept = "application/json"

                m_clsMXLogging.UpdateActivityLog(921733, "Executing GET for shortcut folders from nVoq", MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Debug_3, MXLOGGING.clsLogging.LOG_TYPE.Technical)

                lobjResponse = lobjRequest.GetResponse

                m_clsMXLogging.UpdateActivityLog(921734, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(lobjResponse.StatusCode), MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Debug_3, MXLOGGING.clsLogging.LOG_TYPE.Technical)

                ' GetResponse raises WebException for error statuses, so the Else branch sees only
                ' the remaining non-200 replies. Those fail at once, with no retry.
                If lobjResponse.StatusCode = HttpStatusCode.OK Then
                    ' The body is decoded as UTF-8, whatever charset the reply declares.
                    Dim lobjReader As StreamReader = New StreamReader(lobjResponse.GetResponseStream, Encoding.UTF8)

                    m_clsMXLogging.UpdateActivityLog(921735, "Reading data stream", MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Debug_4, MXLOGGING.clsLogging.LOG_TYPE.Technical)

                    lstrWebResponseContent = lobjReader.ReadToEnd
                    m_clsMXLogging.UpdateActivityLog(921736, "Completed reading data stream", MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Debug_4, MXLOGGING.clsLogging.LOG_TYPE.Technical)
                    ' A JSON body of null deserializes to Nothing, so the folder loop is skipped
                    ' and the method still returns True. A malformed body throws and reaches the
                    ' general catch below, again with no retry.
                    lobjJSONFolders = JsonConvert.DeserializeObject(Of List(Of clsFolderJSON))(lstrWebResponseContent)
                    Dim lstrOwnerType As String = ""
                    Dim lstrAPIOwnerType As String = ""

                    If lobjJSONFolders IsNot Nothing Then
                        Dim lobjJSONFolder As clsFolderJSON
                        For Each lobjJSONFolder In lobjJSONFolders
                            ' The match is exact and case-sensitive: only 'user' and
                            ' 'organization' are recognised. LoadFolder receives the raw ownerType
                            ' as well as the capitalised label.
                            If lobjJSONFolder.ownerType = "user" Then
                                lstrOwnerType = "User"
                            ElseIf lobjJSONFolder.ownerType = "organization" Then
                                lstrOwnerType = "Organization"
                            End If
                            'NOTE: Add shortcuts.  Always coming back as null
                            m_clsShortcutsAndFolders.LoadFolder(lobjJSONFolder.id, lobjJSONFolder.name, lobjJSONFolder.description, lstrOwnerType, lobjJSONFolder.ownerName, lobjJSONFolder.ownerId, lobjJSONFolder.readOnly, lobjJSONFolder.ownerType, lobjJSONFolder.shortcuts)

                        Next
                    End If

                    lobjReader.Close()
                    lobjReader = Nothing
                Else
                    lobjResponse.Close()
                    lobjResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(921737, "Exit", MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Debug_3, MXLOGGING.clsLogging.LOG_TYPE.Technical)
                    Return False
                End If

                m_clsMXLogging.UpdateActivityLog(921738, "Exit", MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Debug_3, MXLOGGING.clsLogging.LOG_TYPE.Technical)
                lobjResponse.Close()
                lobjResponse = Nothing
                Return True
            Catch lobjException As System.Net.WebException
                ' The error reply, if the server sent one, is closed first so its connection is
                ' released before the retry or the return.
                If lobjException.Response IsNot Nothing Then lobjException.Response.Close()
                ' Authentication and TLS failures are recognised by the exception's status and the
                ' reply's status code, whatever the language of the message. A match sets a flag
                ' that makes every later call return False without contacting the server, and
                ' raises UnauthorizedException on the calling thread.
                If IsAccountIssue(lobjException) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                End If

                ' Only after the last allowed attempt fails is the error logged at error level and
                ' False returned. Earlier failures write only a debug line.
                If byteRetryCounter = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(921739, "Network connection issues. All retries failed. " & lobjException.Message.ToString, MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Error_1, lobjException, MXLOGGING.clsLogging.LOG_TYPE.Technical)
                    m_clsMXLogging.UpdateActivityLog(921740, "Exit", MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Debug_3, MXLOGGING.clsLogging.LOG_TYPE.Technical)
                    lobjRequest = Nothing
                    Return False
                Else
                    byteRetryCounter += 1
                    ' The wait comes before the next attempt. Persistent failure therefore costs
                    ' the retry count times the interval, e.g. 3 × 2000 = 6000 ms, plus the time
                    ' each attempt spends timing out.
                    System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(921741, "Network connection issue. Starting retry attempt " & byteRetryCounter & " of " & m_bytInternetConnectionRetryAttempts, MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Debug_3, MXLOGGING.clsLogging.LOG_TYPE.Technical)
                End If
            Catch lobjException As Exception
                ' Any other exception, such as a JSON parse error or a failure inside LoadFolder,
                ' ends the method with False on its first occurrence. Folders already loaded stay
                ' loaded.
                m_clsMXLogging.UpdateActivityLog(921742, "Error occurred while loading shortcut folders from nVoq. " & lobjException.Message.ToString, MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Error_1, lobjException, MXLOGGING.clsLogging.LOG_TYPE.Technical)
                m_clsMXLogging.UpdateActivityLog(921743, "Exit", MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Debug_3, MXLOGGING.clsLogging.LOG_TYPE.Technical)
                If lobjResponse IsNot Nothing Then lobjResponse.Close()
                lobjRequest = Nothing
                Return False
            End Try
        Loop
        Return False
    End Function

    ''' <summary>
    ''' Rebuilds the account's shortcut set from two server lists: the shortcuts of one organization
    ''' node and the user's personal shortcuts. It returns True and raises
    ''' LoadShortcutsAndFoldersCompleted when the whole load finishes. Any exception is logged and
    ''' returns False without raising the event.
    ''' </summary>
    Private Function LoadShortcutsAndFoldersNew() As Boolean
        Try
            Dim lstrFolderShortcuts As New List(Of clsOrganizationShortcut)
            Dim lobjOrganizationShortcuts As List(Of clsOrganizationShortcut) = Nothing
            Dim lobjUserShortcuts As List(Of clsOrganizationShortcut) = Nothing

            ' The stores are emptied before any request, so a failure part-way leaves only what
            ' this run had loaded.
            m_clsShortcutsAndFolders.ClearShortcutsAndFolders()

            ' With no UserOrganization both lists stay Nothing, so nothing is loaded, yet the
            ' event is still raised and True returned. Otherwise the first child is followed at
            ' each level, at most three levels down. For root → A → B → C, C's id is used if B has
            ' a child, B's id if not, A's id if A has no children, and the root's id if the root
            ' has none.
            If UserOrganization IsNot Nothing Then

                'The shortcuts need to be matched up with the top most level of folder so they will appear under organization tree and personal tree
                If UserOrganization.children IsNot Nothing AndAlso UserOrganization.children.Length > 0 Then
                    'UserOrganization.children(0).sendTo is the child of the overall enterprise - This returns the shortcuts for the default group
                    If UserOrganization.children(0).children.Length > 0 Then
                        If UserOrganization.children(0).children(0).children.Length > 0 Then
                            lobjOrganizationShortcuts = GetOrganizationShortcuts(Me.UserOrganization.children(0).children(0).children(0).id, clsCommunicationInterface.OrganizationLevel.only)
                        Else
                            lobjOrganizationShortcuts = GetOrganizationShortcuts(Me.UserOrganization.children(0).children(0).id, clsCommunicationInterface.OrganizationLevel.only)
                        End If
                    Else
                        lobjOrganizationShortcuts = GetOrganizationShortcuts(Me.UserOrganization.children(0).id, clsCommunicationInterface.OrganizationLevel.only)
                    End If
                Else
                    lobjOrganizationShortcuts = GetOrganizationShortcuts(Me.UserOrganization.id, clsCommunicationInterface.OrganizationLevel.only)
                End If

                ' Personal shortcuts are fetched only when an organization exists, and with the
                ' same OrganizationLevel.only argument.
                lobjUserShortcuts = GetUserShortcutList(UserID, clsCommunicationInterface.OrganizationLevel.only)

            End If

            If lobjOrganizationShortcuts IsNot Nothing Then
                Dim lobjOrgShortcut As clsOrganizationShortcut
                For Each lobjOrgShortcut In lobjOrganizationShortcuts
                    ' The second argument of ConvertNewShortcutToOld is False for organization
                    ' shortcuts and True for the personal ones converted below.
                    Dim lobjShortcut = ConvertNewShortcutToOld(lobjOrgShortcut, False)
                    'NOTE: Check for HTML text shortcut type and don't add as it cannot currently be handled. 
                    ' 12/21/2018 - Includes shortcuts that are HTML to CIDATA Load procedure of click once application. This is causing crash.
                    If lobjShortcut.ShortcutType <> "HTML" Then
                        ' An organization shortcut is skipped when any personal shortcut has the
                        ' same id, so the personal copy loaded in the next loop is the one kept.
                        ' For example, ids 5 and 7 in the organization list and 7 in the personal
                        ' list load 5 here and 7 from the personal list.
                        If lobjUserShortcuts.FindAll(
                            Function(v_lobjShortcut)
                                Return v_lobjShortcut.id = lobjShortcut.ID
                            End Function).Count = 0 Then
                            Me.GetAccountShortcutClass.LoadShortcut(lobjShortcut.ID, lobjShortcut.Category, lobjShortcut.ShortcutType,
                                    lobjShortcut.Description, lobjShortcut.WrittenForm, lobjShortcut.SpokenForm,
                                    lobjShortcut.ParentID, lobjShortcut.ApplicationParameters, lobjShortcut.IsVisible,
                                    lobjShortcut.IsFavorite, lobjShortcut.IsVoiceEnabled, lobjShortcut.readyOnly, lobjShortcut.InternalNotes,
                                    lobjShortcut.Active, lobjShortcut.OwnerID, lobjShortcut.OwnerName, lobjShortcut.UriPath, lobjShortcut.Alternates, lobjShortcut.Links)
                        End If

                    End If
                Next
                ' UpdateITGInfo runs once after each batch is added, not once per shortcut.
                Me.GetAccountShortcutClass.UpdateITGInfo()
            End If

            If lobjUserShortcuts IsNot Nothing Then
                Dim lobjUserShortcut As clsOrganizationShortcut
                For Each lobjUserShortcut In lobjUserShortcuts
                    Dim lobjShortcut = ConvertNewShortcutToOld(lobjUserShortcut, True)
                    'NOTE: Check for HTML text shortcut type and don't add as it cannot currently be handled.
                    'For Start up we are not adding these to the DataGridView so that the datagrid view filter gets updated correctly
                    If lobjShortcut.ShortcutType <> "HTML" Then
                        Me.GetAccountShortcutClass.LoadShortcut(lobjShortcut.ID, lobjShortcut.Category, lobjShortcut.ShortcutType,
                                lobjShortcut.Description, lobjShortcut.WrittenForm, lobjShortcut.SpokenForm,
                                lobjShortcut.ParentID, lobjShortcut.ApplicationParameters, lobjShortcut.IsVisible,
                                lobjShortcut.IsFavorite, lobjShortcut.IsVoiceEnabled, lobjShortcut.readyOnly, lobjShortcut.InternalNotes,
                                lobjShortcut.Active, lobjShortcut.OwnerID, lobjShortcut.OwnerName, lobjShortcut.UriPath, lobjShortcut.Alternates, lobjShortcut.Links)
                    End If
                Next
                Me.GetAccountShortcutClass.UpdateITGInfo()
            End If

            ' The event is raised only on this success path, after both batches and both
            ' UpdateITGInfo calls.
            RaiseEvent LoadShortcutsAndFoldersCompleted(True, False, Nothing)

            m_clsMXLogging.UpdateActivityLog(921490, "Exit", MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Debug_3, MXLOGGING.clsLogging.LOG_TYPE.Technical)

            Return True
        Catch lobjException As Exception
            ' Failures from either server call or from LoadShortcut end up here, and shortcuts
            ' already added stay in the store.
            m_clsMXLogging.UpdateActivityLog(921491, "Error occurred while loading shortcuts and folders. " & lobjException.Message.ToString, MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Error_1, lobjException, MXLOGGING.clsLogging.LOG_TYPE.Technical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the written form unchanged unless it contains '&lt;Fusion', matched
    ''' case-sensitively. In that case the text becomes a comment block followed by one message-box
    ''' statement, so a script built from it only shows that message. The argument must not be
    ''' Nothing, because Contains is called on it.
    ''' </summary>
    Private Function WrapWithComments(ByVal v_strWrittenForm As String) As String
        Dim lstrWrapped = String.Empty
        If v_strWrittenForm.Contains("<Fusion") Then
            ' For 'X<Fusion/>' the result is five CRLF-ended lines: the start marker, X<Fusion/>,
            ' the end marker, a blank line and the MsgBox call.
            Dim lstrComment As String = "#comments-start" & vbCrLf _
                                        & v_strWrittenForm & vbCrLf _
                                        & "#comments-end" & vbCrLf & vbCrLf _
                                        & "MsgBox(0, ""Fusion Narrate Shortcut"", ""This shortcut type is not supported by SayIt."")" & vbCrLf
            lstrWrapped = lstrComment
        Else
            lstrWrapped = v_strWrittenForm
        End If
        Return lstrWrapped
    End Function

    Public Property LocalMachineTimeOffset() As Long
        Get
            Return m_lngLocalMachineTimeOffset
        End Get
        Set(ByVal Value As Long)
            m_lngLocalMachineTimeOffset = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads the account properties with lastLogin=True, copies the six recognised shortcut time
    ''' values into the ...DB properties and logs them. It returns True only after a 200 reply has
    ''' been parsed. The local counterparts are left untouched.
    ''' </summary>
    Public Function GetLastShortcutModifyValuesFromServer() As Boolean
        Dim lobjAccountSettings As New SortedDictionary(Of String, String)
        Dim lstrWebResponseContent As String = ""
        m_clsMXLogging.UpdateActivityLog(922373, "Enter", MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Debug_3, MXLOGGING.clsLogging.LOG_TYPE.Technical)

        If m_blnAccountIssueDetected Then
            Return False
        End If

        Dim lobjRequest As System.Net.HttpWebRequest = Nothing
        Dim lobjResponse As System.Net.HttpWebResponse = Nothing

        Dim byteRetryCounter As Byte = 0

        Do While byteRetryCounter <= m_bytInternetConnectionRetryAttempts

            Try
                ' The user ID is percent-escaped because it forms a path segment; characters such
                ' as '@' or '/' would otherwise change the URL.
                lobjRequest = System.Net.WebRequest.Create(Me.m_strServerURL & "/SCVmcServices/rest/accounts/" & System.Uri.EscapeDataString(Me.m_strUserID) & "/properties?lastLogin=True")

                lobjRequest.Method = "GET"

                If m_strBearerToken <> "" Then
                    lobjRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    lobjRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.ASCIIEncoding.ASCII.GetBytes(Me.m_strUserID & ":" & Me.m_strPassword)))
                End If

                ' This uses the base timeout, without the multiplier used for folders.
                lobjRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                lobjRequest.Accept = "application/json"

                m_clsMXLogging.UpdateActivityLog(922374, "Executing GET for loading settings from nVoq", MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Debug_3, MXLOGGING.clsLogging.LOG_TYPE.Technical)

                lobjResponse = lobjRequest.GetResponse

                m_clsMXLogging.UpdateActivityLog(922375, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(lobjResponse.StatusCode), MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Debug_3, MXLOGGING.clsLogging.LOG_TYPE.Technical)

                If lobjResponse.StatusCode = HttpStatusCode.OK Then
                    Dim lobjReader As StreamReader = New StreamReader(lobjResponse.GetResponseStream, Encoding.UTF8)
                    lstrWebResponseContent = lobjReader.ReadToEnd
                    m_clsMXLogging.UpdateActivityLog(922376, "Getting json settings from stream.", MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Debug_3, MXLOGGING.clsLogging.LOG_TYPE.Technical)
                    Dim lobjSettings As New JsonSerializerSettings
                    lobjSettings.Formatting = Newtonsoft.Json.Formatting.None
                    ' Every value is read as a string, so the reply must be a flat JSON object; a
                    ' nested object or array fails here and reaches the general catch. A null body
                    ' gives Nothing, and the For Each below then throws into the same catch.
                    lobjAccountSettings = JsonConvert.DeserializeObject(Of SortedDictionary(Of String, String))(lstrWebResponseContent)

                    lobjReader.Close()
                    lobjReader = Nothing

                    For Each lobjSetting As KeyValuePair(Of String, String) In lobjAccountSettings

                        ' Keys are lower-cased before matching, so any casing of a recognised name
                        ' counts. Unknown keys are ignored.
                        Select Case lobjSetting.Key.ToString.ToLower
                            Case "lastshortcutmodifytimepersonal"
                                ' CDate parses with the current culture, so the server's date text
                                ' must be in a format this machine's culture accepts.
                                Me.LastShortcutModifyTimePersonalDB = CDate(lobjSetting.Value)

                            Case "lastshortcutmodifytimecompany"
                                Me.LastShortcutModifyTimeCompanyDB = CDate(lobjSetting.Value)

                            Case "lastshortcutmodifytimetenant"
                                Me.LastShortcutModifyTimeTenantDB = CDate(lobjSetting.Value)

                            Case "lastshortcutmodifytimedivision"
                                Me.LastShortcutModifyTimeDivisionDB = CDate(lobjSetting.Value)

                            Case "lastshortcutmodifytimegroup"
                                Me.LastShortcutModifyTimeGroupDB = CDate(lobjSetting.Value)

                            Case "lastshortcutaddtime"
                                ' LogLastShortcutModifyTimeInfo treats this value as milliseconds
                                ' since the Unix epoch. CLng rounds a fractional string rather
                                ' than failing.
                                Me.LastShortcutAddTimeUTCmsDB = CLng(lobjSetting.Value)

                        End Select
                    Next

                    ' Logging runs only after all recognised keys have been applied.
                    LogLastShortcutModifyTimeInfo()

                    m_clsMXLogging.UpdateActivityLog(922378, "Exit", MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Debug_3, MXLOGGING.clsLogging.LOG_TYPE.Technical)
                    Return True
                Else
                    ' A non-200 reply that did not raise an error fails at once, without retry.
                    lobjResponse.Close()
                    lobjResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(922379, "Exit - Not OK", MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Debug_3, MXLOGGING.clsLogging.LOG_TYPE.Technical)
                    Return False
                End If
            Catch lobjException As System.Net.WebException
                If lobjException.Response IsNot Nothing Then lobjException.Response.Close()
                If IsAccountIssue(lobjException) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                End If

                ' Same retry rule as GetFolders: False after the last allowed attempt, otherwise
                ' wait and try again.
                If byteRetryCounter = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(922380, "Network connection issues. All retries failed. " & lobjException.Message.ToString, MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Error_1, lobjException, MXLOGGING.clsLogging.LOG_TYPE.Technical)
                    lobjRequest = Nothing
                    Return False
                Else
                    byteRetryCounter += 1
                    System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(922381, "Network connection issue. Starting retry attempt " & byteRetryCounter & " of " & m_bytInternetConnectionRetryAttempts, MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Debug_3, MXLOGGING.clsLogging.LOG_TYPE.Technical)
                End If
            Catch lobjException As Exception
                ' A CDate or CLng failure part-way ends here, and values already assigned to the
                ' ...DB properties are kept.
                m_clsMXLogging.UpdateActivityLog(922382, "Error occurred while loading settings. " & lobjException.Message.ToString, MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Error_1, lobjException, MXLOGGING.clsLogging.LOG_TYPE.Technical)
                If lobjResponse IsNot Nothing Then lobjResponse.Close()
                lobjRequest = Nothing
                Return False
            End Try

        Loop

        Return False
    End Function

    ''' <summary>
    ''' Writes one info-level entry that pairs each locally held time with its server copy. All
    ''' values are shown in local time as yyyy-MM-dd HH:mm:ss.fff.
    ''' </summary>
    Public Sub LogLastShortcutModifyTimeInfo()
        ' Millisecond counters become dates by adding value/1000 seconds to the Unix epoch and
        ' converting to local time. ToLocalTime treats that unspecified-kind date as UTC, so
        ' 86400000 ms is one day after the epoch in UTC, shown as its local equivalent.
        Dim lstrSettingsInfo As String = "" & vbCrLf _
                    & "LastShortcutAddTimeLocal(UTC ms):=" & Me.LastShortcutAddTimeUTCmsLocal & ", " _
                    & "LastShortcutAddTimeLocal:=" & (DateAdd(DateInterval.Second, Me.LastShortcutAddTimeUTCmsLocal / 1000, New Date(1970, 1, 1))).ToLocalTime.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbCrLf _
                    & "LastShortcutAddTimeDB(UTC ms):=" & Me.LastShortcutAddTimeUTCmsDB & ", " _
                    & "LastShortcutAddTimeDB:=" & (DateAdd(DateInterval.Second, Me.LastShortcutAddTimeUTCmsDB / 1000, New Date(1970, 1, 1))).ToLocalTime.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbCrLf _
                    & "LastShortcutRefreshTime(UTC ms):=" & Me.LastShortcutRefreshTimems & ", " _
                    & "LastShortcutRefreshTime:=" & (DateAdd(DateInterval.Second, Me.LastShortcutRefreshTimems / 1000, New Date(1970, 1, 1))).ToLocalTime.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbCrLf _
                    & "LastShortcutModifyTimePersonalLocal:=" & Me.LastShortcutModifyTimePersonalLocal.ToLocalTime.ToString("yyyy-MM-dd HH:mm:ss.fff") & ", " _
                    & "LastShortcutModifyTimePersonalDB:=" & Me.LastShortcutModifyTimePersonalDB.ToLocalTime.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbCrLf _
                    & "LastShortcutModifyTimeTenantLocal:=" & Me.LastShortcutModifyTimeTenantLocal.ToLocalTime.ToString("yyyy-MM-dd HH:mm:ss.fff") & ", " _
                    & "LastShortcutModifyTimeTenantDB:=" & Me.LastShortcutModifyTimeTenantDB.ToLocalTime.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbCrLf _
                    & "LastShortcutModifyTimeCompanyLocal:=" & Me.LastShortcutModifyTimeCompanyLocal.ToLocalTime.ToString("yyyy-MM-dd HH:mm:ss.fff") & ", " _
                    & "LastShortcutModifyTimeCompanyDB:=" & Me.LastShortcutModifyTimeCompanyDB.ToLocalTime.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbCrLf _
                    & "LastShortcutModifyTimeDivisionLocal:=" & Me.LastShortcutModifyTimeDivisionLocal.ToLocalTime.ToString("yyyy-MM-dd HH:mm:ss.fff") & ", " _
                    & "LastShortcutModifyTimeDivisionDB:=" & Me.LastShortcutModifyTimeDivisionDB.ToLocalTime.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbCrLf _
                    & "LastShortcutModifyTimeGroupLocal:=" & Me.LastShortcutModifyTimeGroupLocal.ToLocalTime.ToString("yyyy-MM-dd HH:mm:ss.fff") & ", " _
                    & "LastShortcutModifyTimeGroupDB:=" & Me.LastShortcutModifyTimeGroupDB.ToLocalTime.ToString("yyyy-MM-dd HH:mm:ss.fff")

        ' Dates still holding Date's default value can print as this string and are shown as Not
        ' Set. A millisecond counter of 0 instead prints as the epoch in local time and is not
        ' replaced.
        lstrSettingsInfo = lstrSettingsInfo.Replace("0001-01-01 00:00:00.000", "Not Set")

        m_clsMXLogging.UpdateActivityLog(922359, lstrSettingsInfo, MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Info_5, MXLOGGING.clsLogging.LOG_TYPE.Technical)
    End Sub

    ''' <summary>
    ''' Sends a filtered shortcut query on a new thread and returns True at once, whatever the
    ''' outcome. The reply body is never read; only its status is logged. The lambda captures the
    ''' parameters, and the thread is a foreground thread, so it can keep the process alive until
    ''' its retries finish.
    ''' </summary>
    Public Function UpdateLastShortcutModifyTime(v_blnPersonal As Boolean, v_strUserID As String, v_strGroupID As String, v_intShortcutModifyTimeType As ShortcutModifyTimeType) As Boolean

        'NOTE: this is multi-thread here to make this async.
        Dim lobjThread As New System.Threading.Thread(
        Sub()
            Dim lobjRequest As System.Net.HttpWebRequest = Nothing
            Dim lobjResponse As System.Net.HttpWebResponse = Nothing

            Dim byteRetryCounter As Byte = 0

            ' Unlike the other methods, any completed reply, OK or not, ends the loop. Only a
            ' WebException leads to another attempt.
            Do While byteRetryCounter <= m_bytInternetConnectionRetryAttempts

                Try

                    ' The filter asks for entries holding at least one shortcut or child folder,
                    ' owned by the user (personal) or by v_strGroupID, whose chosen modify-time
                    ' property is at or after a cutoff.
                    Dim lstrServerURL As String = Me.m_strServerURL & "/SCVmcServices/rest/shortcuts?" & System.Uri.EscapeDataString("$filter") & "="
                    If v_blnPersonal = True Then
                        ' The ID is escaped and appended between single quotes, after a '+' that
                        ' serves as the space following eq.
                        lstrServerURL = lstrServerURL & System.Uri.EscapeDataString("((numberOfShortcuts ge 1 or numberOfChildFolders ge 1) and ((ownerType eq User and ownerId eq") & "+'" & System.Uri.EscapeDataString(v_strUserID.Replace("'", "''")) & "'"
                    Else
                        lstrServerURL = lstrServerURL & System.Uri.EscapeDataString("((numberOfShortcuts ge 1 or numberOfChildFolders ge 1) and ((ownerType eq Organization and ownerId eq") & "+'" & System.Uri.EscapeDataString(v_strGroupID.Replace("'", "''")) & "'"
                    End If

                    ' GetPropertyNameFromShortcutModifyTimeType picks which modify-time property
                    ' is compared. The cutoff is LastShortcutRefreshTime in local time minus 10
                    ' seconds, formatted to the millisecond. A refresh at 10:15:30.250 sends
                    ' 10:15:20.250 with its date, so changes made in the ten seconds before the
                    ' refresh match again.
                    Dim lstrLastModifyTimeName As String = GetPropertyNameFromShortcutModifyTimeType(v_intShortcutModifyTimeType)

                    'Ensure that we zip the list to get the correct folders with zipped shortcuts on login since the last update time.
                    lstrServerURL = lstrServerURL & "))" & System.Uri.EscapeDataString("and " & lstrLastModifyTimeName & " ge ") & "'" & DateAdd(DateInterval.Second, -10, Me.GetAccountShortcutClass.LastShortcutRefreshTime.ToLocalTime).ToString("yyyy-MM-dd HH:mm:ss.fff") & "'))"

                    lobjRequest = System.Net.WebRequest.Create(lstrServerURL)

                    lobjRequest.Method = "GET"

                    If m_strBearerToken <> "" Then
                        lobjRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                    Else
                        lobjRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.ASCIIEncoding.ASCII.GetBytes(Me.m_strUserID & ":" & Me.m_strPassword)))
                    End If

                    ' The timeout applies to each attempt separately.
                    lobjRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                    lobjRequest.Accept = "application/json"

                    m_clsMXLogging.UpdateActivityLog(MXLOGGING.clsLogging.UpdateLastShortcutModifyTime1, "Updating last shortcut modify time in nVoq", MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Debug_3, MXLOGGING.clsLogging.LOG_TYPE.Technical)

                    lobjResponse = lobjRequest.GetResponse

                    m_clsMXLogging.UpdateActivityLog(MXLOGGING.clsLogging.UpdateLastShortcutModifyTime2, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(lobjResponse.StatusCode), MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Debug_3, MXLOGGING.clsLogging.LOG_TYPE.Technical)

                    If lobjResponse.StatusCode = HttpStatusCode.OK Then
                        lobjResponse.Close()
                        Exit Do
                    Else
                        m_clsMXLogging.UpdateActivityLog(MXLOGGING.clsLogging.UpdateLastShortcutModifyTime2_2, "Response not OK", MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Debug_3, MXLOGGING.clsLogging.LOG_TYPE.Technical)
                        lobjResponse.Close()
                        Exit Do
                    End If
                Catch lobjException As System.Net.WebException
                    If lobjException.Response IsNot Nothing Then lobjException.Response.Close()
                    ' Here the flag is set from the worker thread, and it also stops later calls
                    ' made on other threads. UnauthorizedException is raised on the worker thread,
                    ' so handlers that touch the UI must marshal to it.
                    If IsAccountIssue(lobjException) Then
                        m_blnAccountIssueDetected = True
                        RaiseEvent UnauthorizedException()
                        ' Exit Sub ends the thread's lambda; the Exit Do paths leave the loop,
                        ' which ends it the same way.
                        Exit Sub
                    End If

                    If byteRetryCounter = m_bytInternetConnectionRetryAttempts Then
                        m_clsMXLogging.UpdateActivityLog(MXLOGGING.clsLogging.UpdateLastShortcutModifyTime3, "Network connection issues. All retries failed. " & lobjException.Message.ToString, MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Error_1, lobjException, MXLOGGING.clsLogging.LOG_TYPE.Technical)
                        Exit Do
                    Else
                        byteRetryCounter += 1
                        System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                        m_clsMXLogging.UpdateActivityLog(MXLOGGING.clsLogging.UpdateLastShortcutModifyTime5, "Network connection issue. Starting retry attempt " & byteRetryCounter & " of " & m_bytInternetConnectionRetryAttempts, MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Debug_3, MXLOGGING.clsLogging.LOG_TYPE.Technical)
                    End If
                Catch lobjException As Exception
                    m_clsMXLogging.UpdateActivityLog(MXLOGGING.clsLogging.UpdateLastShortcutModifyTime6, "Error occurred while sending last shortcut modify time. " & lobjException.Message.ToString, MXLOGGING.clsLogging.MESSAGE_IMPORTANCE.Error_1, lobjException, MXLOGGING.clsLogging.LOG_TYPE.Technical)
                    If lobjResponse IsNot Nothing Then lobjResponse.Close()
                    ' A non-network error ends the thread after logging, with no retry.
                    Exit Do
                End Try

            Loop

        End Sub)
        lobjThread.Start()
        ' The return value only reports that the thread was started.
        Return True
    End Function
End Class
