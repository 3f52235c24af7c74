Imports System.Net
Imports System.IO
Imports System.Text

Partial Public Class clsCommunicationInterface

    ' HttpWebRequest.Timeout is in milliseconds while the timeout setting is in seconds.
    Private Const iC_MILLISECONDS_PER_SECOND As Integer = 1000

    ''' <summary>
    ''' The shortcut types ShortcutAdd takes, numbered as clsShortcutsAndFolders.ShortcutTypeShort
    ''' numbers them. Correction and NameAddressList are local kinds of keyboard shortcut. Workflow is
    ''' the one workflow code (10) that ShortcutAdd's list of workflow codes leaves out.
    ''' </summary>
    Public Enum ShortcutTypes As Short
        HTML = 0
        Template = 1
        Insert = 2
        Keyboard = 3
        Correction = 4
        NameAddressList = 5
        OpenFile = 6
        OpenWeb = 7
        Workflow = 10
    End Enum

    ''' <summary>
    ''' Carries the credentials of one sign-in to its thread. DoProcess runs AuthenticateThreaded,
    ''' which raises AuthenticationCompleted on the communication interface.
    ''' </summary>
    Private Class clsAuthenticate
        Public Property CommunicationInterface As clsCommunicationInterface
        Public Property UserID As String
        Public Property Password As String

        Public Sub DoProcess()
            CommunicationInterface.AuthenticateThreaded(UserID, Password)
        End Sub
    End Class

    ''' <summary>
    ''' Loads the shortcuts of an organization when the caller does not need to know whether the
    ''' load failed.
    ''' </summary>
    Public Function GetOrganizationShortcuts(ByVal v_strOrganizationIdentifier As String, ByVal v_olOrganizationLevel As OrganizationLevel) As List(Of clsOrganizationShortcut)
        Dim blnFailure As Boolean = False
        Return GetOrganizationShortcuts(v_strOrganizationIdentifier, v_olOrganizationLevel, blnFailure)
    End Function

    ''' <summary>
    ''' The name of the modify time property of a shortcut level, as saved by
    ''' UpdateLastShortcutModifyTimeThreaded. For example, Tenant gives "LastShortcutModifyTimeTenant".
    ''' </summary>
    Private Function GetPropertyNameFromShortcutModifyTimeType(v_intShortcutModifyTimeType As ShortcutModifyTimeType) As String
        Return "LastShortcutModifyTime" & v_intShortcutModifyTimeType.ToString()
    End Function

    ''' <summary>
    ''' Returns the text after the current offset and moves the offset past it, without the
    ''' preview that the stable variant fetches. It returns Nothing when an account problem was
    ''' already detected.
    ''' </summary>
    Private Function WirelessMicrophoneRealTimeDictationPullIncrementalTranscript(v_strDictationLocation As String) As TranscribedText
        'Purpose:           To issue a GET to the server to get transcribed text.
        'Module:            REST Wireless Microphone Real Time Dictation
        Dim blnDone As Boolean = False
        Dim objResponse As HttpWebResponse = Nothing
        Dim objRequest As HttpWebRequest
        Dim objTranscribedText As New TranscribedText
        objTranscribedText.strPreliminaryText = ""
        objTranscribedText.strDroppedText = ""
        If (m_blnAccountIssueDetected = True) Then Return Nothing
        Try
            objRequest = DirectCast(WebRequest.Create(v_strDictationLocation + "/text"), HttpWebRequest)
            objRequest.Method = "GET"
            If m_strBearerToken <> "" Then
                objRequest.Headers.Add("Authorization", "Bearer " & m_strUserID & ":" & m_strBearerToken)
            Else
                objRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(m_strUserID & ":" & m_strPassword)))
            End If
            objRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
            objRequest.Accept = "text/xml"
            objRequest.Headers.Add("X-Range", "bytes=" & m_lngWirelessMicrophoneRealTimeDictationLastTextPosition & "-")
            m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921269, astrEventDescription:="Checking for recognized incremental text for wireless dictation", ashtLevel:=2, ashtHistoryDisplayID:=4)
            objResponse = DirectCast(objRequest.GetResponse(), HttpWebResponse)
            If objResponse.StatusCode = HttpStatusCode.OK Then
                Dim srReader As StreamReader = New StreamReader(objResponse.GetResponseStream(), Encoding.UTF8)
                Dim responseFromServer As String = srReader.ReadToEnd()
                srReader.Close()
                m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=920800, astrEventDescription:="DEBUG - Text received from server:=" & responseFromServer, ashtLevel:=5, ashtHistoryDisplayID:=4)
                blnDone = CBool(objResponse.Headers.Get("X-nvoq-done"))
                m_lngWirelessMicrophoneRealTimeDictationLastTextPosition += responseFromServer.Length
                objTranscribedText.strDroppedText = responseFromServer
            End If
            m_blnWirelessMicrophoneRealTimeDictationTranscriptionCompleted = blnDone
            objResponse.Close()
        Catch objException As WebException
            If IsAccountIssue(objException) Then
                m_blnAccountIssueDetected = True        'stop further activity until user is re-validated
                RaiseEvent UnauthorizedException()
            ElseIf objException.Message.Contains("416") Then
                'No text recognized yet; the done flag still comes with the response.
                m_blnWirelessMicrophoneRealTimeDictationTranscriptionCompleted = CBool(objException.Response.Headers.Get("X-nvoq-done"))
            Else
                If objException.Response IsNot Nothing Then objException.Response.Close()
                Throw
            End If
            If objException.Response IsNot Nothing Then objException.Response.Close()
        Catch objException As Exception
            m_clsMXLogging.UpdateActivityLog(alngErrorNumber:=921275, astrEventDescription:="Error reading incremental text for wireless dictation. " & objException.Message, ashtLevel:=1, aexException:=objException, ashtHistoryDisplayID:=4)
        Finally
            If objResponse IsNot Nothing Then objResponse.Close()
        End Try
        Return objTranscribedText
    End Function

End Class
