' Creates shortcuts on the server and reads shortcuts back from it over the SCVmcServices REST
' shortcuts endpoint, keeping the local shortcut library m_clsShortcutsAndFolders in step.
' ShortcutAdd POSTs one shortcut. On a 201 reply it stores that shortcut locally under the
' server's id, touches its folder, may regenerate the matching grammar, and raises
' ShortcutChanged. GetShortcuts downloads the full list and rebuilds the local library from it,
' then records refresh times. SearchUserShortcuts downloads the same list and returns it without
' HTML entries, leaving the library alone. All three share the account-issue flag, the auth header
' choice and the same retry loop driven by the connection retry settings.
Imports System.Net
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json


Partial Public Class clsCommunicationInterface

    'adds a new shortcut and saves to DB
    Public Function ShortcutAdd(ByVal v_strSpokenForm As String, ByVal v_strWrittenForm As String, ByVal v_shtType As Short, ByVal v_strApplicationParameters As String, ByVal v_strFolderID As String, ByVal v_strDescription As String, ByVal v_strInternalNotes As String, ByVal v_strCategory As String, ByVal v_lstAlternaltes As List(Of clsShortcutAlternate), ByVal v_blnActive As Boolean, ByVal v_blnVisible As Boolean, ByVal v_blnVoiceEnabled As Boolean, ByVal v_strLinks As String) As ShortcutAndFolderReturnCode
        m_clsMXLogging.UpdateActivityLog(921744, "Enter", 3, 4)
        ' While an account problem is flagged, no request is sent and the caller gets Nothing
        ' rather than a filled return code.
        If m_blnAccountIssueDetected Then Return Nothing

        ' This counts retries, not attempts. The loop runs while the count is at most
        ' m_bytInternetConnectionRetryAttempts, so a setting of 2 allows up to three POSTs with
        ' two sleeps between them. Only a WebException that is neither an account issue nor a 412
        ' advances it; every other outcome returns from inside the loop.
        Dim lngRetryCount As Byte = 0
        Dim lstFolder As List(Of clsShortcutsAndFolders.clsFolder)
        Dim ShortcutFolder As clsShortcutsAndFolders.clsFolder
        Dim udtReturnCode As ShortcutAndFolderReturnCode
        Dim request As HttpWebRequest
        Dim objResponse As HttpWebResponse = Nothing
        Dim reder As StreamReader = Nothing
        Dim jsonResponse As String
        Dim shortcutJSON As clsShortcutJSON
        Dim serializer As JsonSerializerSettings
        Dim serialized As String
        Dim strByteData() As Byte
        Dim strRequestStream As Stream
        Dim strQuickTypeName As String
        ' Kept so each attempt can restart from the caller's text.
        Dim strOriginalWrittenForm As String = v_strWrittenForm

        ' The code starts out as success with no ID. Later paths overwrite only the fields they
        ' set, so a return that skips them still reads as success.
        udtReturnCode = New ShortcutAndFolderReturnCode
        udtReturnCode.blnSuccess = True
        udtReturnCode.blnWebException = False
        udtReturnCode.exException = Nothing
        udtReturnCode.strID = ""

        Do While lngRetryCount <= m_bytInternetConnectionRetryAttempts
            Try
                ' Workflow types wrap the written form below. Resetting it first keeps a retried
                ' attempt from wrapping text that is already wrapped.
                v_strWrittenForm = strOriginalWrittenForm
                'Prepare POST request
                request = WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/shortcuts")
                request.Method = "POST"
                ' A non-empty bearer token wins, and that header also carries the user ID before
                ' the token. Otherwise Basic auth sends Base64 of the ASCII bytes of user ID,
                ' colon and password.
                If m_strBearerToken <> "" Then
                    request.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    request.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                ' The timeout setting is in seconds, but HttpWebRequest.Timeout takes
                ' milliseconds.
                request.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                request.ContentType = "application/json"
                request.Accept = "application/json"

                'serialize shortcut object into JSON
                serializer = New JsonSerializerSettings 'need to do this to specify null values are exculded from serialization. Default is to include them.
                ' Only properties left as Nothing are dropped, so an empty string, such as the
                ' type name of an unmatched type, is still sent.
                serializer.NullValueHandling = NullValueHandling.Ignore

                'create shortcut portion of the request 
                shortcutJSON = New clsShortcutJSON()
                strQuickTypeName = ""
                ' Maps the local type number to the server's type name. Keyboard, Correction and
                ' NameAddressList all go up as Keyboard, while the local library still receives
                ' v_shtType. A type matching no case is posted with an empty type name.
                Select Case v_shtType
                    Case ShortcutTypes.HTML
                        strQuickTypeName = "HTML"
                    Case ShortcutTypes.Template
                        strQuickTypeName = "Template"
                    Case ShortcutTypes.Insert
                        strQuickTypeName = "Insert"
                    Case ShortcutTypes.Keyboard, ShortcutTypes.Correction, ShortcutTypes.NameAddressList
                        strQuickTypeName = "Keyboard"
                    Case ShortcutTypes.OpenFile
                        strQuickTypeName = "Open File"
                    Case ShortcutTypes.OpenWeb
                        strQuickTypeName = "Open Web"
                    Case ShortcutTypes.Workflow
                        strQuickTypeName = "Workflow"
                        ' Workflow text goes through WrapWithComments, and the wrapped text is
                        ' both posted and stored locally.
                        v_strWrittenForm = WrapWithComments(v_strWrittenForm)
                    ' Numbered workflow actions are posted as plain Workflow, with the same
                    ' wrapping.
                    Case 8, 9, 11, 12, 13, 15, 16, 17, 18, 19  'all workflow actions
                        v_strWrittenForm = WrapWithComments(v_strWrittenForm)
                        strQuickTypeName = "Workflow"
                End Select
                ' An id of 0 goes out for a new record, and the real id comes back in the reply.
                ' The folder, alternates and links are not part of the posted body; they only
                ' reach the local library below.
                shortcutJSON.id = 0
                shortcutJSON.description = v_strDescription
                shortcutJSON.internalNotes = v_strInternalNotes
                shortcutJSON.quickTypeName = strQuickTypeName
                shortcutJSON.spokenForm = v_strSpokenForm
                shortcutJSON.writtenForm = v_strWrittenForm
                shortcutJSON.applicationParameters = v_strApplicationParameters
                shortcutJSON.ownerType = v_strCategory
                shortcutJSON.active = v_blnActive
                shortcutJSON.visible = v_blnVisible
                shortcutJSON.voiceEnabled = v_blnVoiceEnabled
                serialized = JsonConvert.SerializeObject(shortcutJSON, serializer)
                strByteData = Encoding.UTF8.GetBytes(serialized)
                ' The body is written and the stream closed before GetResponse. The Finally closes
                ' the stream even when Write throws, and that exception then goes to the Catch
                ' blocks below.
                strRequestStream = request.GetRequestStream()
                Try
                    strRequestStream.Write(strByteData, 0, strByteData.Length)
                Finally
                    strRequestStream.Close()
                End Try

                'send the Create request
                m_clsMXLogging.UpdateActivityLog(921745, "Executing POST for adding shortcut to nVoq", 3, 4)
                ' GetResponse throws a WebException for error statuses, so those reach the Catch
                ' blocks. A success status other than 201 skips the block below and returns the
                ' initial success code with an empty ID and nothing stored locally.
                objResponse = request.GetResponse()
                m_clsMXLogging.UpdateActivityLog(921746, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objResponse.StatusCode), 3, 4)
                If objResponse.StatusCode = HttpStatusCode.Created Then
                    'read the response
                    reder = New StreamReader(objResponse.GetResponseStream, Encoding.UTF8)
                    jsonResponse = reder.ReadToEnd()
                    ' The reply's id becomes the returned ID. An id of 0 leaves strID empty, and
                    ' that empty ID is what the local AddShortcut then receives.
                    shortcutJSON = JsonConvert.DeserializeObject(jsonResponse, GetType(clsShortcutJSON))
                    If shortcutJSON.id = 0 Then
                        'this should never happen!
                    Else
                        udtReturnCode.strID = CStr(shortcutJSON.id)
                    End If
                    reder.Close()
                    reder = Nothing
                    m_clsMXLogging.UpdateActivityLog(921747, "Shortcut saved.", 3, 4)
                    udtReturnCode.blnSuccess = True
                    udtReturnCode.blnWebException = False
                    udtReturnCode.exException = Nothing
                    ' The server copy already exists at this point, so a False from the local
                    ' library only turns blnSuccess off; the ID is still returned. Owner ID and
                    ' name come from the server's reply, not from the caller.
                    If m_clsShortcutsAndFolders.AddShortcut(udtReturnCode.strID, v_strWrittenForm, v_strSpokenForm, v_shtType, v_strDescription, v_strFolderID, v_strApplicationParameters, True, CStr(v_blnActive), CStr(v_blnVisible), CStr(v_blnVoiceEnabled), v_lstAlternaltes, v_strInternalNotes, v_strLinks, shortcutJSON.ownerId, shortcutJSON.ownerName) Then
                        'all good
                        udtReturnCode.blnSuccess = True
                    Else
                        udtReturnCode.blnSuccess = False
                    End If

                    'Update the LastModified fields in the folder to trigger local refresh of shortcuts
                    lstFolder = ShortcutFoldersGet()
                    For Each ShortcutFolder In lstFolder
                        If ShortcutFolder.ID = v_strFolderID Then
                            ShortcutFolderModify(ShortcutFolder.ID, ShortcutFolder.FolderName, ShortcutFolder.Description)
                            Exit For
                        End If
                    Next

                    If m_blnIsAdminWithNoDictation = False Then
                        'Only Need to regenerate if this is a system with Dictation License
                        GenerateGrammarForMatchingService()
                    End If

                    ' Raised whenever the server answered 201, even when the local add reported
                    ' failure.
                    RaiseEvent ShortcutChanged()
                End If
                ' Setting the response to Nothing after closing it leaves the Finally below with
                ' nothing left to close.
                objResponse.Close()
                objResponse = Nothing
                m_clsMXLogging.UpdateActivityLog(921748, "Exit", 3, 4)
                Return udtReturnCode

            Catch excWebException As WebException
                ' Closing the error reply releases its connection. Each branch below then either
                ' returns or falls through to the next pass of the loop.
                If excWebException.Response IsNot Nothing Then excWebException.Response.Close()
                ' Account problems are detected by the exception status and the reply's status
                ' code. Only a TLS channel failure and a 401 set the flag. Once it is set, every
                ' method here returns early until the flag is cleared.
                If IsAccountIssue(excWebException) Then
                    'SSL issue OR need to login to nVoq account again... 
                    m_blnAccountIssueDetected = True
                    ' No retry follows. The caller gets blnSuccess False, blnWebException False
                    ' and exException Nothing, and only the flag and this event set this case
                    ' apart from the 412 case below.
                    RaiseEvent UnauthorizedException()
                    udtReturnCode.blnSuccess = False
                    Return udtReturnCode
                ElseIf excWebException.Message.ToString.Contains("(412)") Then
                    'this implies a duplicate spoken/written form. Weetend like we did this and pass success back to the user so the client program can handle it the way its designed
                    '(e.g. push a button that says duplicate spoken form)
                    udtReturnCode.blnSuccess = False
                    ' A 412 is recognised from the status text the exception message carries, as
                    ' in "(412) Precondition Failed". It is not retried, and the caller receives
                    ' blnSuccess False with no exception attached.
                    udtReturnCode.blnWebException = False
                    udtReturnCode.exException = Nothing
                    m_clsMXLogging.UpdateActivityLog(921749, "Error occurred while saving shortcut. Possible duplicate spoken/written form. " & excWebException.Message.ToString, 1, excWebException, 4)
                    m_clsMXLogging.UpdateActivityLog(921750, "Exit", 3, 4)
                    Return udtReturnCode
                Else
                    'Something went wrong with network connection most likely. Do retries
                    If lngRetryCount = m_bytInternetConnectionRetryAttempts Then
                        'Max retries performed, give up
                        udtReturnCode.blnSuccess = False
                        ' After the last allowed retry, the exception is handed back with
                        ' blnWebException True. This lets the caller tell a network failure from
                        ' the 412 and account cases.
                        udtReturnCode.blnWebException = True
                        udtReturnCode.exException = excWebException
                        m_clsMXLogging.UpdateActivityLog(921751, "Network connection issues. All retries failed. " & excWebException.Message.ToString, 1, excWebException, 4)
                        m_clsMXLogging.UpdateActivityLog(921752, "Exit", 3, 4)

                        Return udtReturnCode
                    Else
                        'try again
                        lngRetryCount = lngRetryCount + 1
                        ' The counter rises before the sleep, so the log reports retry 1 for the
                        ' second attempt. The Finally then runs and the loop builds a fresh
                        ' request.
                        Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                        m_clsMXLogging.UpdateActivityLog(921753, "Network connection issue. Starting retry attempt " & lngRetryCount & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
                    End If
                End If
            Catch excException As Exception
                ' Any other exception, such as a JSON or local library error, returns at once with
                ' no retry and carries the exception.
                udtReturnCode.blnSuccess = False
                udtReturnCode.blnWebException = False
                udtReturnCode.exException = excException
                m_clsMXLogging.UpdateActivityLog(921754, "Error occurred while saving shortcut. " & excException.Message.ToString, 1, excException, 4)
                m_clsMXLogging.UpdateActivityLog(921755, "Exit", 3, 4)
                Return udtReturnCode
            Finally
                'cleanup
                If reder IsNot Nothing Then reder.Close()
                If objResponse IsNot Nothing Then objResponse.Close()
                objResponse = Nothing
                request = Nothing
            End Try
        Loop

        Return udtReturnCode
    End Function

    'Searches server for Shortcut names that match the search string. Considers Spoken Form only, allowing shortcuts containing the seach string inside the shortcut spoken form but not necessarily starting the string. e.g. Search for "CHA" would yield "SCHANDL, D", "JOHN SCHANDL", as well as "CHANDLER". Only returns sets of User Shortcuts.
    Public Function SearchUserShortcuts() As List(Of clsShortcutsAndFolders.clsShortcut)
        m_clsMXLogging.UpdateActivityLog(921923, "Enter", 3, 4)
        ' The account-flag exit returns an empty list, while the failure paths below return
        ' Nothing.
        If m_blnAccountIssueDetected Then Return New List(Of clsShortcutsAndFolders.clsShortcut)

        Dim request As HttpWebRequest
        Dim objResponse As HttpWebResponse = Nothing
        Dim lngRetryCount As Byte
        Dim reader As StreamReader = Nothing
        Dim jsonResponse As String = ""


        Dim search As clsSearchOrganizationShortcut
        Dim shortcuts As List(Of clsShortcutsAndFolders.clsShortcut) = Nothing

        lngRetryCount = 0
        search = New clsSearchOrganizationShortcut()


        Do While lngRetryCount <= m_bytInternetConnectionRetryAttempts
            Try
                'Prepare GET request
                request = WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/shortcuts?show=above")
                request.Method = "GET"
                If m_strBearerToken <> "" Then
                    request.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    request.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                request.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                request.Accept = "application/json"

                'send the Get request
                m_clsMXLogging.UpdateActivityLog(921924, "Executing GET Searching User Shortcut List from nVoq", 3, 4)
                objResponse = request.GetResponse()
                m_clsMXLogging.UpdateActivityLog(921925, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objResponse.StatusCode), 3, 4)
                If objResponse.StatusCode = HttpStatusCode.OK Then
                    'read the response
                    reader = New StreamReader(objResponse.GetResponseStream(), Encoding.UTF8)
                    jsonResponse = reader.ReadToEnd()

                    'deserialize the list of shortcuts
                    shortcuts = JsonConvert.DeserializeObject(Of List(Of clsShortcutsAndFolders.clsShortcut))(jsonResponse)

                    'eliminate html shortcuts, since we shouldn't store them in the c# library at all.
                    If shortcuts IsNot Nothing Then
                        ' The loop walks backward so RemoveAt does not shift entries not yet
                        ' checked. With HTML at indexes 1 and 2, removing 2 first leaves index 1
                        ' still pointing at its own item. The test ignores case, so "Html" is
                        ' dropped too.
                        For ivar As Integer = shortcuts.Count - 1 To 0 Step -1
                            If shortcuts(ivar).QuickTypeName.ToLower = "html" Then
                                shortcuts.RemoveAt(ivar)
                            End If
                        Next
                    End If

                    reader.Close()
                    reader = Nothing
                    m_clsMXLogging.UpdateActivityLog(921926, "Exit.", 3, 4) 'success
                Else
                    ' A success status other than 200 returns without reading. At that point
                    ' shortcuts is still Nothing, because it is only set in the 200 branch.
                    objResponse.Close()
                    objResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(921927, "Exit", 3, 4)
                    Return shortcuts
                End If
                m_clsMXLogging.UpdateActivityLog(921928, "Exit", 3, 4)
                objResponse.Close()
                objResponse = Nothing
                Return shortcuts

            Catch excWebException As WebException
                If excWebException.Response IsNot Nothing Then excWebException.Response.Close()
                ' Account issues and exhausted retries both return Nothing, since shortcuts is
                ' only assigned after a successful read.
                If IsAccountIssue(excWebException) Then
                    'SSL issue OR need to login to nVoq account again... 
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return shortcuts
                ElseIf lngRetryCount = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(921929, "Network connection issues. All retries failed. " & excWebException.Message.ToString, 1, excWebException, 4)
                    m_clsMXLogging.UpdateActivityLog(921930, "Exit", 3, 4)
                    Return shortcuts
                Else
                    lngRetryCount = lngRetryCount + 1
                    Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(921931, "Network connection issue. Starting retry attempt " & lngRetryCount & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
                End If
            Catch excException As Exception
                m_clsMXLogging.UpdateActivityLog(921932, "Error occurred while searching user shortcuts from nVoq. " & excException.Message.ToString, 1, excException, 4)
                m_clsMXLogging.UpdateActivityLog(921933, "Exit", 3, 4)
                ' A failure after deserializing, such as an entry whose QuickTypeName is Nothing
                ' reaching ToLower in the filter, returns the list as far as it was filtered.
                Return shortcuts
            Finally
                'cleanup
                If reader IsNot Nothing Then reader.Close()
                If objResponse IsNot Nothing Then objResponse.Close()
                objResponse = Nothing
                request = Nothing
            End Try
        Loop

        Return shortcuts
    End Function

    'retrieves list of shortcuts from SSM server
    Public Function GetShortcuts() As Boolean
        m_clsMXLogging.UpdateActivityLog(921719, "Enter", 3, 4)
        ' Returns False with no request sent and the local library untouched.
        If m_blnAccountIssueDetected Then Return False

        Dim request As HttpWebRequest
        Dim objResponse As HttpWebResponse = Nothing
        Dim lngRetryCount As Byte
        Dim reader As StreamReader = Nothing
        Dim jsonResponse As String = ""


        Dim shortcutList As List(Of clsShortcutJSON) = Nothing

        lngRetryCount = 0


        ' Retries are counted the same way as in ShortcutAdd: a setting of N allows N+1 GETs.
        Do While lngRetryCount <= m_bytInternetConnectionRetryAttempts
            Try
                'Prepare GET request
                request = WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/shortcuts?show=above")
                request.Method = "GET"
                If m_strBearerToken <> "" Then
                    request.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    request.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                ' Six times the usual timeout, since this call transfers the whole shortcut list.
                request.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND * 6 'getting list of ALL shortcuts may take a while...
                request.Accept = "application/json"

                'send the Get request
                m_clsMXLogging.UpdateActivityLog(921720, "Executing GET for shortcuts from nVoq", 3, 4)
                objResponse = request.GetResponse()
                m_clsMXLogging.UpdateActivityLog(921721, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objResponse.StatusCode), 3, 4)
                ' A success status other than 200 returns False before the library is cleared.
                If objResponse.StatusCode = HttpStatusCode.OK Then
                    'read the response
                    reader = New StreamReader(objResponse.GetResponseStream(), Encoding.UTF8)
                    m_clsMXLogging.UpdateActivityLog(921722, "Reading data stream", 4, 4) 'for verbose logging
                    jsonResponse = reader.ReadToEnd()
                    m_clsMXLogging.UpdateActivityLog(921723, "Completed reading data stream", 4, 4) 'for verbose logging

                    'deserialize the list of shortcuts
                    shortcutList = JsonConvert.DeserializeObject(Of List(Of clsShortcutJSON))(jsonResponse)
                    ' The local library is cleared only once the whole body has been read and
                    ' parsed, so a failed read or parse returns False with the library kept. An
                    ' exception while loading the entries below leaves it partly loaded. A body of
                    ' JSON null returns True with the library empty.
                    m_clsShortcutsAndFolders.ClearShortcutsAndFolders()
                    'find user shortcuts before adding shortcuts
                    Dim owner As String = ""
                    Dim strQuickType As String = ""
                    If shortcutList IsNot Nothing Then
                        For Each ShortcutJSON As clsShortcutJSON In shortcutList
                            Dim shortcutFoundAsUserShortcutAlready As Boolean = False
                            ' An organization entry is dropped when any user entry anywhere in the
                            ' list has the same spoken form, ignoring case. Each organization
                            ' entry scans the whole list, so entry order does not matter. For
                            ' example, org "Chest" and user "chest" keep only the user one.
                            If ShortcutJSON.ownerType = "organization" Then 'If this shortcut was already loaded as a user shortcut, do not add it (efficiency - people that have a personal shortcut of the same spoken form should only receive their user version, not the org version)
                                For Each CheckIfUserShortcut As clsShortcutJSON In shortcutList
                                    If CheckIfUserShortcut.ownerType = "user" And CheckIfUserShortcut.spokenForm.ToLower = ShortcutJSON.spokenForm.ToLower Then
                                        shortcutFoundAsUserShortcutAlready = True
                                        Exit For
                                    End If
                                Next
                            End If
                            If shortcutFoundAsUserShortcutAlready Then
                                'ignore shortcut, since user shortcuts overwrite organization shortcuts. Should only get the user version of the shortcut, not the org one as well.
                            Else
                                ' owner and strQuickType are declared outside the loop and never
                                ' reset. An entry whose ownerType or quickTypeName matches no case
                                ' therefore keeps the previous entry's value, or an empty string
                                ' if it is the first entry.
                                If ShortcutJSON.ownerType = "user" Then
                                    owner = "User"
                                ElseIf ShortcutJSON.ownerType = "organization" Then
                                    owner = "Organization"
                                End If
                                ' Recognised names pass through unchanged; the Select only decides
                                ' which server names update strQuickType.
                                Select Case ShortcutJSON.quickTypeName
                                    Case "Open File"
                                        strQuickType = "Open File"
                                    Case "Open Web"

                                        strQuickType = "Open Web"
                                    Case "Template"

                                        strQuickType = "Template"
                                    Case "Insert"

                                        strQuickType = "Insert"
                                    Case "HTML"

                                        strQuickType = "HTML"
                                    Case "Workflow"

                                        strQuickType = "Workflow"
                                    Case "Keyboard"

                                        strQuickType = "Keyboard"
                                End Select

                                'Extract Alternate Spoken Forms (Variations) - temp code until variations added to shortcutJSON object themselves
                                Dim lstVariations As New List(Of clsShortcutAlternate)
                                ' Alternates are read out of a tagged section of the written form,
                                ' which is itself stored unchanged. For
                                ' "x<AlternateSpokenForms>True;chest
                                ' film|False;cxr</AlternateSpokenForms>", the section is
                                ' "True;chest film|False;cxr", giving visible "chest film" and
                                ' hidden "cxr". A missing closing tag makes the Substring length
                                ' negative, and the generic Catch then ends the load.
                                If ShortcutJSON.writtenForm.Contains("<AlternateSpokenForms>") Then
                                    Dim strTempForm As String = ShortcutJSON.writtenForm.Substring(ShortcutJSON.writtenForm.IndexOf("<AlternateSpokenForms>"), ShortcutJSON.writtenForm.IndexOf("</AlternateSpokenForms>") - ShortcutJSON.writtenForm.IndexOf("<AlternateSpokenForms>"))
                                    strTempForm = strTempForm.Replace("<AlternateSpokenForms>", "")
                                    If strTempForm <> "" Then
                                        Dim lstAlternateStrings() As String = strTempForm.Split(CChar("|"))
                                        For Each strAltString As String In lstAlternateStrings
                                            Dim strElements() As String = strAltString.Split(CChar(";"))
                                            Dim objVariation As clsShortcutAlternate = New clsShortcutAlternate()
                                            objVariation.visible = CBool(strElements(0))
                                            objVariation.name = strElements(1)
                                            lstVariations.Add(objVariation)
                                        Next
                                    End If
                                End If

                                'Extract Links - temp code until variations added to shortcutJSON object themselves
                                Dim strLinksSplit As String = ""
                                ' Links are extracted the same way, kept as the raw text between
                                ' the tags.
                                If ShortcutJSON.writtenForm.Contains("<Links>") Then
                                    strLinksSplit = ShortcutJSON.writtenForm.Substring(ShortcutJSON.writtenForm.IndexOf("<Links>"), ShortcutJSON.writtenForm.IndexOf("</Links>") - ShortcutJSON.writtenForm.IndexOf("<Links>"))
                                    strLinksSplit = strLinksSplit.Replace("<Links>", "")
                                End If

                                ' HTML entries are only logged at verbose level and never enter
                                ' the library, in line with the filter in SearchUserShortcuts.
                                If strQuickType <> "HTML" Then
                                    m_clsShortcutsAndFolders.LoadShortcut(CStr(ShortcutJSON.id), owner, strQuickType, ShortcutJSON.description, ShortcutJSON.writtenForm, ShortcutJSON.spokenForm, CStr(ShortcutJSON.parentId), ShortcutJSON.applicationParameters, CStr(ShortcutJSON.visible), CStr(ShortcutJSON.favorite), CStr(ShortcutJSON.voiceEnabled), CStr(ShortcutJSON.readyonly), ShortcutJSON.internalNotes, CStr(ShortcutJSON.active), ShortcutJSON.ownerId, ShortcutJSON.ownerName, ShortcutJSON.uriPath, lstVariations, strLinksSplit)
                                Else
                                    m_clsMXLogging.UpdateActivityLog(921724, "Shortcut " & ShortcutJSON.spokenForm & " not added, " & strQuickType & " shortcuts not supported", 4, 4)
                                End If

                            End If

                        Next

                        ' Called once after all entries are loaded, and only when the reply held a
                        ' list.
                        m_clsShortcutsAndFolders.UpdateITGInfo()
                    End If


                    reader.Close()
                    reader = Nothing
                Else
                    objResponse.Close()
                    objResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(921725, "Exit", 3, 4)
                    Return False
                End If
                m_clsMXLogging.UpdateActivityLog(921726, "Exit", 3, 4)
                objResponse.Close()
                objResponse = Nothing
                ' Refresh times are recorded only on this success path. LastShortcutRefreshTimems
                ' counts milliseconds since the Unix epoch, so one second past it gives 1000. It
                ' reads the clock separately from LastShortcutRefreshTime, so the two can differ
                ' slightly.
                LastShortcutRefreshTime = Now.ToUniversalTime
                m_clsShortcutsAndFolders.LastShortcutRefreshTime = LastShortcutRefreshTime
                LastShortcutRefreshTimems = CLng((System.DateTime.UtcNow() - New DateTime(1970, 1, 1)).TotalMilliseconds)

                ' Unlike the refresh time above, this one is in local time.
                LastShortcutAutoRefreshCheck = Now

                ' Copying each DB-side modify and add time into its local counterpart marks the
                ' freshly loaded library as matching the last server state seen.
                LastShortcutModifyTimePersonalLocal = LastShortcutModifyTimePersonalDB
                LastShortcutModifyTimeTenantLocal = LastShortcutModifyTimeTenantDB
                LastShortcutModifyTimeCompanyLocal = LastShortcutModifyTimeCompanyDB
                LastShortcutModifyTimeGroupLocal = LastShortcutModifyTimeGroupDB
                LastShortcutModifyTimeDivisionLocal = LastShortcutModifyTimeDivisionDB
                LastShortcutAddTimeUTCmsLocal = LastShortcutAddTimeUTCmsDB

                Return True
            Catch excWebException As WebException
                If excWebException.Response IsNot Nothing Then excWebException.Response.Close()
                ' Account failures and exhausted retries return False. The clear happens only
                ' after a full read and parse, so a network failure leaves the library as it was.
                If IsAccountIssue(excWebException) Then
                    'SSL issue OR need to login to nVoq account again... 
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                ElseIf lngRetryCount = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(921727, "Network connection issues. All retries failed. " & excWebException.Message.ToString, 1, excWebException, 4)
                    m_clsMXLogging.UpdateActivityLog(921728, "Exit", 3, 4)
                    Return False
                Else
                    lngRetryCount = lngRetryCount + 1
                    Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(921729, "Network connection issue. Starting retry attempt " & lngRetryCount & " of " & m_bytInternetConnectionRetryAttempts, 3, 4)
                End If
            Catch excException As Exception
                m_clsMXLogging.UpdateActivityLog(921730, "Error occurred while loading shortcuts from nVoq. " & excException.Message.ToString, 1, excException, 4)
                m_clsMXLogging.UpdateActivityLog(921731, "Exit", 3, 4)
                Return False
            Finally
                'cleanup
                If reader IsNot Nothing Then reader.Close()
                If objResponse IsNot Nothing Then objResponse.Close()
                objResponse = Nothing
                request = Nothing
            End Try
        Loop

        Return False
    End Function
End Class
