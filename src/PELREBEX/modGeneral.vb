Imports System.Text

Module modGeneral

    Public Function TranslateSpeechTopic(v_strTopic As String) As String

        If v_strTopic.ToUpper = "HOME HEALTHCARE AND HOSPICE" Or v_strTopic.ToUpper = "GASTROENTEROLOGY" Or v_strTopic.ToUpper = "OBSTETRICS AND GYNECOLOGY" Or v_strTopic.ToUpper = "ONCOLOGY" Then 'for speech translate
            Return "General Medicine"
        ElseIf v_strTopic.ToUpper = "NEUROSURGERY" Then
            Return "Surgery"
        Else
            Return v_strTopic
        End If
    End Function


    Public Function GenReplace(ByVal v_strSearch As String, ByVal v_strOldValue As String, ByVal v_strNewValue As String) As String
        ' VB treats Nothing as "", so null input also returns empty.
        If v_strSearch = "" Then Return ""
        ' An empty old value would match at every position without advancing, looping forever.
        If String.IsNullOrEmpty(v_strOldValue) Then Return v_strSearch
        Dim SB As New StringBuilder
        Dim intSearchStart As Integer = 0
        Do While True
            Dim intPos As Integer = v_strSearch.IndexOf(v_strOldValue, intSearchStart, StringComparison.OrdinalIgnoreCase)
            If intPos < 0 Then Exit Do
            SB.Append(v_strSearch, intSearchStart, intPos - intSearchStart)
            SB.Append(v_strNewValue)
            intSearchStart = intPos + v_strOldValue.Length
        Loop
        ' Mid is 1-based; a match ending the string leaves an empty tail.
        SB.Append(Mid(v_strSearch, intSearchStart + 1))
        Return SB.ToString
    End Function

    ''' <summary>
    ''' True where a web request failed on the TLS channel or was answered 401, told by the exception's
    ''' status and the reply's status code, so it holds whatever language the framework's messages are in.
    ''' </summary>
    Public Function IsAccountIssue(ByVal v_exWebException As System.Net.WebException) As Boolean
        Dim objResponse As System.Net.HttpWebResponse = TryCast(v_exWebException.Response, System.Net.HttpWebResponse)
        Return v_exWebException.Status = System.Net.WebExceptionStatus.SecureChannelFailure OrElse (objResponse IsNot Nothing AndAlso objResponse.StatusCode = System.Net.HttpStatusCode.Unauthorized)
    End Function



End Module
