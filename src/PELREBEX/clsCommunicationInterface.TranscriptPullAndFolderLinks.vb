Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports MXLOGGING
Imports Newtonsoft.Json
Imports System.Xml
Imports System.Runtime.InteropServices
Imports RALDEREN.clsAudio
Imports System.Linq.Expressions
Imports Microsoft.ClearScript.V8

Partial Public Class clsCommunicationInterface

#Region "Class Level Variables"

#End Region

    ''' <summary>
    ''' Returns the preview text and the new stable text since the last offset. It returns Nothing
    ''' when an account problem was already detected, but a filled object when one is detected
    ''' during this call.
    ''' </summary>
    Private Function WirelessMicrophoneRealTimeDictationPullStableTranscript(v_strDictationLocation As String) As TranscribedText
        'Purpose:           To issue a GET to the  nVoq server to get transcribed text.
        'Module:            REST Wireless Microphone Real Time Dictation
        Dim blnDone As Boolean
        Dim strRecognizedText As String = ""    'text perform recognized by nVoq
        Dim objResponse As HttpWebResponse = Nothing
        Dim objRequest As HttpWebRequest
        blnDone = False
        Dim objTranscribedText As New TranscribedText
        'Use the preliminary result to replace the partial text received from server and display to user
        Try
            If (m_blnAccountIssueDetected = True) Then Return Nothing
            Dim strPreliminaryText As String = ""    'whatever the server replys as partial transcription results
            ' The preview is fetched before the stable request and with the same X-Range offset,
            ' because the offset only moves forward after the stable text is read below. The
            ' preview call never advances it.
            objTranscribedText.strPreliminaryText = WirelessMicrophoneRealTimeDictationPullStablePreviewTranscript(v_strDictationLocation:=v_strDictationLocation)
            objRequest = DirectCast(WebRequest.Create(v_strDictationLocation + "/stableText"), HttpWebRequest)
            objRequest.Method = "GET"
            If m_strBearerToken <> "" Then
                ' A non-empty bearer token takes precedence over the password. ASCII encoding on
                ' the Basic branch turns any non-ASCII character in the user ID or password into
                ' "?".
                objRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
            Else
                objRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
            End If
            ' Seconds to milliseconds, so 30 becomes 30000. The product is computed as Integer, so
            ' even 32767 seconds fits.
            objRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
            objRequest.Accept = "text/xml"
            objRequest.Headers.Add("X-Range", "bytes=" & m_lngWirelessMicrophoneRealTimeDictationLastTextPosition & "-")
            m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921271, astrEventDescription:="Checking for recognized text for wireless dictation", ashtLevel:=2, ashtHistoryDisplayID:=4)
            objResponse = DirectCast(objRequest.GetResponse(), HttpWebResponse)
            m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921272, astrEventDescription:="Response received", ashtLevel:=2, ashtHistoryDisplayID:=4)
            If objResponse.StatusCode = HttpStatusCode.OK Then
                'Get the stream associated with the response.
                Dim srReader As StreamReader = New StreamReader(objResponse.GetResponseStream(), Encoding.UTF8)
                'Read the content.
                Dim responseFromServer As String = srReader.ReadToEnd()
                srReader.Close()
                srReader = Nothing
                m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=920799, astrEventDescription:="DEBUG - Text received from nVoq server:=" & responseFromServer, ashtLevel:=5, ashtHistoryDisplayID:=4)
                ' The header text must convert with CBool, for example "true". If it does not, the
                ' exception lands in the empty handler below, the offset is not advanced and
                ' strDroppedText is left unset.
                blnDone = CBool(objResponse.Headers.Get("X-nvoq-done"))
                m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=922195, astrEventDescription:="Response X-nvoq-done:=" & blnDone, ashtLevel:=5, ashtHistoryDisplayID:=4)
                ' The offset grows by the decoded string's Length, so the next X-Range asks only
                ' for text after what was already taken. For example, offset 0 with "hello world"
                ' returned gives offset 11, and the next request sends "bytes=11-".
                m_lngWirelessMicrophoneRealTimeDictationLastTextPosition += responseFromServer.Length
                strRecognizedText = responseFromServer
            End If
            ' Runs for every status, so a non-OK reply sets the flag to False.
            m_blnWirelessMicrophoneRealTimeDictationTranscriptionCompleted = blnDone
            objTranscribedText.strDroppedText = strRecognizedText
            objResponse.Close()
            objResponse = Nothing
            objRequest = Nothing
        Catch objException As WebException
            ' The account case is recognised by the exception status and the reply's status code,
            ' the 416 case by the wording of the exception message.
            If IsAccountIssue(objException) Then        'This error happens when service account is not enabled.
                If objException.Response IsNot Nothing Then objException.Response.Close()
                ' Every request method in this file returns early while this flag is set, so one
                ' rejection stops all later calls.
                m_blnAccountIssueDetected = True        'stop further activity until user is re-validated
                RaiseEvent UnauthorizedException()
                Return objTranscribedText
            ElseIf objException.Message.Contains("416") Then
                'Returned when attempting to pull text but server does not have any transcribed text.  This happens when server has not yet recognize any text then app will be in a loop where it requests the transcribed text again but gets 416 error back.
                'Call error to write to eventviewer until nuance fixes this problem, no need to display internal error.  This is harmlss.
                blnDone = CBool(objException.Response.Headers.Get("X-nvoq-done"))
                objException.Response.Close()
                ' The completion flag is also taken from the 416 response, so polling can end even
                ' when the server never had text to return.
                m_blnWirelessMicrophoneRealTimeDictationTranscriptionCompleted = blnDone
                m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=922196, astrEventDescription:="416 Response X-nvoq-done:=" & blnDone, ashtLevel:=5, ashtHistoryDisplayID:=4)
                objTranscribedText.strDroppedText = ""
                Return objTranscribedText
            Else
                ' This Throw runs inside a Catch, so the empty general handler below does not see
                ' it. Any WebException other than the account and 416 cases reaches the caller.
                If objException.Response IsNot Nothing Then objException.Response.Close()
                Throw objException
            End If
        Catch Ex As Exception
        Finally
            If objResponse IsNot Nothing Then objResponse.Close()
        End Try
        Return objTranscribedText
    End Function

    ''' <summary>
    ''' Returns the preview text after the current offset. It returns "" when the account is
    ''' rejected, on 416 and on any other error, and it never moves the offset.
    ''' </summary>
    Private Function WirelessMicrophoneRealTimeDictationPullStablePreviewTranscript(v_strDictationLocation As String) As String
        'Purpose:           To issue a GET to the  nVoq server to get transcribed text.
        'Module:            REST Wireless Microphone Real Time Dictation
        Dim objResponse As HttpWebResponse = Nothing
        Dim objRequest As HttpWebRequest
        Dim strText As String = ""
        Dim strRecognizedText As String = ""
        Try
            If (m_blnAccountIssueDetected = True) Then Return ""
            'Get text that nVoq server has processed and returned to the client
            objRequest = DirectCast(WebRequest.Create(v_strDictationLocation + "/text"), HttpWebRequest)
            objRequest.Method = "GET"
            If m_strBearerToken <> "" Then
                objRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
            Else
                objRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
            End If
            objRequest.Accept = "text/xml"  'Not using xml text for parsing.  
            objRequest.Timeout = (m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND)
            objRequest.Headers.Add("X-Range", "bytes=" & m_lngWirelessMicrophoneRealTimeDictationLastTextPosition & "-")
            m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921110, astrEventDescription:="Executing GET for transcribed stable preview text from nVoq", ashtLevel:=3, ashtHistoryDisplayID:=4)
            objResponse = CType(objRequest.GetResponse(), HttpWebResponse)
            m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921111, astrEventDescription:="Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objResponse.StatusCode), ashtLevel:=3, ashtHistoryDisplayID:=4)
            If objResponse.StatusCode = HttpStatusCode.OK Then
                'Get the stream associated with the response.
                Dim srReader As StreamReader = New StreamReader(objResponse.GetResponseStream(), Encoding.UTF8)
                'Read the content.
                Dim responseFromServer As String = srReader.ReadToEnd()
                srReader.Close()
                srReader = Nothing
                m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921112, astrEventDescription:="DEBUG - Stable preview text received from nVoq server:=" & responseFromServer, ashtLevel:=5, ashtHistoryDisplayID:=4)
                strRecognizedText = responseFromServer
            End If
            'Close the response.
            objResponse.Close()
            objResponse = Nothing
        Catch objException As WebException
            If objException.Response IsNot Nothing Then objException.Response.Close()
            If IsAccountIssue(objException) Then        'This error happens when service account is not enabled.
                m_blnAccountIssueDetected = True        'stop further activity until user is re-validated
                RaiseEvent UnauthorizedException()
                Return ""
            ElseIf objException.Message.Contains("(416)") Then
                'Returned when attempting to pull text but server does not have any transcribed text.  This happens when server has not yet recognize any text then app will be in a loop where it requests the transcribed text again but gets 416 error back.
                'Call error to write to eventviewer until nuance fixes this problem, no need to display internal error.  This is harmlss.
            End If
        Catch Ex As Exception
        Finally
            If objResponse IsNot Nothing Then objResponse.Close()
        End Try
        Return strRecognizedText
    End Function

    Public Function IsNumericNonLanguageSpecific(v_strValue As String) As Boolean
        'Purpose:               Determines if the passed in text is a number.  This function is written to work with Non English languages which vb.net is.
        'Inputs:                v_strValue          The text to check to see if it is considered a number
        'Assumptions:           Number conforms to Non English number standards - comma is decimal separator and period is thousands separator
        '                       and optional negative is supported as a leading symbol
        'Returns:               True if number otherwise False
        Try
            Dim blnIsNumber As Boolean = False
            ' Going by the pattern, comma acts as a group separator and period as the decimal
            ' point, with an optional leading sign. "1,234.5", "-.5" and "1,5" match; "1.2.3" and
            ' "" do not. An exponent needs its sign: "1E+5" matches, "1E5" does not.
            Dim objRegularExpression As New System.Text.RegularExpressions.Regex("(^[-+]?\d+(,?\d*)*\.?\d*([Ee][-+]\d*)?$)|(^[-+]?\d?(,?\d*)*\.\d+([Ee][-+]\d*)?$)")
            If objRegularExpression.IsMatch(v_strValue) Then blnIsNumber = True
            objRegularExpression = Nothing
            Return blnIsNumber
        Catch objException As Exception
            ' A Nothing argument makes IsMatch throw, which ends up here as False.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds "key=value" pairs joined by "|" in the dictionary's enumeration order, so
    ''' {"A":"1","B":"2"} gives "A=1|B=2". An empty dictionary gives "" and still returns True. A
    ''' Nothing dictionary fails before the field is assigned, so the previous value is kept and
    ''' False is returned.
    ''' </summary>
    Public Function SetDictationDemographics(v_dicDemographicsDictionary As Dictionary(Of String, String)) As Boolean
        'Purpose:               To build the facility data which is submitted as the crmsettings header on the first chunk uploaded and parsed by server
        Dim objSB As StringBuilder
        Try
            m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921048, astrEventDescription:="Enter", ashtLevel:=3, ashtHistoryDisplayID:=4)
            objSB = New StringBuilder
            For Each kvpItem As KeyValuePair(Of String, String) In v_dicDemographicsDictionary
                objSB.Append(kvpItem.Key & "=" & kvpItem.Value & "|")
            Next
            m_strDictationDemographics = objSB.ToString()
            ' The guard keeps Substring from getting a length of -1 when the dictionary was empty.
            If m_strDictationDemographics <> "" Then _
                m_strDictationDemographics = m_strDictationDemographics.Substring(0, m_strDictationDemographics.Length - 1)  '--Truncate last pipe delimeter
            m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921052, astrEventDescription:="Demographics Data:=" & m_strDictationDemographics, ashtLevel:=3, ashtHistoryDisplayID:=4)
            m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921049, astrEventDescription:="Exit", ashtLevel:=3, ashtHistoryDisplayID:=4)
            Return True
        Catch objException As Exception
            m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921050, astrEventDescription:="Error occurred while setting dictation demographics. " & objException.Message.ToString, ashtLevel:=1, aexException:=objException, ashtHistoryDisplayID:=4)
            m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921051, astrEventDescription:="Exit", ashtLevel:=3, ashtHistoryDisplayID:=4)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' VB Trim strips only spaces, so the loops alternate between removing one tab, CR or LF and
    ''' re-trimming spaces, starting at the right end. A space, CR, LF, "text", tab and space
    ''' becomes "text". Nothing in gives "".
    ''' </summary>
    Private Function FullRightAndLeftTrim(v_strText As String) As String
        'Purpose:           To return text removing blank spaces, carriage return, line feeds, at beginning and end of text
        Dim strText As String
        strText = Trim(v_strText)
        While Right(strText, 1) = vbTab OrElse Right(strText, 1) = vbCr OrElse Right(strText, 1) = vbLf
            ' Dropping the last character can expose more spaces, which Trim removes before the
            ' next check.
            strText = Trim(Left(strText, Len(strText) - 1))
        End While
        While Left(strText, 1) = vbTab OrElse Left(strText, 1) = vbCr OrElse Left(strText, 1) = vbLf
            ' The loop test guarantees at least one character, so Substring(1) cannot fail.
            strText = Trim(strText.Substring(1))
        End While
        Return strText
    End Function

    ''' <summary>
    ''' Posts the shortcut ID to the folder's shortcut list. Only WebExceptions other than the
    ''' account errors and 412 are retried.
    ''' </summary>
    Public Function OrganizationShortcutCopyToFolder(v_strID As String, v_strToFolderID As String, v_strOrganizationIdentifier As String) As ShortcutAndFolderReturnCode
        'Purpose:           To add a shortcut to a folder in the DM Organization
        'Inputs:            v_strID                 The ID of the shortcut to add to the folder
        '                   v_strToFolderID         The ID of the folder to add the shortcut
        '                   v_strOrganizationIdentifier         The identifier for the DM Organization
        'Return:            ShortcutAndFolderReturnCode
        'Called By:         clsDM.CreateShortcut
        Dim objResponse As HttpWebResponse = Nothing
        Dim objRequest As HttpWebRequest
        Dim bytRetryCounter As Byte
        Dim objReturnCode As ShortcutAndFolderReturnCode
        m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921934, astrEventDescription:="Enter", ashtLevel:=3, ashtHistoryDisplayID:=4)
        ' ShortcutAndFolderReturnCode is a value type, since its fields are set without New.
        ' Returning Nothing gives its default: blnSuccess False, blnWebException False,
        ' exException Nothing.
        If (m_blnAccountIssueDetected = True) Then Return Nothing
        bytRetryCounter = 0
        'Defaulting to success until proven otherwise
        objReturnCode.blnSuccess = True
        objReturnCode.blnWebException = False
        objReturnCode.exException = Nothing
        objReturnCode.strID = ""
        ' The loop allows one first attempt plus m_bytInternetConnectionRetryAttempts retries;
        ' with 3 retries that is 4 requests and 3 sleeps. Returning when the counter equals the
        ' limit keeps the Byte counter from passing 255.
        While bytRetryCounter <= m_bytInternetConnectionRetryAttempts
            Try
                'Specify a URL and call WebRequest.Create 
                objRequest = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/organizations/" & v_strOrganizationIdentifier & "/folders/" & v_strToFolderID & "/shortcuts"), HttpWebRequest)
                objRequest.Method = "POST"
                'Add the user credentials to the request
                If m_strBearerToken <> "" Then
                    objRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    objRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                objRequest.Timeout = (m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND)                      'Set the request timeout
                objRequest.ContentType = "application/json"
                objRequest.Accept = "application/json"
                'Nuance is not able to process the request body which is an empty string, therefore needs to change to use JSON.net for serialization
                Dim serializerSettingsIgnore As New JsonSerializerSettings()
                serializerSettingsIgnore.NullValueHandling = NullValueHandling.Ignore
                Dim lstShortcutIDs As List(Of String) = New List(Of String)()
                lstShortcutIDs.Add(v_strID)
                ' The body is a one-element JSON array of the shortcut ID, so "abc" becomes
                ' ["abc"].
                Dim strRequestBody As String = JsonConvert.SerializeObject(lstShortcutIDs, serializerSettingsIgnore)
                Dim bytRequestBodyBytes As Byte() = Encoding.UTF8.GetBytes(strRequestBody)
                ' The body must be written and the stream closed before GetResponse sends the
                ' request.
                Dim reqStream As Stream = objRequest.GetRequestStream
                Try
                    reqStream.Write(bytRequestBodyBytes, 0, bytRequestBodyBytes.Length)
                Finally
                    reqStream.Close()
                End Try
                m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921935, astrEventDescription:="Executing POST for add shortcut to an organization folder nVoq", ashtLevel:=3, ashtHistoryDisplayID:=4)
                objResponse = DirectCast(objRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921936, astrEventDescription:="Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objResponse.StatusCode), ashtLevel:=3, ashtHistoryDisplayID:=4)
                'OK (200)
                If objResponse.StatusCode = HttpStatusCode.OK Then
                    m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921937, astrEventDescription:="Shortcut added to folder.", ashtLevel:=3, ashtHistoryDisplayID:=4)
                    objReturnCode.blnSuccess = True
                    objReturnCode.blnWebException = False
                    objReturnCode.exException = Nothing
                End If
                objResponse.Close()
                objResponse = Nothing
                m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921938, astrEventDescription:="Exit", ashtLevel:=3, ashtHistoryDisplayID:=4)
                Return objReturnCode
            Catch objException As WebException
                If objException.Response IsNot Nothing Then objException.Response.Close()
                If IsAccountIssue(objException) Then        'This error happens when service account is not enabled.
                    m_blnAccountIssueDetected = True        'stop further activity until user is re-validated
                    RaiseEvent UnauthorizedException()
                    ' The code returned here reports blnSuccess False. The account problem itself
                    ' is signalled only through the event and m_blnAccountIssueDetected.
                    objReturnCode.blnSuccess = False
                    Return objReturnCode
                ElseIf objException.Message.ToString.Contains("(412)") Then
                    ' A 412 is not retried and is not reported as a web exception.
                    objReturnCode.blnSuccess = False
                    objReturnCode.blnWebException = False
                    objReturnCode.exException = Nothing
                    m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921939, astrEventDescription:="Error occurred while adding shortcut to an organization folder. " & objException.Message.ToString, ashtLevel:=1, aexException:=objException, ashtHistoryDisplayID:=4)
                    m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921940, astrEventDescription:="Exit", ashtLevel:=3, ashtHistoryDisplayID:=4)
                    Return objReturnCode
                Else
                    'This block of code occurs for all http errors besides 401 and 412
                    If bytRetryCounter = m_bytInternetConnectionRetryAttempts Then
                        'If number of retry attempts exceeded.
                        objReturnCode.blnSuccess = False
                        objReturnCode.blnWebException = True
                        objReturnCode.exException = objException
                        m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921941, astrEventDescription:="Network connection issues. All retries failed. " & objException.Message.ToString, ashtLevel:=1, aexException:=objException, ashtHistoryDisplayID:=4)
                        m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921942, astrEventDescription:="Exit", ashtLevel:=3, ashtHistoryDisplayID:=4)
                        Return objReturnCode
                    Else
                        'Sleep then try again.
                        bytRetryCounter += 1
                        ' The sleep blocks the calling thread for the full interval before the
                        ' next attempt.
                        Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                        m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921943, astrEventDescription:="Network connection issue. Starting retry attempt " & bytRetryCounter & " of " & m_bytInternetConnectionRetryAttempts, ashtLevel:=3, ashtHistoryDisplayID:=4)
                    End If
                End If
            Catch objException As Exception
                ' Errors other than WebException are not retried.
                objReturnCode.blnSuccess = False
                objReturnCode.blnWebException = False
                objReturnCode.exException = objException
                m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921944, astrEventDescription:="Error occurred while adding shortcut to an organization folder. " & objException.Message.ToString, ashtLevel:=1, aexException:=objException, ashtHistoryDisplayID:=4)
                m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921945, astrEventDescription:="Exit", ashtLevel:=3, ashtHistoryDisplayID:=4)
                Return objReturnCode
            Finally
                ' Also runs on every Return inside the Try.
                If objResponse IsNot Nothing Then objResponse.Close()
                objResponse = Nothing
                objRequest = Nothing
            End Try
        End While
        Return objReturnCode
    End Function

    ''' <summary>
    ''' Follows the same retry and error rules as OrganizationShortcutCopyToFolder. The DELETE
    ''' carries no body, and the shortcut ID goes in the URL.
    ''' </summary>
    Public Function OrganizationDeleteShortcutFromFolder(v_strID As String, v_strFolderID As String, v_strOrganizationIdentifier As String) As ShortcutAndFolderReturnCode
        'Purpose:           To remove a shortcut from a specified folder in a Speech Suite DM organization
        'Inputs:            v_strID                 The ID of the shortcut in the folder to be removed
        '                   v_strFolderID           The ID of the folder to remove the shortcut from
        '                   v_strOrganizationIdentifier         The identifier for the DM Organization
        'Return:            ShortcutAndFolderReturnCode
        'Called By:         clsDM.DeleteShortcut
        Dim objResponse As HttpWebResponse = Nothing
        Dim objRequest As HttpWebRequest
        Dim bytRetryCounter As Byte
        Dim objReturnCode As ShortcutAndFolderReturnCode
        m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921946, astrEventDescription:="Enter", ashtLevel:=3, ashtHistoryDisplayID:=4)
        ' Returns the same default value as in OrganizationShortcutCopyToFolder, with blnSuccess
        ' False.
        If (m_blnAccountIssueDetected = True) Then Return Nothing       'Nuance context failure or account suspended.
        bytRetryCounter = 0
        'Defaulting to success until proven otherwise
        objReturnCode.blnSuccess = True
        objReturnCode.blnWebException = False
        objReturnCode.exException = Nothing
        objReturnCode.strID = ""
        While bytRetryCounter <= m_bytInternetConnectionRetryAttempts
            Try
                'Specify a URL and call WebRequest.Create 
                objRequest = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/rest/organizations/" & v_strOrganizationIdentifier & "/folders/" & v_strFolderID & "/shortcuts/" & v_strID), HttpWebRequest)
                objRequest.Method = "DELETE"
                'Add the user credentials to the request
                If m_strBearerToken <> "" Then
                    objRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    objRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                objRequest.Timeout = (m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND)                      'Set the request timeout
                objRequest.ContentType = "application/json"
                objRequest.Accept = "application/json"
                m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921947, astrEventDescription:="Executing DELETE for delete shortcut from organization folder to nVoq", ashtLevel:=3, ashtHistoryDisplayID:=4)
                objResponse = CType(objRequest.GetResponse(), HttpWebResponse)
                m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921948, astrEventDescription:="Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objResponse.StatusCode), ashtLevel:=3, ashtHistoryDisplayID:=4)
                'OK (200)
                If objResponse.StatusCode = HttpStatusCode.OK Then
                    m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921949, astrEventDescription:="Shortcut removed from folder.", ashtLevel:=3, ashtHistoryDisplayID:=4)
                    objReturnCode.blnSuccess = True
                    objReturnCode.blnWebException = False
                    objReturnCode.exException = Nothing
                End If
                objResponse.Close()
                objResponse = Nothing
                m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921950, astrEventDescription:="Exit", ashtLevel:=3, ashtHistoryDisplayID:=4)
                Return objReturnCode
            Catch objException As WebException
                If objException.Response IsNot Nothing Then objException.Response.Close()
                If IsAccountIssue(objException) Then        'This error happens when service account is not enabled.
                    m_blnAccountIssueDetected = True        'stop further activity until user is re-validated
                    RaiseEvent UnauthorizedException()
                    ' As in the copy method, the returned code reports blnSuccess False.
                    objReturnCode.blnSuccess = False
                    Return objReturnCode
                ElseIf objException.Message.ToString.Contains("(412)") Then
                    objReturnCode.blnSuccess = False
                    objReturnCode.blnWebException = False
                    objReturnCode.exException = Nothing
                    m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921951, astrEventDescription:="Error occurred while removing shortcut from organization folder. " & objException.Message.ToString, ashtLevel:=1, aexException:=objException, ashtHistoryDisplayID:=4)
                    m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921952, astrEventDescription:="Exit", ashtLevel:=3, ashtHistoryDisplayID:=4)
                    Return objReturnCode
                Else
                    'This block of code occurs for all http errors besides 401 and 412
                    If bytRetryCounter = m_bytInternetConnectionRetryAttempts Then
                        'If number of retry attempts exceeded.
                        objReturnCode.blnSuccess = False
                        objReturnCode.blnWebException = True
                        objReturnCode.exException = objException
                        m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921953, astrEventDescription:="Network connection issues. All retries failed. " & objException.Message.ToString, ashtLevel:=1, aexException:=objException, ashtHistoryDisplayID:=4)
                        m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921954, astrEventDescription:="Exit", ashtLevel:=3, ashtHistoryDisplayID:=4)
                        Return objReturnCode
                    Else
                        'Sleep then try again.
                        bytRetryCounter += 1
                        Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                        m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921955, astrEventDescription:="Network connection issue. Starting retry attempt " & bytRetryCounter & " of " & m_bytInternetConnectionRetryAttempts, ashtLevel:=3, ashtHistoryDisplayID:=4)
                    End If
                End If
            Catch objException As Exception
                objReturnCode.blnSuccess = False
                objReturnCode.blnWebException = False
                objReturnCode.exException = objException
                m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921956, astrEventDescription:="Error occurred while removing shortcut from organization folder. " & objException.Message.ToString, ashtLevel:=1, aexException:=objException, ashtHistoryDisplayID:=4)
                m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921957, astrEventDescription:="Exit", ashtLevel:=3, ashtHistoryDisplayID:=4)
                Return objReturnCode
            Finally
                If objResponse IsNot Nothing Then objResponse.Close()
                objResponse = Nothing
                objRequest = Nothing
            End Try
        End While
        Return objReturnCode
    End Function

End Class
