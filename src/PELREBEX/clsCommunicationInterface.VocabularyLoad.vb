Option Explicit On

Imports System.Net
Imports System.IO
Imports System.Threading
Imports System.Net.Sockets
Imports System.Text
Imports Newtonsoft.Json
Imports MXLOGGING
Imports System.Math
Imports WebSocket4Net

'----------------------------------------------------------------------
' Communication interface to send and receive data to the speech server
' via WebSocket.
' Local recording of data to a file is supported.
'
' Version    Date        Description
' 1.0.0.0    05/11/2009  Initial version. Complete rewrite based on
'                        clsCommuncationProtocol.
'----------------------------------------------------------------------
Partial Public Class clsCommunicationInterface


#Region "LoadVocabulary"

    '-------------------------------------------------------------------
    ' Retrieves the current vocabulary from nVoq's server. Local
    ' vocabularies will be replaced by this new vocabulary.
    '
    ' Version    Date        Description
    ' 5.0.2      11/15/21    Adjust to new security settings in .Net 4.7.2.
    ' 4.6.1.4    08/23/21    Adjusted logging comments.
    ' 4.4.5.2    02/26/19    Adjusted logic to end LoadVocabulary if there is an account issue such
    '                           as not having a valid token.
    ' 4.0.0.0    05/24/12    Added support for setting the PhoneticLanguage property.
    ' 3.1.0.0    05/01/11    When reporting HTTP errors return the StartOfResponse as well as the
    '                           normal response.
    ' 2.3.0.0    05/10/10    Connection instability issue, fix was to call get response within a loop.
    ' 2.1.2      02/21/10    Select item is now supported. Called by CopyVocabularyFromPhoneSDK.
    ' 2.0.0      06/30/09    Access to the speech server is now via HTTP(s) instead of a
    '                           socket connection.
    '                        Added support for international vocabularies.
    '                        Added support for connection retries.
    '                        Added support for HTTP exception (Bad URL...).
    ' 1.0.0.0    05/11/09    Original version.
    '----------------------------------------------------------------------
    Private Function LoadVocabularyThreaded() As Boolean
        m_clsMXLogging.UpdateActivityLog(920659, "Enter", TraceEventType.Verbose, 4)
        ' Once a 401 or TLS failure has been seen, every later call returns False here without
        ' raising LoadVocabularyCompleted. Nothing in this method clears the flag.
        If m_blnAccountIssueDetected = True Then
            'No point in trying to get a token.
            Return False
        End If
        Dim objHTTPWebRequest As HttpWebRequest
        Dim objHTTPWebResponse As HttpWebResponse = Nothing
        ' The loop makes one first try plus the configured retries. For example, 3 retry attempts
        ' give 4 requests and at most 3 waits.
        For bytRetryCount As Byte = 0 To m_bytInternetConnectionRetryAttempts
            Try
                ' The user ID is escaped here because it forms a path segment.
                objHTTPWebRequest = HttpWebRequest.Create(m_strServerURL & "/SCVmcServices/rest/accounts/" & Uri.EscapeDataString(m_strUserID) & "/vocabulary")
                objHTTPWebRequest.Method = "GET"
                ' A stored token takes precedence. The Bearer value is "user:token", with the user
                ' ID unescaped. Without a token, Basic auth sends "user:password" encoded as ASCII
                ' and then Base64.
                If m_strBearerToken <> "" Then
                    objHTTPWebRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
                Else
                    objHTTPWebRequest.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
                End If
                ' Converts seconds to milliseconds, so a value of 30 gives 30000.
                objHTTPWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                objHTTPWebRequest.Accept = "application/json"
                m_clsMXLogging.UpdateActivityLog(920660, "Executing GET for vocabulary from nVoq", TraceEventType.Verbose, 4)
                ' GetResponse throws WebException for error statuses such as 4xx and 5xx. The Else
                ' branch below therefore only sees non-OK success codes.
                objHTTPWebResponse = objHTTPWebRequest.GetResponse()
                m_clsMXLogging.UpdateActivityLog(920661, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(objHTTPWebResponse.StatusCode), TraceEventType.Verbose, 4)
                If objHTTPWebResponse.StatusCode = HttpStatusCode.OK Then
                    m_clsMXLogging.UpdateActivityLog(920662, "Getting json vocabulary from stream.", TraceEventType.Verbose, 4)
                    Dim objStreamReader As New StreamReader(objHTTPWebResponse.GetResponseStream, System.Text.Encoding.UTF8)
                    Dim strResponse As String = objStreamReader.ReadToEnd
                    Dim lst As List(Of clsVocabularyJSON) = Nothing
                    ' An empty or "null" body gives Nothing here. For Each then throws, and the
                    ' general handler reports failure without a retry.
                    lst = JsonConvert.DeserializeObject(Of List(Of clsVocabularyJSON))(strResponse)

                    m_clsMXLogging.UpdateActivityLog(920663, "Building vocabulary class structure from json.", TraceEventType.Verbose, 4)
                    'Clear all entries
                    m_clsVocabularies.ClearVocabularies()
                    For Each item As clsVocabularyJSON In lst
                        ' Matching is case-sensitive. Entries with any other owner type are
                        ' skipped.
                        Select Case item.ownerType
                            Case "user"
                                m_clsVocabularies.LoadVocabulary(item.id, item.written, item.soundsLike, "User")
                            Case "organization"
                                m_clsVocabularies.LoadVocabulary(item.id, item.written, item.soundsLike, "Organization")
                        End Select
                    Next

                    objStreamReader.Close()
                    objStreamReader = Nothing
                    objHTTPWebResponse.Close()
                    objHTTPWebResponse = Nothing
                    ' A synchronous update during recording relies on the return value, so the
                    ' completion event is suppressed.
                    If m_blnUpdatingVocabularyFromWhileRecordingSynch = False Then
                        RaiseEvent LoadVocabularyCompleted(True, False, Nothing)
                    End If
                    m_clsMXLogging.UpdateActivityLog(920664, "Exit", TraceEventType.Verbose, 4)
                    Return True
                Else
                    objHTTPWebResponse.Close()
                    objHTTPWebResponse = Nothing
                    If m_blnUpdatingVocabularyFromWhileRecordingSynch = False Then
                        RaiseEvent LoadVocabularyCompleted(False, False, Nothing)
                    End If
                    m_clsMXLogging.UpdateActivityLog(921130, "Exit", TraceEventType.Verbose, 4)
                    Return False
                End If
            Catch exWebException As WebException
                ' The account check uses the exception status and the HTTP status code. Both a
                ' TLS channel failure and a 401 count as account issues: no retry, the flag is
                ' set, and only UnauthorizedException is raised, even during a synchronous update.
                If exWebException.Response IsNot Nothing Then exWebException.Response.Close()
                If IsAccountIssue(exWebException) Then
                    m_blnAccountIssueDetected = True
                    RaiseEvent UnauthorizedException()
                    Return False
                End If
                ' On the final attempt the second event argument is True, which marks a network
                ' failure rather than a server or parsing error.
                If bytRetryCount = m_bytInternetConnectionRetryAttempts Then
                    m_clsMXLogging.UpdateActivityLog(920665, "Network connection issues. All retries failed. " & exWebException.Message.ToString, TraceEventType.Error, exWebException, 4)
                    If m_blnUpdatingVocabularyFromWhileRecordingSynch = False Then RaiseEvent LoadVocabularyCompleted(False, True, exWebException)
                    m_clsMXLogging.UpdateActivityLog(920666, "Exit", TraceEventType.Verbose, 4)
                    Return False
                End If
                'Wait for next retry.
                Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                m_clsMXLogging.UpdateActivityLog(920667, "Network connection issue. Starting retry attempt " & bytRetryCount & " of " & m_bytInternetConnectionRetryAttempts, TraceEventType.Verbose, 4)
            Catch exException As Exception
                ' If logging or an event handler throws here, the error is swallowed. The loop
                ' then moves on to the next attempt without waiting.
                Try
                    m_clsMXLogging.UpdateActivityLog(920668, "Error occurred while loading vocabulary. " & exException.Message.ToString, TraceEventType.Error, exException, 4)
                    If m_blnUpdatingVocabularyFromWhileRecordingSynch = False Then RaiseEvent LoadVocabularyCompleted(False, False, exException)
                    m_clsMXLogging.UpdateActivityLog(920669, "Exit", TraceEventType.Verbose, 4)
                    Return False
                Catch exException2 As Exception
                End Try
            Finally
                If objHTTPWebResponse IsNot Nothing Then objHTTPWebResponse.Close()
                objHTTPWebResponse = Nothing
                objHTTPWebRequest = Nothing
            End Try
        Next

        ' Reached only when the last attempt ended in the swallowed case above.
        Return False
    End Function

    Public Function VocabularyCheckIfWrittenFormExist(v_strWrittenForm As String) As Boolean
        Return m_clsVocabularies.CheckIfWrittenFormExists(v_strWrittenForm)
    End Function

    Public Function VocabularyCheckIfFullFormExist(v_strWrittenForm As String, v_strSoundsLike As String) As Boolean
        Return m_clsVocabularies.CheckIfFullFormExists(v_strWrittenForm, v_strSoundsLike)
    End Function

    Public Function VocabulariesGet() As List(Of clsVocabularies.clsVocabulary)
        Return m_clsVocabularies.GetVocabularies
    End Function

    ''' <summary>
    ''' Reuses this instance's credentials, token and retry settings. Any exception gives an empty
    ''' string, so callers cannot tell a failure from an empty result.
    ''' </summary>
    Public Function GetPhoneticsFromAudio(v_strWrittenForm As String, v_strAudioFileNameAndPath As String) As String
        Try
            m_clsMXLogging.UpdateActivityLog(920723, "Enter", TraceEventType.Verbose, 4)
            Dim objBatchDictation As New clsBatchDictation(m_clsMXLogging,
                                                           "VocabularyPhonetics,",
                                                           v_strAudioFileNameAndPath,
                                                           m_bytInternetConnectionRetryAttempts,
                                                           m_shtWebRequestTimeoutSeconds,
                                                           m_intInternetConnectionRetryIntervalMilliseconds,
                                                           m_strServerURL,
                                                           m_strTopic,
                                                           m_strUserID,
                                                           m_strPassword,
                                                           "",
                                                           m_strBearerToken,
                                                           "", "", 0)

            Dim strPhonetics As String = objBatchDictation.BatchDictationStart(False, v_strWrittenForm)

            m_clsMXLogging.UpdateActivityLog(920724, "Exit", TraceEventType.Verbose, 4)
            Return strPhonetics
        Catch exException As Exception
            m_clsMXLogging.UpdateActivityLog(920725, "Error occurred while getting vocabulary phonetic. " & exException.Message.ToString, TraceEventType.Error, exException, 4)
            m_clsMXLogging.UpdateActivityLog(920726, "Exit", TraceEventType.Verbose, 4)
            Return ""
        End Try
    End Function
#End Region

End Class
