''' <summary>
''' Provides two HTTP helpers that share the logger passed to the constructor. One turns a string
''' dictionary into an application/x-www-form-urlencoded body; the other turns an HttpStatusCode
''' into its member name in angle brackets. Both log on entry and exit. On any exception each logs
''' the error and returns an empty string instead of throwing, so "" is the failure signal for both.
''' </summary>
Public Class clsUtility

    Private m_clsMXLogging As MXLOGGING.clsLogging


    ''' <summary>
    ''' With a Nothing logger, the Enter log throws inside Try and the Catch's logging throws again,
    ''' so the exception escapes the helper.
    ''' </summary>
    Public Sub New(ByRef r_clsMXLogging As MXLOGGING.clsLogging)
        m_clsMXLogging = r_clsMXLogging
    End Sub

    ''' <summary>
    ''' Builds key=value pairs joined by "&amp;", escaping both sides with Uri.EscapeDataString, in
    ''' the dictionary's enumeration order. For example, {"a b":"c&amp;d", "x":"1"} escapes "a b" to
    ''' "a%20b" and "c&amp;d" to "c%26d", giving "a%20b=c%26d&amp;x=1".
    ''' </summary>
    Public Function ToXwwwFromUrlEncoded(ByVal v_dicData As Dictionary(Of String, String)) As String
        Try
            m_clsMXLogging.UpdateActivityLog(920069, "Enter", 3, 4)

            Dim builder As New System.Text.StringBuilder()
            ' Every pair, including the last, is followed by "&". The extra trailing one is cut
            ' once after the loop instead of tracking which pair is last.
            For Each pair In v_dicData
                builder.Append(Uri.EscapeDataString(pair.Key))
                builder.Append("=")
                builder.Append(Uri.EscapeDataString(pair.Value))
                builder.Append("&")
            Next
            ' With an empty dictionary the builder is empty, so Remove(-1, 1) throws
            ' ArgumentOutOfRangeException and the method returns "" through the Catch. A Nothing
            ' key or value makes EscapeDataString throw, with the same result.
            builder.Remove(builder.Length - 1, 1)

            m_clsMXLogging.UpdateActivityLog(920055, "Exit", 3, 4)
            Return builder.ToString()
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920071, "Error occurred while encoding www from url. " & ex.Message.ToString, 1, ex, 4)

            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Maps a status code to its enum member name in angle brackets; for example, 404 gives
    ''' "&lt;NotFound&gt;". Where several enum names share one number, the name listed here is the
    ''' one returned: 300 gives "&lt;Ambiguous&gt;", 301 "&lt;Moved&gt;", 302 "&lt;Found&gt;", 303
    ''' "&lt;RedirectMethod&gt;" and 307 "&lt;RedirectKeepVerb&gt;".
    ''' </summary>
    Public Function WebResponseStatusCodeToString(ByVal v_hscHttpStatusCode As System.Net.HttpStatusCode) As String
        Try
            m_clsMXLogging.UpdateActivityLog(920354, "Enter", 4, 4)

            Dim strHttpStatusCode As String = ""

            ' Select Case compares numeric values, so an alias such as
            ' HttpStatusCode.MultipleChoices still lands on the Ambiguous case, because both equal
            ' 300.
            Select Case v_hscHttpStatusCode
                Case Net.HttpStatusCode.Accepted
                    strHttpStatusCode = "<Accepted>"
                Case Net.HttpStatusCode.Ambiguous
                    strHttpStatusCode = "<Ambiguous>"
                Case Net.HttpStatusCode.BadGateway
                    strHttpStatusCode = "<BadGateway>"
                Case Net.HttpStatusCode.BadRequest
                    strHttpStatusCode = "<BadRequest>"
                Case Net.HttpStatusCode.Conflict
                    strHttpStatusCode = "<Conflict>"
                Case Net.HttpStatusCode.Continue
                    strHttpStatusCode = "<Continue>"
                Case Net.HttpStatusCode.Created
                    strHttpStatusCode = "<Created>"
                Case Net.HttpStatusCode.ExpectationFailed
                    strHttpStatusCode = "<ExpectationFailed>"
                Case Net.HttpStatusCode.Forbidden
                    strHttpStatusCode = "<Forbidden>"
                Case Net.HttpStatusCode.Found
                    strHttpStatusCode = "<Found>"
                Case Net.HttpStatusCode.GatewayTimeout
                    strHttpStatusCode = "<GatewayTimeout>"
                Case Net.HttpStatusCode.Gone
                    strHttpStatusCode = "<Gone>"
                Case Net.HttpStatusCode.HttpVersionNotSupported
                    strHttpStatusCode = "<HttpVersionNotSupported>"
                Case Net.HttpStatusCode.InternalServerError
                    strHttpStatusCode = "<InternalServerError>"
                Case Net.HttpStatusCode.LengthRequired
                    strHttpStatusCode = "<LengthRequired>"
                Case Net.HttpStatusCode.MethodNotAllowed
                    strHttpStatusCode = "<MethodNotAllowed>"
                Case Net.HttpStatusCode.Moved
                    strHttpStatusCode = "<Moved>"
                Case Net.HttpStatusCode.NoContent
                    strHttpStatusCode = "<NoContent>"
                Case Net.HttpStatusCode.NonAuthoritativeInformation
                    strHttpStatusCode = "<NonAuthoritativeInformation>"
                Case Net.HttpStatusCode.NotAcceptable
                    strHttpStatusCode = "<NotAcceptable>"
                Case Net.HttpStatusCode.NotFound
                    strHttpStatusCode = "<NotFound>"
                Case Net.HttpStatusCode.NotImplemented
                    strHttpStatusCode = "<NotImplemented>"
                Case Net.HttpStatusCode.NotModified
                    strHttpStatusCode = "<NotModified>"
                Case Net.HttpStatusCode.OK
                    strHttpStatusCode = "<OK>"
                Case Net.HttpStatusCode.PartialContent
                    strHttpStatusCode = "<PartialContent>"
                Case Net.HttpStatusCode.PaymentRequired
                    strHttpStatusCode = "<PaymentRequired>"
                Case Net.HttpStatusCode.PreconditionFailed
                    strHttpStatusCode = "<PreconditionFailed>"
                Case Net.HttpStatusCode.ProxyAuthenticationRequired
                    strHttpStatusCode = "<ProxyAuthenticationRequired>"
                Case Net.HttpStatusCode.RedirectKeepVerb
                    strHttpStatusCode = "<RedirectKeepVerb>"
                Case Net.HttpStatusCode.RedirectMethod
                    strHttpStatusCode = "<RedirectMethod>"
                Case Net.HttpStatusCode.RequestedRangeNotSatisfiable
                    strHttpStatusCode = "<RequestedRangeNotSatisfiable>"
                Case Net.HttpStatusCode.RequestEntityTooLarge
                    strHttpStatusCode = "<RequestEntityTooLarge>"
                Case Net.HttpStatusCode.RequestTimeout
                    strHttpStatusCode = "<RequestTimeout>"
                Case Net.HttpStatusCode.RequestUriTooLong
                    strHttpStatusCode = "<RequestUriTooLong>"
                Case Net.HttpStatusCode.ResetContent
                    strHttpStatusCode = "<ResetContent>"
                Case Net.HttpStatusCode.ServiceUnavailable
                    strHttpStatusCode = "<ServiceUnavailable>"
                Case Net.HttpStatusCode.SwitchingProtocols
                    strHttpStatusCode = "<SwitchingProtocols>"
                Case Net.HttpStatusCode.Unauthorized
                    strHttpStatusCode = "<Unauthorized>"
                Case Net.HttpStatusCode.UnsupportedMediaType
                    strHttpStatusCode = "<UnsupportedMediaType>"
                Case Net.HttpStatusCode.Unused
                    strHttpStatusCode = "<Unused>"
                Case Net.HttpStatusCode.UpgradeRequired
                    strHttpStatusCode = "<UpgradeRequired>"
                Case Net.HttpStatusCode.UseProxy
                    strHttpStatusCode = "<UseProxy>"
                ' Any value with no case here, such as 418 cast to the enum, yields
                ' "<NOT_DEFINED>" rather than an error.
                Case Else
                    strHttpStatusCode = "<NOT_DEFINED>"
            End Select

            m_clsMXLogging.UpdateActivityLog(920355, "Exit", 4, 4)
            Return strHttpStatusCode
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920353, "Error occurred while translating HTTP Status Code. " & ex.Message.ToString, 1, ex, 4)

            ' An empty string, unlike "<NOT_DEFINED>", means the translation itself raised an
            ' exception.
            Return ""
        End Try
    End Function
End Class
