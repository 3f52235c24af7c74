' Talks to the remote service over HTTP: it reads account properties (diagnostic and log-upload
' flags plus notification entries), uploads a log file, and posts a speech grammar built from the
' shortcut list. The three request methods share one pattern: each checks the account-issue latch,
' picks a Bearer or Basic Authorization header, and retries WebExceptions up to the configured
' count with a sleep between tries. Building the grammar moves through a chain of helpers:
' GetXMLComponent extracts a section from a shortcut's written form, GetInsertTextGrammarRule
' emits items that reference numbered list rules, and GetInsertTextGrammarRuleScope with
' GetInsertTextGrammarWordList emits those rules. m_blnUploadLogFileRequested links the properties
' call, which sets it, to the upload, which clears it after a successful PUT.
Imports System.Web
Imports System.Net
Imports System.Timers
Imports System.Threading
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System
Imports System.Collections
Imports Newtonsoft.Json

Imports WebSocket4Net
Imports SuperSocket.ClientEngine
Imports RALDEREN
Imports System.Xml

Partial Public Class clsCommunicationInterface

#Region " Class Variables"

    'connection variables

#End Region

    ''' <summary>
    ''' Fetches the account's properties as JSON, copies the diagnostic and upload flags into
    ''' fields, and queues each notification entry found in the groupmotd XML. Returns True after
    ''' any completed response, including a non-200 status, and False on exhausted retries, an
    ''' account issue or any other exception.
    ''' </summary>
    Public Function GetDiagnosticLoggingAndNotificationRequest(v_blnCallOnly As Boolean) As Boolean
        m_clsMXLogging.UpdateActivityLog(922083, "Enter", MXLOGGING.clsLogging.LogLevel.Trace)

        Dim webResponse As System.Net.HttpWebResponse = Nothing

        Dim request As System.Net.HttpWebRequest

        ' Once an account issue has been latched by any request method here, this and the other
        ' request methods return False at once without sending a request.
        If m_blnAccountIssueDetected Then
            Return False
        End If

        ' No request is sent on this path: it only resets the local uploadClientLogMode setting to
        ' false, saves settings and reports success.
        If v_blnCallOnly Then
            'we are just calling to update the server that this client is connected, we do not want to modify any values
            UpdateSetting("uploadClientLogMode", "false")
            SaveSettings(False)
            m_clsMXLogging.UpdateActivityLog(922084, "Exit - Call Only", MXLOGGING.clsLogging.LogLevel.Trace)
            Return True
        End If

        ' The counter starts at 0 and the loop runs while it is at most the limit, so the limit
        ' plus one attempts are made; with a limit of 2 the tries are numbered 0, 1 and 2.
        Dim shtConnectionRetryAttempts As Byte = 0 'track how many times we have retried this operation
        While Not shtConnectionRetryAttempts > m_bytInternetConnectionRetryAttempts
            Try

                request = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & Uri.EscapeDataString(m_strUserID) & "/properties"), HttpWebRequest)
                request.Method = WebRequestMethods.Http.[Get]
                ' A stored bearer token takes priority and is sent with the user ID as "Bearer
                ' user:token"; without one the user ID and password are sent as ASCII Base64 Basic
                ' credentials.
                If m_strBearerToken <> "" Then
                    request.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    request.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If

                ' Converts the timeout setting from seconds to the milliseconds that
                ' HttpWebRequest.Timeout expects.
                request.Timeout = CInt(m_shtWebRequestTimeoutSeconds) * iC_MILLISECONDS_PER_SECOND
                request.Accept = "application/json"

                m_clsMXLogging.UpdateActivityLog(922085, "Executing GET for diagnostic properties", MXLOGGING.clsLogging.LogLevel.Trace)

                webResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(922086, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(webResponse.StatusCode), MXLOGGING.clsLogging.LogLevel.Trace)

                ' GetResponse throws a WebException for error statuses, so the Else branch is
                ' reached only by a completed response whose status is not 200, and it then clears
                ' both requested flags.
                If webResponse.StatusCode = HttpStatusCode.[OK] Then
                    Dim result As String
                    Dim reader As New StreamReader(webResponse.GetResponseStream(), System.Text.Encoding.UTF8)
                    result = reader.ReadToEnd()

                    Dim jsets As New JsonSerializerSettings
                    jsets.Formatting = Newtonsoft.Json.Formatting.None

                    Dim objDiagnosticProperties As clsDiagnosticPropertiesJSON = DirectCast(JsonConvert.DeserializeObject(result, GetType(clsDiagnosticPropertiesJSON)), clsDiagnosticPropertiesJSON)
                    reader.Close()
                    reader = Nothing

                    ' These flags are overwritten on every successful poll, so a server-side
                    ' change shows up on the next call.
                    m_blnDiagnosticModeRequested = objDiagnosticProperties.diagnosticMode
                    m_blnUploadLogFileRequested = objDiagnosticProperties.uploadClientLogMode
                    m_clsMXLogging.UpdateActivityLog(922087, "Diagnostic mode requested:=" & m_blnDiagnosticModeRequested, MXLOGGING.clsLogging.LogLevel.Trace)
                    m_clsMXLogging.UpdateActivityLog(922088, "Upload log file requested:=" & m_blnUploadLogFileRequested, MXLOGGING.clsLogging.LogLevel.Trace)

                    ' With no groupmotd value the notification queue is left untouched.
                    If Not objDiagnosticProperties.groupmotd Is Nothing Then
                        Dim srdGroupMotd As New StringReader(objDiagnosticProperties.groupmotd)
                        Dim settings As New XmlReaderSettings()
                        settings.DtdProcessing = DtdProcessing.Parse
                        settings.XmlResolver = Nothing
                        Dim xrdNotifications As XmlReader = XmlReader.Create(srdGroupMotd, settings)

                        ' Only start elements named "entry" are used: the "key" attribute becomes
                        ' the ID and the element's text becomes the HTML.
                        Do While xrdNotifications.Read()
                            If xrdNotifications.IsStartElement() Then
                                If xrdNotifications.Name = "entry" Then
                                    Dim strThisID As String = xrdNotifications.GetAttribute("key")
                                    Dim strThisNotificationHTML As String = xrdNotifications.ReadString()

                                    Dim objThisAccountNotification As AccountNotification = Nothing
                                    ' A missing or non-numeric key makes CLng throw, which lands
                                    ' in the general Exception handler and returns False with no
                                    ' retry.
                                    objThisAccountNotification.lngID = CLng(strThisID)
                                    objThisAccountNotification.strNotificationHTML = strThisNotificationHTML

                                    ' Contains uses the queue's equality test, so a notification
                                    ' already waiting with the same ID and HTML is not queued a
                                    ' second time when the properties are polled again.
                                    If Not ntqNotificationQueue.Contains(objThisAccountNotification) Then
                                        ntqNotificationQueue.Enqueue(objThisAccountNotification)
                                    End If
                                End If
                            End If
                        Loop

                        settings = Nothing

                        xrdNotifications.Close()
                        xrdNotifications = Nothing

                    End If
                Else
                    'Strange for this to happen:
                    m_blnUploadLogFileRequested = False
                    m_blnDiagnosticModeRequested = False
                    m_clsMXLogging.UpdateActivityLog(922089, "Could Not Get Diagnostic Properties", MXLOGGING.clsLogging.LogLevel.Trace)
                End If
                m_clsMXLogging.UpdateActivityLog(922090, "Exit", MXLOGGING.clsLogging.LogLevel.Trace)

                webResponse.Close()
                webResponse = Nothing
                Return True

            Catch excWeb As System.Net.WebException
                If excWeb.Response IsNot Nothing Then excWeb.Response.Close()
                ' A secure channel failure or a 401 reply latches the account issue. Any
                ' other WebException falls through to the retry path below.
                If IsAccountIssue(excWeb) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                End If

                ' When the counter equals the limit, this failure was the last allowed attempt;
                ' with a limit of 2 the third failure ends here and returns False.
                If shtConnectionRetryAttempts = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(922091, "Network connection issues. All retries failed. " & excWeb.Message.ToString, MXLOGGING.clsLogging.LogLevel.Errors, excWeb)
                    m_clsMXLogging.UpdateActivityLog(922092, "Exit", MXLOGGING.clsLogging.LogLevel.Trace)
                    Return False
                Else
                    shtConnectionRetryAttempts = CByte(shtConnectionRetryAttempts + 1)
                    System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(922093, "Network connection issue. Starting retry attempt " & shtConnectionRetryAttempts & " of " & m_bytInternetConnectionRetryAttempts, MXLOGGING.clsLogging.LogLevel.Trace)
                End If
            Catch excError As Exception
                ' Any non-web failure, such as bad JSON or XML, returns False at once without
                ' retrying.
                m_clsMXLogging.UpdateActivityLog(922094, "Error occurred while getting diagnostic properties. " & excError.Message.ToString, MXLOGGING.clsLogging.LogLevel.Errors, excError)
                m_clsMXLogging.UpdateActivityLog(922095, "Exit", MXLOGGING.clsLogging.LogLevel.Trace)
                Return False
            Finally
                If webResponse IsNot Nothing Then webResponse.Close()
                webResponse = Nothing
                request = Nothing
            End Try
        End While

        Return True
    End Function

    ''' <summary>
    ''' Sends the whole log file as the plain-text body of a PUT and returns True only for a 200 or
    ''' 201 reply. It follows the same account-latch and retry rules as the other request methods.
    ''' </summary>
    Public Function UploadLogFile(ByVal v_strLogFileNameAndPath As String) As Boolean
        m_clsMXLogging.UpdateActivityLog(920931, "Enter", MXLOGGING.clsLogging.LogLevel.Trace)

        Dim webResponse As System.Net.HttpWebResponse = Nothing

        Dim request As System.Net.HttpWebRequest

        Dim strLogFilename As String = ""

        If m_blnAccountIssueDetected Then
            Return False
        End If

        Dim shtConnectionRetryAttempts As Byte = 0 'track how many times we have retried this operation
        While Not shtConnectionRetryAttempts > m_bytInternetConnectionRetryAttempts
            Try
                ' Example: "C:\logs\a.log" yields "a.log". A path with no directory separator gives
                ' LastIndexOf -1, so the whole string is used.
                strLogFilename = v_strLogFileNameAndPath.Substring(v_strLogFileNameAndPath.LastIndexOf(Path.DirectorySeparatorChar) + 1, v_strLogFileNameAndPath.Length - (v_strLogFileNameAndPath.LastIndexOf(Path.DirectorySeparatorChar) + 1))

                ' The target name joins the escaped user ID and the bare file name with a colon,
                ' so two files with the same name in different folders map to the same target.
                request = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & Uri.EscapeDataString(m_strUserID) & "/logs/" & Uri.EscapeDataString(m_strUserID) & ":" & strLogFilename), HttpWebRequest)
                request.Method = WebRequestMethods.Http.Put
                If m_strBearerToken <> "" Then
                    request.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    request.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If

                request.ContentType = "text/plain"
                request.Accept = "text/html, image/gif, image/jpeg, *; q=.2, */*; q=.2"
                ' A fixed 600000 ms, ten minutes, rather than the configured request timeout, to
                ' leave room for large files.
                request.Timeout = 600000

                ' The file is read fully into memory; a missing or locked file throws outside the
                ' WebException path and returns False without a retry.
                Dim content As Byte() = File.ReadAllBytes(v_strLogFileNameAndPath)
                ' The Using block closes the request stream before GetResponse is called, and the
                ' request is not sent until that stream is closed.
                Using Stream As Stream = request.GetRequestStream()
                    Stream.Write(content, 0, content.Length)
                End Using

                m_clsMXLogging.UpdateActivityLog(920932, "Executing PUT for log file upload to nVoq", MXLOGGING.clsLogging.LogLevel.Trace)
                webResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(920933, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(webResponse.StatusCode), MXLOGGING.clsLogging.LogLevel.Trace)

                'make sure the call was successful
                If webResponse.StatusCode = HttpStatusCode.Created Or webResponse.StatusCode = HttpStatusCode.OK Then
                    ' Clearing the flag stops a later check of the upload request from sending the
                    ' same file again.
                    m_blnUploadLogFileRequested = False
                Else
                    ' A completed response with any other status returns False directly and is not
                    ' retried.
                    webResponse.Close()
                    webResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(920935, "Exit", MXLOGGING.clsLogging.LogLevel.Trace)
                    Return False
                End If

                webResponse.Close()
                webResponse = Nothing
                m_clsMXLogging.UpdateActivityLog(920936, "Exit", MXLOGGING.clsLogging.LogLevel.Trace)
                Return True
            Catch excWeb As System.Net.WebException
                If excWeb.Response IsNot Nothing Then excWeb.Response.Close()
                If IsAccountIssue(excWeb) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                End If

                If shtConnectionRetryAttempts = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(920937, "Network connection issues. All retries failed. " & excWeb.Message.ToString, MXLOGGING.clsLogging.LogLevel.Errors, excWeb)
                    m_clsMXLogging.UpdateActivityLog(920938, "Exit", MXLOGGING.clsLogging.LogLevel.Trace)
                    Return False
                Else
                    shtConnectionRetryAttempts = CByte(shtConnectionRetryAttempts + 1)
                    System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(920939, "Network connection issue. Starting retry attempt " & shtConnectionRetryAttempts & " of " & m_bytInternetConnectionRetryAttempts, MXLOGGING.clsLogging.LogLevel.Trace)
                End If
            Catch excError As Exception
                m_clsMXLogging.UpdateActivityLog(920940, "Error occurred while uploading log file. " & excError.Message.ToString, MXLOGGING.clsLogging.LogLevel.Errors, excError)
                m_clsMXLogging.UpdateActivityLog(920941, "Exit", MXLOGGING.clsLogging.LogLevel.Trace)
                Return False
            Finally
                If webResponse IsNot Nothing Then webResponse.Close()
                webResponse = Nothing
                request = Nothing
            End Try
        End While

        Return True
    End Function

    ''' <summary>
    ''' Builds an SRGS XML grammar from the voice-enabled shortcuts active in the current
    ''' application plus the dynamic commands, POSTs it, and stores the returned Location header in
    ''' m_strGrammarURLLocation. Failures raise ShortcutMatchingOnError, except account issues,
    ''' which raise UnauthorizedException instead.
    ''' </summary>
    Private Function GenerateGrammarForMatchingService() As Boolean
        m_clsMXLogging.UpdateActivityLog(920612, "Enter", MXLOGGING.clsLogging.LogLevel.Trace)

        Dim webResponse As System.Net.HttpWebResponse = Nothing

        Dim request As System.Net.HttpWebRequest
        If m_blnAccountIssueDetected Then
            Return False
        End If

        Dim shtConnectionRetryAttempts As Byte = 0 'track how many times we have retried this operation
        While Not shtConnectionRetryAttempts > m_bytInternetConnectionRetryAttempts
            Try
                request = DirectCast(WebRequest.Create(m_strServerURL & "/scgrammar/NUANCE"), HttpWebRequest)
                request.Method = "POST"
                If m_strBearerToken <> "" Then
                    request.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    request.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                request.ContentType = "text/xml"
                request.Timeout = CInt(m_shtWebRequestTimeoutSeconds) * iC_MILLISECONDS_PER_SECOND

                m_clsMXLogging.UpdateActivityLog(920613, "Building grammar xml document for matching service.", MXLOGGING.clsLogging.LogLevel.Trace)

                Dim strGrammarXML As New StringBuilder
                ' The XML declaration says UTF-8, which matches the Encoding.UTF8 bytes written to
                ' the request body further down.
                strGrammarXML.AppendLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & "?>")
                strGrammarXML.AppendLine("<!DOCTYPE grammar PUBLIC " & Chr(34) & "-//W3C//DTD GRAMMAR 1.0//EN" & Chr(34) & " " & Chr(34) & "http://www.w3.org/TR/2002/CR-speech-grammar-20020626/grammar.dtd" & Chr(34) & ">")
                ' The grammar language comes from the recognizerLocale setting, with "en-us" used
                ' when it is not set.
                strGrammarXML.AppendLine("<grammar xml:lang=" & Chr(34) & GetSetting("recognizerLocale", "en-us") & Chr(34) & " version=" & Chr(34) & "1.0" & Chr(34) & " root=" & Chr(34) & "ROOT" & Chr(34) & " xmlns=" & Chr(34) & "http://www.w3.org/2001/06/grammar" & Chr(34) & " tag-format=" & Chr(34) & "swi-semantics/1.0" & Chr(34) & ">")

                strGrammarXML.AppendLine("<rule id=" & Chr(34) & "ROOT" & Chr(34) & " scope=" & Chr(34) & "public" & Chr(34) & ">")
                strGrammarXML.AppendLine("<item>")
                strGrammarXML.AppendLine("<ruleref uri=" & Chr(34) & "#ROOTRULE" & Chr(34) & "/>")
                ' ROOT only wraps ROOTRULE and passes its value up as the result.
                strGrammarXML.AppendLine("<tag>SWI_meaning=ROOTRULE.V; RESULT=SWI_meaning</tag>")
                strGrammarXML.AppendLine("</item>")
                strGrammarXML.AppendLine("</rule>")

                'build list of commands
                strGrammarXML.AppendLine("<rule id=" & Chr(34) & "ROOTRULE" & Chr(34) & ">")
                strGrammarXML.AppendLine("<one-of>")

                ' The index gives each shortcut's list rules unique IDs, such as DIGIT3 for the
                ' third shortcut, so two shortcuts that both define a DIGIT list do not clash.
                Dim shtOrderIndex As Integer = 0
                For Each objShortcut As clsShortcutsAndFolders.clsShortcut In ShortcutsGet()
                    'do not add this if it is not in the active application list
                    Dim blnFound As Boolean = False
                    For Each active As clsActiveShortcutsForActiveApplication In m_lstActiveShortcutsForActiveApplication
                        ' Spoken forms are compared case-insensitively against the
                        ' active-application list.
                        If objShortcut.SpokenForm.ToLower = active.SpokenForm.ToLower Then
                            blnFound = True
                            Exit For
                        End If
                    Next

                    ' The index is advanced before the active check, so skipped shortcuts still
                    ' use up a number; this keeps it equal to the position used by the scope loop
                    ' below, which numbers every shortcut.
                    shtOrderIndex = shtOrderIndex + 1

                    If Not blnFound Then
                        Continue For
                    End If


                    ' A shortcut with insert-text grammar adds a structured item that references
                    ' its list rules, and the other shortcuts add their escaped spoken form as a
                    ' plain item.
                    If objShortcut.IsVoiceEnabled Then
                        '***UpdatedForVoiceInsertion Public Spoken Forms
                        If Not objShortcut.ContainsInsertTextGrammar Then
                            strGrammarXML.AppendLine("<item>" & System.Security.SecurityElement.Escape(objShortcut.SpokenForm) & "</item>")
                        Else
                            ' When the written form has no usable CommandDefinition, this appends
                            ' an empty line, so the shortcut adds no item to the grammar.
                            strGrammarXML.AppendLine(GetInsertTextGrammarRule(objShortcut.SpokenForm, objShortcut.WrittenFormITG, shtOrderIndex))
                        End If

                        'Alternates
                        For Each objShortcutAlternate As clsShortcutAlternate In objShortcut.Alternates
                            '***UpdatedForVoiceInsertion Public Alternate Spoken Forms
                            If Not objShortcut.ContainsInsertTextGrammar Then
                                ' Alternates reuse the parent shortcut's written form and index,
                                ' so they point to the same list rules as the main spoken form.
                                strGrammarXML.AppendLine("<item>" & System.Security.SecurityElement.Escape(objShortcutAlternate.name) & "</item>")
                            Else
                                strGrammarXML.AppendLine(GetInsertTextGrammarRule(objShortcutAlternate.name, objShortcut.WrittenFormITG, shtOrderIndex))
                            End If
                        Next
                    End If
                Next

                ' Dynamic commands are added as plain escaped items without checking them against
                ' the active-application list.
                For Each strDynamicCommand In m_lstDynamicCommandList
                    strGrammarXML.AppendLine("<item>" & System.Security.SecurityElement.Escape(strDynamicCommand) & "</item>")
                Next

                strGrammarXML.AppendLine("</one-of>")
                strGrammarXML.AppendLine("</rule>")

                'build "Write Text" portion of grammar
                shtOrderIndex = 0
                ' Emits the list rules for every voice-enabled insert-text shortcut, whether or
                ' not it is active, so each ruleref written above has a rule with a matching ID.
                For Each objShortcut As clsShortcutsAndFolders.clsShortcut In ShortcutsGet()
                    shtOrderIndex = shtOrderIndex + 1
                    If CBool(objShortcut.IsVoiceEnabled) Then
                        '***UpdatedForVoiceInsertion Scope values
                        If objShortcut.ContainsInsertTextGrammar Then
                            strGrammarXML.AppendLine(GetInsertTextGrammarRuleScope(objShortcut.WrittenFormITG, shtOrderIndex))
                        End If
                    End If
                Next

                strGrammarXML.AppendLine("</grammar>")

                Dim bytGrammar() As Byte = Encoding.UTF8.GetBytes(strGrammarXML.ToString)

                'Pass the grammar as binary array in request stream
                Dim Stream As Stream = request.GetRequestStream()
                Try
                    ' The request stream is closed in Finally even if the write fails, and the
                    ' body is sent only once that stream is closed.
                    Stream.Write(bytGrammar, 0, bytGrammar.Length)
                Finally
                    Stream.Close()
                End Try


                m_clsMXLogging.UpdateActivityLog(920614, "Executing POST for matching service grammar to nVoq", MXLOGGING.clsLogging.LogLevel.Trace)
                webResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(920615, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(webResponse.StatusCode), MXLOGGING.clsLogging.LogLevel.Trace)


                'make sure the call was successful and get the grammar URL
                If webResponse.StatusCode = HttpStatusCode.Created Then
                    ' Only a 201 Created reply counts as success, and its Location header becomes
                    ' the grammar URL.
                    m_strGrammarURLLocation = webResponse.Headers.Get("location")
                    Stream = Nothing
                    bytGrammar = Nothing
                    strGrammarXML = Nothing
                    webResponse.Close()
                    webResponse = Nothing
                Else
                    ' Any other completed status clears the stored URL, so a grammar URL from an
                    ' earlier call is not kept after a failed post.
                    m_strGrammarURLLocation = ""
                    webResponse.Close()
                    webResponse = Nothing
                    m_clsMXLogging.UpdateActivityLog(920616, "Exit", MXLOGGING.clsLogging.LogLevel.Trace)
                    Return False
                End If
                m_clsMXLogging.UpdateActivityLog(920617, "Grammar URL: " & m_strGrammarURLLocation, MXLOGGING.clsLogging.LogLevel.Detail)
                m_clsMXLogging.UpdateActivityLog(920618, "Exit", MXLOGGING.clsLogging.LogLevel.Trace)
                Return True
            Catch excWeb As System.Net.WebException
                If excWeb.Response IsNot Nothing Then excWeb.Response.Close()
                If IsAccountIssue(excWeb) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                End If

                If shtConnectionRetryAttempts = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(920619, "Network connection issues. All retries failed. " & excWeb.Message.ToString, MXLOGGING.clsLogging.LogLevel.Errors, excWeb)
                    ' The True argument marks that network retries ran out, while the general
                    ' handler below passes False.
                    RaiseEvent ShortcutMatchingOnError(True, excWeb)
                    m_clsMXLogging.UpdateActivityLog(920620, "Exit", MXLOGGING.clsLogging.LogLevel.Trace)
                    Return False
                Else
                    shtConnectionRetryAttempts = CByte(shtConnectionRetryAttempts + 1)
                    System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(920621, "Network connection issue. Starting retry attempt " & shtConnectionRetryAttempts & " of " & m_bytInternetConnectionRetryAttempts, MXLOGGING.clsLogging.LogLevel.Trace)
                End If
            Catch excError As Exception
                m_clsMXLogging.UpdateActivityLog(920622, "Error occurred while saving shortcut grammar. " & excError.Message.ToString, MXLOGGING.clsLogging.LogLevel.Errors, excError)
                RaiseEvent ShortcutMatchingOnError(False, excError)
                m_clsMXLogging.UpdateActivityLog(920623, "Exit", MXLOGGING.clsLogging.LogLevel.Trace)
                Return False
            Finally
                If webResponse IsNot Nothing Then webResponse.Close()
                webResponse = Nothing
                request = Nothing
            End Try
        End While

        Return False
    End Function

    ''' <summary>
    ''' Returns the text between the first occurrence of v_strComponent and the next "&lt;/", found
    ''' by plain string search rather than XML parsing, or String.Empty when the tag is absent.
    ''' </summary>
    Private Function GetXMLComponent(ByVal v_strWrittenForm As String, ByVal v_strComponent As String) As String
        Dim strResult As String = String.Empty
        Dim intStartPos As Integer
        Dim intEndPos As Integer
        If v_strWrittenForm.Contains(v_strComponent) Then
            intStartPos = v_strWrittenForm.IndexOf(v_strComponent)
            intEndPos = v_strWrittenForm.IndexOf("</", intStartPos)
            ' Example: "<A>x</A>" with "<A>" gives start 0 and end 4, so Substring(3, 1)
            ' returns "x". The text stops at the first "</" after the tag, so nested elements
            ' are cut short. A missing "</" leaves the result empty.
            If intEndPos >= 0 Then strResult = v_strWrittenForm.Substring(intStartPos + v_strComponent.Length, intEndPos - intStartPos - v_strComponent.Length)
        End If

        Return strResult
    End Function

    ''' <summary>
    ''' Turns the COMMAND= lines inside the written form's CommandDefinition section into one SRGS
    ''' item: the spoken form, followed by a repeated ruleref for each {range} token. Returns an
    ''' empty string when there is no section or no such token.
    ''' </summary>
    Private Function GetInsertTextGrammarRule(ByVal v_strSpokenForm As String, ByVal v_strWrittenForm As String, ByVal v_intShortcutIndex As Integer) As String
        Dim strbldItemXML As New StringBuilder
        Dim strCommandDefinitionSection As String = GetXMLComponent(v_strWrittenForm, "<CommandDefinition>")
        If strCommandDefinitionSection = String.Empty Then
            Return ""
        End If

        Try
            ' Normalizes CRLF and lone CR to LF so that each line of the section is handled once,
            ' whatever the line endings.
            Dim strCommandLines() As String = Split(strCommandDefinitionSection.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf), vbLf)
            For Each strCommandLine In strCommandLines
                strCommandLine = strCommandLine.Trim
                If strCommandLine.Trim.StartsWith("COMMAND=") Then
                    ' Only the text between the first and second "=" is used; anything after a
                    ' further "=" is dropped.
                    Dim strarrCommandLine() As String = Split(strCommandLine.Trim, "=")
                    Dim strarrTokens() As String = Split(strarrCommandLine(1), "}")
                    For Each strToken In strarrTokens
                        If strToken.Contains("{") Then
                            Dim strarrToken() As String = Split(strToken, "{")
                            ' Example: "COMMAND=DIGIT{1,3}" splits on "}" into "DIGIT{1,3" and an
                            ' empty token, and the first splits on "{" into "DIGIT" and "1,3".
                            ' Tokens with more than one "{" are ignored.
                            If strarrToken.Count = 2 Then
                                Dim strarrRange() As String = Split(strarrToken(1), ",")
                                Dim strRangeBegin As String = String.Empty
                                Dim strRangeEnd As String = String.Empty
                                ' With the range "1,3", the begin is 1 and the end is 3; a single
                                ' value such as "2" is used for both ends, giving repeat="2-2".
                                If strarrRange.Count = 2 Then
                                    strRangeBegin = strarrRange(0).Trim
                                    strRangeEnd = strarrRange(1).Trim
                                Else
                                    strRangeBegin = strarrRange(0).Trim
                                    strRangeEnd = strarrRange(0).Trim
                                End If

                                ' The outer item and the spoken-form item are written only before
                                ' the first range token, so a command with several tokens keeps
                                ' them all in one item.
                                If strbldItemXML.ToString = String.Empty Then
                                    strbldItemXML.AppendLine("<item>")
                                    strbldItemXML.AppendLine("<item>" & System.Security.SecurityElement.Escape(v_strSpokenForm) & "<tag>itg=""" & System.Security.SecurityElement.Escape(v_strSpokenForm) & " ""</tag></item>")
                                End If

                                ' The ID of the referenced rule is the upper-cased token name
                                ' followed by the shortcut index, for example #DIGIT5. This must
                                ' match the rule ID built by GetInsertTextGrammarRuleScope for the
                                ' same shortcut, and each list's out value is appended to itg.
                                strbldItemXML.AppendLine("<item repeat=" & Chr(34) & strRangeBegin & "-" & strRangeEnd & Chr(34) & "><ruleref uri=" & Chr(34) & "#" & strarrToken(0).Trim.ToUpper & CStr(v_intShortcutIndex) & Chr(34) & " /><tag>itg += " & strarrToken(0).Trim.ToUpper & CStr(v_intShortcutIndex) & ".out</tag></item>")
                            End If
                        End If
                    Next
                End If
            Next

            ' The outer item is closed only when it was opened, so a section with no range tokens
            ' returns an empty string.
            If strbldItemXML.ToString <> String.Empty Then
                strbldItemXML.AppendLine("</item>")
            End If
        Catch excError As Exception
            m_clsMXLogging.UpdateActivityLog(921609, "Error encountered while generating insert text grammar rule: " & v_strSpokenForm, MXLOGGING.clsLogging.LogLevel.Errors, excError)
        End Try

        Return strbldItemXML.ToString
    End Function

    ''' <summary>
    ''' Builds one list rule for each "NAME=word|word~output" line in the CommandParts section and
    ''' gives it the ID NAME plus the shortcut index, matching the rulerefs from
    ''' GetInsertTextGrammarRule. Example: "DIGIT=one~1|two~2|three" with index 5 gives rule DIGIT5
    ''' mapping one to 1, two to 2 and three to three.
    ''' </summary>
    Private Function GetInsertTextGrammarRuleScope(ByVal v_strWrittenForm As String, ByVal v_intShortcutIndex As Integer) As String
        Dim strbldItemXML As New StringBuilder
        Dim strCommandPartsSection As String = GetXMLComponent(v_strWrittenForm, "<CommandParts>")
        If strCommandPartsSection = String.Empty Then
            Return ""
        End If

        Try
            Dim strCommandLines() As String = Split(strCommandPartsSection.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf), vbLf)

            For Each strCommandPartLine In strCommandLines
                strCommandPartLine = strCommandPartLine.TrimStart
                ' Blank lines and lines starting with ' or ; are treated as comments and skipped.
                If Not strCommandPartLine.Trim.StartsWith("'") AndAlso Not strCommandPartLine.Trim.StartsWith(";") AndAlso strCommandPartLine <> String.Empty Then
                    ' A line with no "=" has fewer than two parts and is skipped, as is a line
                    ' with an empty name before the "=".
                    Dim strarrCommandLine() As String = Split(strCommandPartLine, "=")
                    If strarrCommandLine.Count > 1 Then
                        If strarrCommandLine(0).Trim <> String.Empty Then
                            Dim dctWords As New Dictionary(Of String, String)
                            ' A word repeated on one line keeps the output of its last entry.
                            Dim strarrWords() As String = Split(strarrCommandLine(1), "|")
                            For Each strWord As String In strarrWords
                                If strWord <> String.Empty Then
                                    Dim strarrWord() As String = Split(strWord, "~")
                                    If strarrWord(0).Trim <> String.Empty Then
                                        ' With a "~" the spoken word, trimmed, maps to the text
                                        ' after it, which is kept untrimmed; without one the word
                                        ' maps to itself. Text after a second "~" is dropped.
                                        If strarrWord.Count > 1 Then
                                            dctWords(strarrWord(0).Trim) = strarrWord(1)
                                        Else
                                            dctWords(strarrWord(0).Trim) = strarrWord(0).Trim

                                        End If
                                    End If
                                End If
                            Next

                            ' A line whose word list is empty yields no rule, so any ruleref to
                            ' that name has nothing to point to.
                            If dctWords.Count > 0 Then
                                strbldItemXML.AppendLine(GetInsertTextGrammarWordList(strarrCommandLine(0).Trim.ToUpper & CStr(v_intShortcutIndex), dctWords))
                            End If
                        End If
                    End If
                End If
            Next
        Catch excError As Exception
            m_clsMXLogging.UpdateActivityLog(921607, "Error encountered while generating insert text grammar rule scope: " & v_strWrittenForm, MXLOGGING.clsLogging.LogLevel.Errors, excError)
        End Try

        Return strbldItemXML.ToString
    End Function

    ''' <summary>
    ''' Writes a public one-of rule named v_strListName with one item for each dictionary entry: the
    ''' escaped word as the spoken text and a tag setting out to the escaped output.
    ''' </summary>
    Private Function GetInsertTextGrammarWordList(ByVal v_strListName As String, ByVal v_dctWords As Dictionary(Of String, String))
        Dim strbldListXML As New StringBuilder
        Try
            strbldListXML.AppendLine("<rule scope=" & Chr(34) & "public" & Chr(34) & " id=" & Chr(34) & v_strListName & Chr(34) & ">")
            strbldListXML.AppendLine("<one-of>")
            ' Keys and Values enumerate a dictionary in the same order, so the nth key and the nth
            ' value always belong to the same entry.
            For n = 0 To v_dctWords.Count - 1
                strbldListXML.AppendLine("<item>")

                strbldListXML.AppendLine(System.Security.SecurityElement.Escape(v_dctWords.Keys.ElementAtOrDefault(n)))

                strbldListXML.AppendLine("<tag>out=" & Chr(34) & System.Security.SecurityElement.Escape(v_dctWords.Values.ElementAtOrDefault(n)) & Chr(34) & "</tag>")
                strbldListXML.AppendLine("</item>")
            Next

            strbldListXML.AppendLine("</one-of>")
            strbldListXML.AppendLine("</rule>")
        Catch excError As Exception
            m_clsMXLogging.UpdateActivityLog(921605, "Error encountered while generating insert text grammar rule word list", MXLOGGING.clsLogging.LogLevel.Errors, excError)
        End Try

        Return strbldListXML.ToString
    End Function

    ''' <summary>
    ''' Stores the select-and-say text only while a grammar update is awaited, then calls
    ''' ShortcutSetGrammarWait(False); text that arrives at any other time is discarded.
    ''' </summary>
    Public Sub ShortcutUpdateText(ByVal v_strSelectAndSayTextForGrammar As String)
        If m_blnWaitForGrammarUpdate Then
            m_strSelectAndSayTextForGrammar = v_strSelectAndSayTextForGrammar
            m_clsMXLogging.UpdateActivityLog(921209, "Select and Say Text Updated", MXLOGGING.clsLogging.LogLevel.Trace)
            ShortcutSetGrammarWait(False)
        End If
    End Sub

End Class
