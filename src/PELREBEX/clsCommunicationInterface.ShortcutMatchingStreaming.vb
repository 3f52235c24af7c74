' Runs one shortcut matching pass on two worker threads and posts shortcut usage records to the
' server. The pass first stores the pass settings, then starts a grammar thread and an audio
' thread. The grammar thread uploads an option-box grammar when m_colOptionBoxCommands has entries
' and a select-and-say grammar when it is empty, then sets m_blnShortcutGrammarStreamingCompleted.
' The audio thread streams chunks until recording ends, waits for that flag, and then issues the
' matching request with the external ID captured at the start. Grammar and usage requests share
' the retry settings and m_blnAccountIssueDetected, which stops further requests after an
' authorization or TLS failure.
Option Explicit On

Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports Microsoft.ClearScript
Imports Microsoft.ClearScript.JavaScript
Imports Microsoft.ClearScript.V8
Imports Newtonsoft.Json
Imports WebSocket4Net
Imports MXLOGGING
Imports Cookie = System.Net.Cookie

Partial Public Class clsCommunicationInterface

#Region "Private Storage Variables"

#End Region

#Region "Grammar Generation"

    ''' <summary>
    ''' Stores the wait flag in m_blnWaitForGrammarUpdate for other members of the class to read;
    ''' ShortcutProcessAudioMatchingStreaming sets it to True at the start of every pass.
    ''' </summary>
    Public Sub ShortcutSetGrammarWait(v_blnWait As Boolean)
        m_blnWaitForGrammarUpdate = v_blnWait
        m_clsMXLogging.UpdateActivityLog(921210, "Grammar Wait Set to " & v_blnWait, EventLogEntryType.Information, clsLogging.LOG_LEVEL_4)
    End Sub

    'Set items if combobox grammar change is needed
    Public Function SetOptionBoxGrammarItems(ByVal v_colComboBoxCommands As List(Of ComboBoxCommand)) As Boolean
        ' Keeps a reference to the caller's list rather than a copy, so later changes the caller
        ' makes to the list are seen by the next pass. A non-empty list makes the next pass upload
        ' the option-box grammar instead of the select-and-say grammar.
        m_colOptionBoxCommands = v_colComboBoxCommands
        Return True
    End Function

    'Clear items as combobox is being used as per submodule language or global is chosen to any other language
    Public Function ClearOptionBoxGrammarItems() As Boolean
        ' Uses an empty list rather than Nothing so that the Count test in
        ' ShortcutProcessAudioMatchingStreaming still works and selects the select-and-say
        ' grammar.
        m_colOptionBoxCommands = New List(Of ComboBoxCommand)
        Return True
    End Function

    ''' <summary>
    ''' Starts a matching pass and returns True as soon as both threads are running. The match
    ''' result or any error arrives later from the worker threads, not through this return value. A
    ''' False return means a thread could not be started, and ShortcutMatchingOnError has been
    ''' raised.
    ''' </summary>
    Public Function ShortcutProcessAudioMatchingStreaming(v_strExternalID As String, Optional v_blnForceGrammarRefresh As Boolean = False, Optional v_strSelectAndSayTextForGrammar As String = "") As Boolean
        Try
            m_clsMXLogging.UpdateActivityLog(920982, "Enter", EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)

            ' All pass settings are stored in fields before either thread starts, because the
            ' threads read them from those fields rather than receiving them as arguments.
            m_blnForceGrammarRefresh = v_blnForceGrammarRefresh
            m_strSelectAndSayTextForGrammar = v_strSelectAndSayTextForGrammar
            ShortcutSetGrammarWait(True)
            ' Resets the completion flag before the threads start. Without this, the audio thread
            ' could see a flag left True by the previous pass and send the matching request before
            ' this pass's grammar is uploaded.
            m_blnShortcutGrammarStreamingCompleted = False
            m_strShortcutExternalID = v_strExternalID

            Dim objShortcutAudioStreamingThread As Thread
            Dim objShortcutGrammarStreamingThread As Thread

            'check if there is an omnibar with options, start grammar streaming thread
            'and send data to thread
            If m_colOptionBoxCommands.Count > 0 Then
                ' When option-box commands are present, only those spoken forms are uploaded as
                ' the grammar, so nothing outside the option box can match.
                objShortcutGrammarStreamingThread = New Thread(AddressOf ProcessOptionBoxGrammarStreamingThreaded)
                objShortcutGrammarStreamingThread.Start()
            Else
                ' When no option-box commands are stored, the select-and-say grammar is generated,
                ' using the fields set above.
                objShortcutGrammarStreamingThread = New Thread(AddressOf ProcessShortcutGrammarStreamingThreaded)
                objShortcutGrammarStreamingThread.Start()
            End If

            'prepare audio streaming thread
            objShortcutAudioStreamingThread = New Thread(AddressOf ProcessShortcutAudioStreamingThreaded)
            ' The audio thread runs at the same time as the grammar upload and only waits for it
            ' after recording has finished.
            objShortcutAudioStreamingThread.Start()

            m_clsMXLogging.UpdateActivityLog(920983, "Exit", EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)

            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920984, "Error occurred while starting process shortcut audio matching streaming. " & ex.Message.ToString, EventLogEntryType.Error, ex, clsLogging.LOG_LEVEL_4)
            ' The first argument is False for errors that are not network failures. In this file
            ' it is True only when every network retry has failed.
            RaiseEvent ShortcutMatchingOnError(False, ex)
            m_clsMXLogging.UpdateActivityLog(920985, "Exit", EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs on the grammar thread. GenerateOptionBoxGrammarForMatchingService returns False instead
    ''' of throwing on its handled failures, so the completion flag is still set and the audio
    ''' thread goes ahead with an empty grammar URL.
    ''' </summary>
    Private Function ProcessOptionBoxGrammarStreamingThreaded() As Boolean
        Try
            m_clsMXLogging.UpdateActivityLog(921610, "Enter", EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)

            'if there are items in omnibar, the grammar should switch to optionbox grammar,
            'all lexicon entries including numbers, letters and default commands should not pass to the top level
            m_clsMXLogging.UpdateActivityLog(921611, "Using OptionBox Grammar", EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)

            GenerateOptionBoxGrammarForMatchingService(m_colOptionBoxCommands)
            m_blnShortcutGrammarStreamingCompleted = True

            m_clsMXLogging.UpdateActivityLog(921612, "Exit", EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)

            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(921613, "Error occurred while starting process shortcut matching grammar streaming thread. " & ex.Message.ToString, EventLogEntryType.Error, ex, clsLogging.LOG_LEVEL_4)
            RaiseEvent ShortcutMatchingOnError(False, ex)
            m_clsMXLogging.UpdateActivityLog(921614, "Exit", EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' POSTs an SRGS XML grammar with one alternative for each command's spoken form and keeps the
    ''' URL returned in the Location header. It returns True only after a 201 Created response.
    ''' Network failures are retried, while account failures and other errors end the method at
    ''' once.
    ''' </summary>
    Private Function GenerateOptionBoxGrammarForMatchingService(v_colComboBoxCommands As List(Of ComboBoxCommand)) As Boolean
        Dim objWebRequest As HttpWebRequest
        Dim objWebResponse As HttpWebResponse = Nothing
        Dim bytRequestDataBuffer() As Byte
        Dim objPostStream As Stream
        Dim bytRetryCounter As Byte

        m_clsMXLogging.UpdateActivityLog(921615, "Enter", EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)

        ' The grammar URL is cleared first, so any failure below leaves it empty rather than
        ' the previous utterance's. Skips the network call entirely once an account problem has
        ' been recorded.
        m_strGrammarURLLocation = ""
        ' Once any earlier request has recorded an account problem, no further grammar upload is
        ' tried during the life of this instance.
        If m_blnAccountIssueDetected Then
            Return False
        End If

        bytRetryCounter = 0

        ' Allows the first attempt plus m_bytInternetConnectionRetryAttempts retries. With a
        ' setting of 3, the counter runs 0, 1, 2, 3, which gives four attempts, and the fourth
        ' failure returns from inside the catch block.
        Do Until bytRetryCounter > m_bytInternetConnectionRetryAttempts
            Try
                ' A new request object is created on each attempt, because an HttpWebRequest that
                ' has already been sent cannot be sent again.
                objWebRequest = CType(HttpWebRequest.Create(m_strServerURL & "/scgrammar/" & "NUANCE"), System.Net.HttpWebRequest)

                objWebRequest.Method = "POST"
                'Encode the username and password and add them to the HTTP header

                If m_strBearerToken <> "" Then
                    objWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    objWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If

                objWebRequest.ContentType = "text/xml"


                ' Converts the timeout setting from seconds to the milliseconds that
                ' HttpWebRequest.Timeout expects.
                objWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND

                Dim stbGrammar As New Text.StringBuilder

                'Build grammar transmission data
                m_clsMXLogging.UpdateActivityLog(921616, "Building optionbox grammar xml document for matching service.", EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)
                stbGrammar.AppendLine("<?xml version=""1.0"" encoding=""UTF-8""?>")
                stbGrammar.AppendLine("<!DOCTYPE grammar PUBLIC ""-//W3C//DTD GRAMMAR 1.0//EN"" ""http://www.w3.org/TR/2002/CR-speech-grammar-20020626/grammar.dtd"">")
                ' The grammar language comes from the recognizerLocale setting and defaults to
                ' en-us. The public ROOT rule refers to ROOTRULE, and the tag passes the matched
                ' item's meaning through as RESULT.
                stbGrammar.AppendLine("<grammar xml:lang=""" & GetSetting("recognizerLocale", "en-us") & """ version=""1.0"" root=""ROOT"" xmlns=""http://www.w3.org/2001/06/grammar"" tag-format=""swi-semantics/1.0"">")
                stbGrammar.AppendLine("<rule id=""ROOT"" scope=""public"">")
                stbGrammar.AppendLine("<item>")
                stbGrammar.AppendLine("<ruleref uri=""#ROOTRULE""/>")
                stbGrammar.AppendLine("<tag>SWI_meaning=ROOTRULE.V; RESULT=SWI_meaning</tag>")
                stbGrammar.AppendLine("</item>")
                stbGrammar.AppendLine("</rule>")
                stbGrammar.AppendLine("<rule id=""ROOTRULE"">")
                stbGrammar.AppendLine("<one-of>")
                ' An empty command list produces an empty one-of element. The grammar is built and
                ' posted in that form without any check.
                For Each objComboBoxCommand As ComboBoxCommand In v_colComboBoxCommands
                    ' SecurityElement.Escape turns &, <, >, quote and apostrophe characters in a
                    ' spoken form into XML entities, so a form such as "A & B" cannot break the
                    ' document.
                    stbGrammar.AppendLine("<item>" & SecurityElement.Escape(objComboBoxCommand.SpokenForm) & "</item>")
                Next
                stbGrammar.AppendLine("</one-of>")
                stbGrammar.AppendLine("</rule>")

                stbGrammar.AppendLine("</grammar>")

                ' The body is encoded as UTF-8 to match the encoding named in the XML declaration.
                bytRequestDataBuffer = System.Text.Encoding.UTF8.GetBytes(stbGrammar.ToString)
                objPostStream = objWebRequest.GetRequestStream()
                Try
                    objPostStream.Write(bytRequestDataBuffer, 0, bytRequestDataBuffer.Length)
                Finally
                    ' The request stream must be closed before GetResponse, which sends the
                    ' request. Closing it in the Finally block also happens when Write fails.
                    objPostStream.Close()
                End Try
                m_clsMXLogging.UpdateActivityLog(921617, "Executing POST for matching service optionbox grammar to nVoq", EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)

                objWebResponse = CType(objWebRequest.GetResponse(), System.Net.HttpWebResponse)

                m_clsMXLogging.UpdateActivityLog(921618, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objWebResponse.StatusCode), EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)

                ' Only 201 Created counts as success. The Location header names the stored
                ' grammar, and that URL is kept in m_strGrammarURLLocation for later use.
                If objWebResponse.StatusCode = System.Net.HttpStatusCode.Created Then
                    m_strGrammarURLLocation = objWebResponse.Headers.Get("location")
                    objPostStream = Nothing
                    bytRequestDataBuffer = Nothing
                    stbGrammar = Nothing
                    objWebResponse.Close()
                    objWebResponse = Nothing
                Else
                    ' GetResponse throws a WebException for error statuses, so this branch handles
                    ' other non-error codes such as 200. These are treated as failures and are not
                    ' retried.
                    m_strGrammarURLLocation = ""
                    objWebResponse.Close()
                    objWebResponse = Nothing

                    m_clsMXLogging.UpdateActivityLog(921619, "Exit", EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)
                    Return False
                End If

                m_clsMXLogging.UpdateActivityLog(921620, "Grammar URL: " & m_strGrammarURLLocation, EventLogEntryType.Information, clsLogging.LOG_LEVEL_4)

                m_clsMXLogging.UpdateActivityLog(921621, "Exit", EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)
                Return True
            Catch ex As System.Net.WebException
                ' Closing the error response releases its connection before the next attempt.
                If ex.Response IsNot Nothing Then ex.Response.Close()
                ' A 401 or a TLS channel failure counts as an account problem, not a network one,
                ' so it is not retried. Once the flag is set, every later grammar or usage request
                ' in this instance returns False at once.
                If IsAccountIssue(ex) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                Else
                    ' Once the last allowed attempt has failed, ShortcutMatchingOnError is raised
                    ' with True to mark the failure as a network failure.
                    If bytRetryCounter = m_bytInternetConnectionRetryAttempts Then
                        m_clsMXLogging.UpdateActivityLog(921622, "Network connection issues. All retries failed. " & ex.Message.ToString, EventLogEntryType.Error, ex, clsLogging.LOG_LEVEL_4)
                        RaiseEvent ShortcutMatchingOnError(True, ex)
                        m_clsMXLogging.UpdateActivityLog(921623, "Exit", EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)
                        Return False
                    End If
                    ' The counter never goes above the retry setting before this line, so the
                    ' CByte conversion cannot overflow.
                    bytRetryCounter = CByte(bytRetryCounter + 1)
                    System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(921624, "Network connection issue. Starting retry attempt " & CStr(bytRetryCounter) & " of " & CStr(m_bytInternetConnectionRetryAttempts), EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)
                End If

            Catch ex As Exception
                ' Errors that are not WebExceptions, such as a failure while building the request,
                ' end the method without a retry.
                m_clsMXLogging.UpdateActivityLog(921625, "Error occurred while saving optionbox grammar. " & ex.Message.ToString, EventLogEntryType.Error, ex, clsLogging.LOG_LEVEL_4)
                RaiseEvent ShortcutMatchingOnError(False, ex)
                m_clsMXLogging.UpdateActivityLog(921626, "Exit", EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)
                Return False
            Finally
                ' This Finally block runs on every return inside the loop, so a response that is
                ' still open is closed on every exit path.
                If objWebResponse IsNot Nothing Then objWebResponse.Close()
                objWebResponse = Nothing
                objWebRequest = Nothing
            End Try
        Loop

        Return False
    End Function

    ''' <summary>
    ''' Runs on the grammar thread when no option-box commands are stored. The completion flag is
    ''' set only after GenerateGrammarWithSelectAndSayForMatchingService returns. If that call
    ''' throws, the error event is raised and the flag stays False.
    ''' </summary>
    Private Function ProcessShortcutGrammarStreamingThreaded() As Boolean
        Try
            m_clsMXLogging.UpdateActivityLog(920986, "Enter", EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)

            m_clsMXLogging.UpdateActivityLog(920987, "Using Select And Say Grammar", EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)
            GenerateGrammarWithSelectAndSayForMatchingService()

            m_blnShortcutGrammarStreamingCompleted = True

            m_clsMXLogging.UpdateActivityLog(920989, "Exit", EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)

            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920990, "Error occurred while starting process shortcut matching grammar streaming thread. " & ex.Message.ToString, EventLogEntryType.Error, ex, clsLogging.LOG_LEVEL_4)
            RaiseEvent ShortcutMatchingOnError(False, ex)
            m_clsMXLogging.UpdateActivityLog(920991, "Exit", EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs on the audio thread. It gets a streaming audio location, uploads chunks until recording
    ''' stops, waits for the grammar thread, and then sends the matching request. If no location is
    ''' returned, the method returns True without sending a matching request and without raising an
    ''' error event.
    ''' </summary>
    Private Function ProcessShortcutAudioStreamingThreaded() As Boolean
        Try
            Dim strURLLocation As String
            m_clsMXLogging.UpdateActivityLog(920992, "Enter", EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)

            strURLLocation = GetShortcutStreamingAudioLocation(False)

            'make sure audio location is properly set
            If strURLLocation <> "" Then

                ' Resets the stored audio length before the first chunk so that this pass starts
                ' from zero and does not continue from the previous recording.
                m_intLastShortcutAudioLength = 0

                'stay while recording
                Do While StreamingShortcutChunkAudio(strURLLocation)
                    Thread.Sleep(200)
                Loop

                ' The audio URL is stored only after the last chunk has been sent, so the matching
                ' request refers to the complete recording.
                m_strMatchingServiceAudioURL = strURLLocation

                ' Polls every 50 ms until the grammar thread reports completion. This is the only
                ' point where the two threads are synchronized.
                Do Until m_blnShortcutGrammarStreamingCompleted
                    Thread.Sleep(50)
                Loop

                ' Uses the external ID captured at the start of the pass, not a value read again
                ' at this point.
                PerformMatchingRequest(m_strShortcutExternalID)
            End If

            m_clsMXLogging.UpdateActivityLog(920993, "Exit", EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)

            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920994, "Error occurred while starting process shortcut matching audio chunking streaming thread. " & ex.Message.ToString, EventLogEntryType.Error, ex, clsLogging.LOG_LEVEL_4)
            RaiseEvent ShortcutMatchingOnError(False, ex)
            m_clsMXLogging.UpdateActivityLog(920995, "Exit", EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Produces a 22-character identifier in the URL-safe Base64 alphabet. The 16 bytes of a GUID
    ''' give 24 Base64 characters ending in "==", the padding is removed, and + and / are replaced
    ''' with - and _. Returns an empty string if any step throws.
    ''' </summary>
    Public Function GenerateBase64UUID() As String
        Try
            ' Generate a new UUID
            Dim uuid As Guid = Guid.NewGuid()

            ' Convert the UUID to a byte array
            Dim uuidBytes() As Byte = uuid.ToByteArray()

            ' Convert the byte array to a Base64-encoded string
            Dim base64UUID As String = Convert.ToBase64String(uuidBytes)

            ' Reset the UUID
            uuid = Nothing

            ' Remove '=' padding characters and replace unsafe characters
            base64UUID = base64UUID.Replace("=", "").Replace("+", "-").Replace("/", "_")

            ' Return the Base64-encoded UUID
            Return base64UUID
        Catch ex As Exception
            Return ""
        End Try
    End Function

#End Region

#Region "Shortcuts Usage Posting"
    ''' <summary>
    ''' Starts the usage POST on its own thread and returns True once that thread has started. The
    ''' result of the POST is only logged and is never passed back to the caller.
    ''' </summary>
    Public Function PostShortcutUsage(
                                v_bytShortcutRecognitionType As ShortcutRecognitionType,
                                v_strUUID As String,
                                v_strTopQuickNoteID As String,
                                v_strQuickNoteID As String,
                                v_strSpokenForm As String,
                                Optional v_strClientRecognitionAudioURL As String = "",
                                Optional v_strClientRecognitionGrammarURL As String = "",
                                Optional v_shtKeywordAudioLength As Short = 0
                                ) As Boolean

        m_clsMXLogging.UpdateActivityLog(921262, "Enter", EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)

        Try
            ' The lambda captures the parameter values, so the thread posts exactly what this call
            ' received even if the caller goes on to other work.
            Dim shortcutUsageThread As New Thread(Sub() PostShortcutUsageThreaded(v_bytShortcutRecognitionType, v_strUUID, v_strTopQuickNoteID, v_strQuickNoteID, v_strSpokenForm, v_strClientRecognitionAudioURL, v_strClientRecognitionGrammarURL, v_shtKeywordAudioLength))
            shortcutUsageThread.Start()
            m_clsMXLogging.UpdateActivityLog(921263, "Exit", EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)
            Return True
        Catch ex As Exception
            'Return an error code
            m_clsMXLogging.UpdateActivityLog(921264, "Error occurred while starting post shortcut usage thread. " & ex.Message.ToString, EventLogEntryType.Error, ex, clsLogging.LOG_LEVEL_4)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' POSTs a JSON array holding one usage record. The record's dictationId prefix and its
    ''' client-side fields depend on the recognition type. Network failures are retried with the
    ''' same counter rules as the grammar upload, and the account-problem flag blocks the request
    ''' completely.
    ''' </summary>
    Private Function PostShortcutUsageThreaded(v_bytShortcutRecognitionType As ShortcutRecognitionType,
                                v_strUUID As String,
                                v_strTopQuickNoteID As String,
                                v_strQuickNoteID As String,
                                v_strSpokenForm As String,
                                Optional v_strClientRecognitionAudioURL As String = "",
                                Optional v_strClientRecognitionGrammarURL As String = "",
                                Optional v_shtKeywordAudioLength As Short = 0
                                ) As Boolean
        Dim objWebRequest As HttpWebRequest
        Dim objWebResponse As HttpWebResponse = Nothing
        Dim bytRequestDataBuffer() As Byte
        Dim objPostStream As Stream
        Dim bytRetryCounter As Byte
        Dim blnSuccess As Boolean
        Dim strExternalId As String = String.Empty
        'Set HTTP Post parameters

        m_clsMXLogging.UpdateActivityLog(920304, "Enter", EventLogEntryType.Information, clsLogging.LOG_LEVEL_4)

        ' Skips the request once an earlier grammar or usage call has recorded an account problem.
        If m_blnAccountIssueDetected Then
            Return False
        End If

        bytRetryCounter = 0
        blnSuccess = False

        ' Allows the same number of attempts as the grammar upload, which is one plus the retry
        ' setting.
        Do Until bytRetryCounter > m_bytInternetConnectionRetryAttempts
            Try
                objWebRequest = CType(HttpWebRequest.Create(m_strServerURL & "/SCVmcServices/rest/shortcuts/usage"), System.Net.HttpWebRequest)

                objWebRequest.Method = "POST"
                'Encode the username and password and add them to the HTTP header
                If m_strBearerToken <> "" Then
                    objWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    objWebRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                objWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                objWebRequest.ContentType = "application/json"
                objWebRequest.Accept = "application/json"

                ' Properties left as Nothing are left out of the JSON instead of being sent as
                ' null.
                Dim objShortcutUsageSetttings = New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore}
                Dim objShortcutUsage = New clsShortcutUsageJSON
                Dim lstShortcutUsage = New List(Of clsShortcutUsageJSON)

                'Build shortcut usage data

                'get external id
                RaiseEvent GetExternalID(strExternalId)

                ' Set recognition values based on type of recognition
                Dim strClientRecognitionId As String = ""
                ' Each field defaults to an empty string or zero and is filled only by the
                ' recognition types that use it. The external ID and any generated identifier are
                ' taken again on every attempt, so a retry can post a different dictationId.
                Dim strClientSideAudioURL As String = ""
                Dim strClientSideGrammarURL As String = ""
                Dim intClientSideAudioLength As Integer = 0
                Dim strMetadata As String = ""

                ' CLIENT and HANDS_FREE send the client-side audio and grammar URLs, but only
                ' HANDS_FREE sends an audio length and a time_started value. SERVER reuses the
                ' caller's UUID as is. VOICELESS sends only a newly generated identifier.
                Select Case v_bytShortcutRecognitionType
                    Case clsCommunicationInterface.ShortcutRecognitionType.CLIENT
                        strClientRecognitionId = "clientsidereco-" + GenerateBase64UUID()
                        strClientSideAudioURL = v_strClientRecognitionAudioURL
                        strClientSideGrammarURL = v_strClientRecognitionGrammarURL
                        intClientSideAudioLength = 0
                    Case clsCommunicationInterface.ShortcutRecognitionType.SERVER
                        strClientRecognitionId = v_strUUID
                    Case clsCommunicationInterface.ShortcutRecognitionType.VOICELESS
                        strClientRecognitionId = "voiceless-" + GenerateBase64UUID()
                    Case clsCommunicationInterface.ShortcutRecognitionType.HANDS_FREE
                        strClientRecognitionId = "clientsidekeyw-" + GenerateBase64UUID()
                        strClientSideAudioURL = v_strClientRecognitionAudioURL
                        strClientSideGrammarURL = v_strClientRecognitionGrammarURL
                        intClientSideAudioLength = v_shtKeywordAudioLength
                        ' Appends the current UTC time, counted in milliseconds since 1970-01-01,
                        ' directly after "time_started" with no separator.
                        strMetadata = "time_started" & CLng((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalMilliseconds).ToString()
                End Select

                objShortcutUsage.dictationId = strClientRecognitionId

                objShortcutUsage.username = m_strUserID
                ' A null or empty ID is sent as 0. A value that is not numeric makes
                ' Convert.ToInt32 throw, which the general handler catches, so the method returns
                ' False without a retry.
                If String.IsNullOrEmpty(v_strTopQuickNoteID) Then
                    objShortcutUsage.topshortcutId = 0
                Else
                    objShortcutUsage.topshortcutId = Convert.ToInt32(v_strTopQuickNoteID)
                End If

                If String.IsNullOrEmpty(v_strQuickNoteID) Then
                    objShortcutUsage.shortcutId = 0
                Else
                    objShortcutUsage.shortcutId = Convert.ToInt32(v_strQuickNoteID)
                End If
                objShortcutUsage.spokenForm = v_strSpokenForm
                objShortcutUsage.clientSideAudioUrl = strClientSideAudioURL
                objShortcutUsage.clientSideGrammarUrl = strClientSideGrammarURL
                objShortcutUsage.clientSideAudioLength = intClientSideAudioLength
                objShortcutUsage.externalId = strExternalId
                objShortcutUsage.metaData = strMetadata

                lstShortcutUsage.Add(objShortcutUsage)

                ' The record is wrapped in a list so that the body is a JSON array, for example
                ' [{...}], rather than a single object.
                Dim strJSON As String = JsonConvert.SerializeObject(lstShortcutUsage, objShortcutUsageSetttings)

                bytRequestDataBuffer = System.Text.Encoding.UTF8.GetBytes(strJSON)

                objPostStream = objWebRequest.GetRequestStream()
                Try
                    objPostStream.Write(bytRequestDataBuffer, 0, bytRequestDataBuffer.Length)
                Finally
                    objPostStream.Close()
                End Try
                m_clsMXLogging.UpdateActivityLog(921252, "Executing POST for shortcut usage to nVoq", EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)

                objWebResponse = CType(objWebRequest.GetResponse(), System.Net.HttpWebResponse)

                m_clsMXLogging.UpdateActivityLog(921253, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objWebResponse.StatusCode), EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)

                ' Only a 200 response body is read. Any other non-error status returns False
                ' without a retry.
                If objWebResponse.StatusCode = System.Net.HttpStatusCode.OK Then
                    Dim objStreamReader As StreamReader
                    objStreamReader = New StreamReader(objWebResponse.GetResponseStream, System.Text.Encoding.UTF8)
                    Dim strResponse As String = objStreamReader.ReadToEnd()
                    objStreamReader.Close()
                    objStreamReader = Nothing

                    Dim strError As String

                    ' The status is the text before the first colon. For a body such as
                    ' {"success": ["ok"]}, the status is {"success", which contains "success", and
                    ' the next line takes ["ok"] from the first "[" to the first "]". A body with
                    ' no colon makes Substring throw, and the general handler then returns False.
                    Dim v_strStatus = strResponse.Substring(0, strResponse.IndexOf(":"))

                    If v_strStatus.Contains("success") Then
                        strError = strResponse.Substring(strResponse.IndexOf("["), strResponse.IndexOf("]") - strResponse.IndexOf("[") + 1)

                    Else
                        ' When the status does not contain "success", the logged text runs from
                        ' the word "errors" to the first "]".
                        strError = strResponse.Substring(strResponse.IndexOf("errors"), strResponse.IndexOf("]") - strResponse.IndexOf("errors") + 1)
                    End If

                    m_clsMXLogging.UpdateActivityLog(921254, "Shortcut usage status:=" & v_strStatus & ":" & strError, EventLogEntryType.Information, clsLogging.LOG_LEVEL_4)

                Else
                    blnSuccess = False
                    objWebResponse.Close()
                    objWebResponse = Nothing

                    m_clsMXLogging.UpdateActivityLog(921255, "Exit", EventLogEntryType.Information, clsLogging.LOG_LEVEL_4)
                    Return False
                End If

                m_clsMXLogging.UpdateActivityLog(921256, "Exit", EventLogEntryType.Information, clsLogging.LOG_LEVEL_4)

                objWebResponse.Close()
                objWebResponse = Nothing
                Return blnSuccess
            Catch ex As System.Net.WebException
                If ex.Response IsNot Nothing Then ex.Response.Close()
                ' Follows the same account-problem rule as the grammar upload, so one failure here
                ' also blocks later grammar uploads.
                If IsAccountIssue(ex) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                Else
                    ' Unlike the grammar upload, this path raises no ShortcutMatchingOnError event
                    ' when all retries fail. The failure is only logged.
                    If bytRetryCounter = m_bytInternetConnectionRetryAttempts Then
                        m_clsMXLogging.UpdateActivityLog(921257, "Network connection issues. All retries failed. " & ex.Message.ToString, EventLogEntryType.Error, ex, clsLogging.LOG_LEVEL_4)
                        m_clsMXLogging.UpdateActivityLog(921258, "Exit", EventLogEntryType.Information, clsLogging.LOG_LEVEL_4)
                        Return False
                    End If
                    bytRetryCounter = CByte(bytRetryCounter + 1)
                    System.Threading.Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                    m_clsMXLogging.UpdateActivityLog(921259, "Network connection issue. Starting retry attempt " & CStr(bytRetryCounter) & " of " & CStr(m_bytInternetConnectionRetryAttempts), EventLogEntryType.Information, clsLogging.LOG_LEVEL_3)
                End If

            Catch ex As Exception
                ' Errors that are not WebExceptions, including parse failures of the response
                ' body, end the method without a retry.
                m_clsMXLogging.UpdateActivityLog(921260, "Error occurred while posting shortcut usage. " & ex.Message.ToString, EventLogEntryType.Error, ex, clsLogging.LOG_LEVEL_4)
                m_clsMXLogging.UpdateActivityLog(921261, "Exit", EventLogEntryType.Information, clsLogging.LOG_LEVEL_4)
                Return False
            Finally
                If objWebResponse IsNot Nothing Then objWebResponse.Close()
                objWebResponse = Nothing
                objWebRequest = Nothing
            End Try
        Loop

        Return True
    End Function

#End Region

End Class
