' Logs a user in against the server's login endpoint, records the account's roles, organization
' and clock offset in class fields, and reports the outcome through the AuthenticationCompleted
' event. Every request picks its Authorization header the same way: a "Bearer user:token" value
' when m_strBearerToken is set, otherwise Basic credentials built from the lower-cased user ID and
' the password. AuthenticateThreaded stores m_strUserID and m_strPassword only after an HTTP 200,
' and CheckAccountStatus later reuses exactly those stored values. Failures are classified from
' the HTTP status text and from exception names in the response body, and only connection-level
' errors are retried. ChangePassword just starts the password change on a new thread.
Option Explicit On

Imports MXLOGGING
Imports Newtonsoft.Json
Imports System.IO
Imports System.Net
Imports System.Text
Imports ClearScript
Imports System.Threading
Imports System.Runtime.InteropServices

Partial Public Class clsCommunicationInterface

#Region "Authenticate Support"

#Region "Private Data Members"

#End Region

#Region "Authentication Completed Event"

#End Region

#Region "Authenticate User"

    ''' <summary>
    ''' Blocks the calling thread until an outcome is known and reports it only through
    ''' AuthenticationCompleted, never a return value. 401 and 403 responses end the method at once.
    ''' Other WebExceptions are retried after a sleep until the retry budget runs out. The loop
    ''' leaves only through Exit Do after a response, or Exit Sub in a handler, and each of these
    ''' exits raises the event first.
    ''' </summary>
    Private Sub AuthenticateThreaded(ByVal v_strUserID As String,
                                     ByVal v_strPassword As String)

        m_clsMXLogging.UpdateActivityLog(920006, "Enter", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)

#Region "Variable Declarations"
        Dim v_AuthenticationResponse As New AuthenticationResponse
        Dim v_resWebResponse As HttpWebResponse = Nothing
        Dim v_reqWebRequest As HttpWebRequest
        ' Compared for equality with m_bytInternetConnectionRetryAttempts, so the server gets that
        ' many requests plus one. With 3 retries the counter goes 0→1→2→3 over three failures, and
        ' the fourth failure finds 3 = 3 and reports.
        Dim v_bytConnectionRetryAttemptCounter As Byte = 0
#End Region

        ' Cleared before any request, so every failed or non-OK outcome leaves these five flags
        ' False. They are set again only inside the HTTP 200 branch.
        m_blnIsAdminCustomerAdmin = False
        m_blnIsAdminReadOnly = False
        m_blnIsAdminShortcutDesigner = False
        m_blnIsAdminTranscriber = False
        m_blnIsAdminWithNoDictation = False

        Do
            Try

                'the 'organizations=true' has been added to the query string so nVoq will return the user's org structure
                v_reqWebRequest = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/login?organizations=true"), HttpWebRequest)

                v_reqWebRequest.Method = "GET"

                ' The user ID is lower-cased in both schemes. For example, user "Ann" with
                ' password "pw" sends Basic with the Base64 of "ann:pw".
                If m_strBearerToken <> "" Then
                    v_reqWebRequest.Headers.Add("Authorization", "Bearer " + v_strUserID.ToLower() + ":" + m_strBearerToken)
                Else
                    v_reqWebRequest.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(v_strUserID.ToLower() & ":" & v_strPassword)))
                End If

                ' HttpWebRequest.Timeout is in milliseconds, so the seconds setting is scaled by
                ' iC_MILLISECONDS_PER_SECOND.
                v_reqWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
                v_reqWebRequest.Accept = "application/json"

                m_clsMXLogging.UpdateActivityLog(920352, "Executing Get For login To nVoq", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)

                ' HttpWebRequest throws a WebException for error statuses such as 401 and 403, so
                ' those cases reach the Catch blocks below rather than the status check.
                v_resWebResponse = CType(v_reqWebRequest.GetResponse(), HttpWebResponse)

                m_clsMXLogging.UpdateActivityLog(920356, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(v_resWebResponse.StatusCode), LoggingLevelEnum.DETAILED_INFO_MSGS, 4)

                ' A non-OK success status skips this block. The event is still raised below with a
                ' response whose fields were never set here.
                If v_resWebResponse.StatusCode = HttpStatusCode.OK Then

                    m_clsMXLogging.UpdateActivityLog(920357, "Login successful", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)

                    Dim srsrResponseStream As New StreamReader(v_resWebResponse.GetResponseStream(), System.Text.Encoding.UTF8)
                    Dim strResponseData As String

                    strResponseData = srsrResponseStream.ReadToEnd()
                    Dim clsAccountInformation As clsAccountLoginInformation

                    ' The code that follows reads user_roles, organizations and credential without
                    ' checking for Nothing. A body missing any of them throws, and the generic
                    ' handler reports it as a failed connection.
                    clsAccountInformation = JsonConvert.DeserializeObject(strResponseData, GetType(clsAccountLoginInformation))
                    srsrResponseStream.Close()
                    srsrResponseStream = Nothing

                    BreakoutOrgInfo(clsAccountInformation)
                    ' The version header must be present and parse as a version. If not, the
                    ' Version constructor throws and the login is reported through the generic
                    ' handler as failed.
                    m_verServerAPIVersion = New Version(v_resWebResponse.Headers.Get("X-nVoq-Version"))

                    ' Any non-empty role string marks the user as an admin. A role field absent
                    ' from the JSON is Nothing, and VB string "=" treats Nothing as equal to "",
                    ' so it counts as empty. The plain admin role only affects blnIsAdmin and sets
                    ' none of the specific flags below.
                    If Not clsAccountInformation.user_roles.admin = "" Or Not clsAccountInformation.user_roles.customeradmin = "" Or Not clsAccountInformation.user_roles.readonly = "" Or Not clsAccountInformation.user_roles.shortcutdesigner = "" Or Not clsAccountInformation.user_roles.transcriber = "" Then
                        v_AuthenticationResponse.blnIsAdmin = True
                    Else
                        v_AuthenticationResponse.blnIsAdmin = False
                    End If

                    ' Only the first non-empty role in the order customeradmin, readonly,
                    ' shortcutdesigner, transcriber sets its flag and supplies the admin
                    ' organization identifier. For example, a user with both readonly and
                    ' transcriber gets only m_blnIsAdminReadOnly, with the readonly value as the
                    ' identifier.
                    m_strAdminOrganizationIdentifer = String.Empty
                    If Not clsAccountInformation.user_roles.customeradmin = "" Then
                        m_blnIsAdminCustomerAdmin = True
                        m_strAdminOrganizationIdentifer = clsAccountInformation.user_roles.customeradmin
                    ElseIf Not clsAccountInformation.user_roles.readonly = "" Then
                        m_blnIsAdminReadOnly = True
                        m_strAdminOrganizationIdentifer = clsAccountInformation.user_roles.readonly
                    ElseIf Not clsAccountInformation.user_roles.shortcutdesigner = "" Then
                        m_blnIsAdminShortcutDesigner = True
                        m_strAdminOrganizationIdentifer = clsAccountInformation.user_roles.shortcutdesigner
                    ElseIf Not clsAccountInformation.user_roles.transcriber = "" Then
                        m_blnIsAdminTranscriber = True
                        m_strAdminOrganizationIdentifer = clsAccountInformation.user_roles.transcriber
                    End If

                    ' Marks an admin account that has no dictation role.
                    If (clsAccountInformation.user_roles.dictation Is Nothing OrElse clsAccountInformation.user_roles.dictation = "") AndAlso v_AuthenticationResponse.blnIsAdmin = True Then
                        m_blnIsAdminWithNoDictation = True
                    Else
                        m_blnIsAdminWithNoDictation = False
                    End If

                    ' Kept as class state for use after login. BreakoutOrgInfo has already copied
                    ' names out of the same organization tree.
                    m_clsUserOrganization = clsAccountInformation.organizations
                    m_clsUserRoles = clsAccountInformation.user_roles

                    ' Uses And, not AndAlso, so organizations must be non-null here or the
                    ' comparison throws.
                    If m_clsUserOrganization.level = "tenant" And m_strAdminOrganizationIdentifer = m_clsUserOrganization.id Then
                        m_blnIsTenantLevelAdmin = True
                    Else
                        m_blnIsTenantLevelAdmin = False
                    End If

                    v_AuthenticationResponse.blnLoginSuccessful = True

                    Dim lngServerTime As Long

                    ' CLng throws if the server time is not numeric. Later, CShort throws
                    ' OverflowException if the notification days exceed the Int16 range. Either
                    ' way the generic handler reports a failed connection.
                    lngServerTime = CLng(clsAccountInformation.server_current_millis)

                    Dim lngExpiration_Millis As Long
                    Dim shtNotification_Days As Int16

                    lngExpiration_Millis = CLng(clsAccountInformation.credential.expiration_millis)
                    shtNotification_Days = CShort(CLng(clsAccountInformation.credential.expiration_notification_days))

                    'Determine the machine time offset from nVoq Servers
                    Dim datNowUTC As DateTime = DateTime.UtcNow
                    Dim datStartOfEpochUTC As New DateTime(1970, 1, 1)
                    Dim lngLocalMachineTime As Long

                    ' Subtracting the Unix epoch gives local UTC milliseconds. If the server
                    ' reports 1,000,600 and the local value is 1,000,000, the offset is +600,
                    ' meaning the local clock runs 600 ms behind the server.
                    lngLocalMachineTime = CLng(datNowUTC.Subtract(datStartOfEpochUTC).TotalMilliseconds)
                    m_lngLocalMachineTimeOffset = lngServerTime - lngLocalMachineTime

                    m_clsMXLogging.UpdateActivityLog(920977, "Time offset between client And nVoq, UTC milliseconds:=" & m_lngLocalMachineTimeOffset, LoggingLevelEnum.DETAILED_INFO_MSGS, 4)

                    'Since the Server Time is not providing a time difference in Both UTC Or Local we Get to
                    'the difference and add it to both the local and server time to get a new server time
                    'which will match what the local machine would have for UTC time.
                    'If we run once or twice a minute this method should be fine
                    m_lngServerTimeAtLogin = lngServerTime

                    ' Long.MaxValue from the server means the credential never expires, so both
                    ' day counts are zeroed and expiration is flagged disabled.
                    If lngExpiration_Millis = Long.MaxValue Then
                        v_AuthenticationResponse.shtDaysRemainingBeforePasswordExpiration = 0
                        v_AuthenticationResponse.shtExpriationNotificationDays = 0
                        v_AuthenticationResponse.blnPasswordExpirationDisabled = True
                    Else
                        Dim shtDaysRemainingBeforePasswordExpiration As Int16

                        'Convert Milliseconds to days
                        Dim ts As TimeSpan = TimeSpan.FromMilliseconds(CDbl(lngExpiration_Millis - lngServerTime))

                        'Difference in days
                        shtDaysRemainingBeforePasswordExpiration = CShort(ts.Days)
                        v_AuthenticationResponse.shtDaysRemainingBeforePasswordExpiration = shtDaysRemainingBeforePasswordExpiration
                        v_AuthenticationResponse.shtExpriationNotificationDays = shtNotification_Days
                        v_AuthenticationResponse.blnPasswordExpirationDisabled = False
                    End If

                    'If using SSO to login and the expired password is returned by the server then ignore it; 
                    'if SSO is being used and the password is expired the server will signal it through the user_roles.expired_password parameter
                    If v_AuthenticationResponse.shtDaysRemainingBeforePasswordExpiration <= v_AuthenticationResponse.shtExpriationNotificationDays AndAlso v_AuthenticationResponse.shtDaysRemainingBeforePasswordExpiration >= 0 AndAlso
                       v_AuthenticationResponse.shtExpriationNotificationDays > 0 AndAlso Not v_AuthenticationResponse.blnPasswordExpirationDisabled AndAlso
                       (m_strBearerToken <> "") Then
                        ' This is reached only when a bearer token is in use and the days left
                        ' fall inside an active notification window. For example, 3 days left with
                        ' 7 notification days is suppressed here, while a Basic login with the
                        ' same values passes the warning on to the handler.
                        m_clsMXLogging.UpdateActivityLog(921718, "Ignoring expired password warning since SSO is being used", LoggingLevelEnum.WARNING_MSGS, 4)
                        v_AuthenticationResponse.shtDaysRemainingBeforePasswordExpiration = 0
                        v_AuthenticationResponse.shtExpriationNotificationDays = 0
                        v_AuthenticationResponse.blnPasswordExpirationDisabled = True
                    End If

                    ' Copied even when expiration is disabled. It is cleared again only in the
                    ' zero-server-time case below.
                    v_AuthenticationResponse.strPasswordStrength = clsAccountInformation.credential.password_strength

                    ' A zero server time turns an HTTP 200 into a failed login for the handler,
                    ' with every response field reset and only blnCurrentServerTimeIsZero left
                    ' True. The class fields set above (roles, organization, offset, server time)
                    ' are not reset.
                    If lngServerTime = 0 Then
                        v_AuthenticationResponse.blnCurrentServerTimeIsZero = True

                        'Set all other values to a defaul or empty state
                        v_AuthenticationResponse.blnLoginSuccessful = False
                        v_AuthenticationResponse.shtDaysRemainingBeforePasswordExpiration = 0
                        v_AuthenticationResponse.shtExpriationNotificationDays = 0
                        v_AuthenticationResponse.strPasswordStrength = ""
                        v_AuthenticationResponse.blnUnauthorized = False
                        v_AuthenticationResponse.blnPasswordExpired = False
                        v_AuthenticationResponse.blnPasswordExpirationDisabled = False
                        v_AuthenticationResponse.blnPasswordChangeRequired = False
                        v_AuthenticationResponse.blnIsAdmin = False
                        v_AuthenticationResponse.blnLockedFromToManyLoginAttempts = False
                        v_AuthenticationResponse.blnDisabledAccount = False
                        v_AuthenticationResponse.blnConnectionToHostFailed = False
                    End If

                    ' Stored for every HTTP 200, including the zero-server-time case, and reused
                    ' by CheckAccountStatus for its own request.
                    m_strUserID = v_strUserID.ToLower()
                    m_strPassword = v_strPassword

                End If

                RaiseEvent AuthenticationCompleted(v_AuthenticationResponse)

                ' Exit Do leaves the retry loop, so a response that arrived is never retried.
                v_resWebResponse.Close()
                v_resWebResponse = Nothing

                m_clsMXLogging.UpdateActivityLog(920113, "Exit", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)

                Exit Do
            Catch ex As WebException

                'Check for HTTP response 401: unauthorized code.
                If ex.Message.Contains("(401)") Then
                    m_clsMXLogging.UpdateActivityLog(921637, "Unauthorized error", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)

                    v_resWebResponse = DirectCast(ex.Response, HttpWebResponse)
                    Dim returnCode As Byte
                    ' Log401Details reads and logs the error body. It returns 2 when the body
                    ' names an expired API key and 1 otherwise, including when its own reading
                    ' fails.
                    returnCode = Log401Details(v_resWebResponse, v_strUserID, v_strPassword, m_strBearerToken, ex.Message)
                    If ex.Response IsNot Nothing Then ex.Response.Close()

                    If Not (BearerToken = String.Empty) Then
                        m_clsMXLogging.UpdateActivityLog(921310, "Login unauthorized. APIKey may be invalid.", LoggingLevelEnum.WARNING_MSGS, 4)
                    End If

                    v_AuthenticationResponse.blnUnauthorized = True
                    v_AuthenticationResponse.blnLoginSuccessful = False
                    If returnCode = 2 Then
                        v_AuthenticationResponse.blnAPIKeyExpired = True
                    End If
                    RaiseEvent AuthenticationCompleted(v_AuthenticationResponse)

                    m_clsMXLogging.UpdateActivityLog(920112, "Exit", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)

                    ' Unauthorized is final: no retry is attempted for 401.
                    Exit Sub

                    'Check for HTTP response 403: forbidden code (password expired, account lockout,...)
                ElseIf ex.Message.Contains("(403)") Then

                    ' The nested Try makes any failure while reading or parsing the 403 body
                    ' report a connection failure rather than escape to the outer handlers.
                    Try
                        v_resWebResponse = DirectCast(ex.Response, HttpWebResponse)
                        Dim strResponseData As String = ""

                        Dim srsrResponseStream As New StreamReader(v_resWebResponse.GetResponseStream(), System.Text.Encoding.UTF8)
                        strResponseData = srsrResponseStream.ReadToEnd()
                        srsrResponseStream.Close()
                        srsrResponseStream = Nothing
                        If ex.Response IsNot Nothing Then ex.Response.Close()

                        Dim clsAccountInformation As clsAccountLoginInformation
                        clsAccountInformation = JsonConvert.DeserializeObject(strResponseData, GetType(clsAccountLoginInformation))
                        ' A body without credential information falls back to a strength of
                        ' "Weak"; the days remaining are 0 either way.
                        Try
                            v_AuthenticationResponse.shtDaysRemainingBeforePasswordExpiration = 0
                            v_AuthenticationResponse.strPasswordStrength = clsAccountInformation.credential.password_strength
                        Catch xException As Exception
                            v_AuthenticationResponse.shtDaysRemainingBeforePasswordExpiration = 0
                            v_AuthenticationResponse.strPasswordStrength = "Weak"
                        End Try

                        ' Case-sensitive checks in fixed order, where the first match wins, so a
                        ' body naming several exceptions reports only the earliest in this list.
                        If strResponseData.Contains("AccountDisabledException") Then
                            m_clsMXLogging.UpdateActivityLog(921889, "Account disabled.", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)
                            v_AuthenticationResponse.blnLoginSuccessful = False
                            v_AuthenticationResponse.blnDisabledAccount = True

                        ElseIf strResponseData.Contains("AccountLockoutException") Then
                            m_clsMXLogging.UpdateActivityLog(920359, "Account locked out.", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)

                            v_AuthenticationResponse.blnLoginSuccessful = False
                            v_AuthenticationResponse.blnLockedFromToManyLoginAttempts = True

                        ElseIf strResponseData.Contains("PasswordExpiredException") Then
                            m_clsMXLogging.UpdateActivityLog(920360, "Password expired", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)
                            v_AuthenticationResponse.blnLoginSuccessful = False
                            v_AuthenticationResponse.blnPasswordExpired = True

                        ElseIf strResponseData.Contains("PasswordChangeRequiredException") Then
                            m_clsMXLogging.UpdateActivityLog(920361, "Password change required", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)
                            v_AuthenticationResponse.blnLoginSuccessful = False
                            v_AuthenticationResponse.blnPasswordChangeRequired = True

                        Else
                            ' An unrecognised 403 is reported as unauthorized only for token
                            ' logins. With Basic credentials it falls through to the event below
                            ' with only the password strength filled in.
                            If Not (BearerToken = String.Empty) Then
                                m_clsMXLogging.UpdateActivityLog(921309, "Login unauthorized. APIKey may be invalid for the user's organization.", LoggingLevelEnum.WARNING_MSGS, 4)

                                v_AuthenticationResponse.blnUnauthorized = True
                                v_AuthenticationResponse.blnLoginSuccessful = False
                                RaiseEvent AuthenticationCompleted(v_AuthenticationResponse)

                                m_clsMXLogging.UpdateActivityLog(921311, "Exit", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)

                                Exit Sub
                            End If
                        End If

                        RaiseEvent AuthenticationCompleted(v_AuthenticationResponse)

                        m_clsMXLogging.UpdateActivityLog(920111, "Exit", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)

                        Exit Sub

                    Catch inner_ex As Exception
                        ' Any failure handling the 403 is reported as a connection failure
                        ' carrying the inner exception.
                        If ex.Response IsNot Nothing Then ex.Response.Close()
                        v_AuthenticationResponse.blnConnectionToHostFailed = True
                        v_AuthenticationResponse.blnLoginSuccessful = False
                        v_AuthenticationResponse.exException = inner_ex
                        m_clsMXLogging.UpdateActivityLog(920009, "Authentication Error " & inner_ex.Message.ToString(), LoggingLevelEnum.ERROR_MSGS, inner_ex, 4)
                        RaiseEvent AuthenticationCompleted(v_AuthenticationResponse)
                        m_clsMXLogging.UpdateActivityLog(920110, "Exit", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)
                        Exit Sub
                    End Try
                Else
                    ' Everything that is not 401 or 403, such as timeouts, name resolution
                    ' failures or 5xx statuses, goes through the retry budget.
                    If ex.Response IsNot Nothing Then ex.Response.Close()
                    If v_bytConnectionRetryAttemptCounter = m_bytInternetConnectionRetryAttempts Then
                        v_AuthenticationResponse.blnConnectionToHostFailed = True
                        v_AuthenticationResponse.exException = ex
                        v_AuthenticationResponse.blnLoginSuccessful = False
                        m_clsMXLogging.UpdateActivityLog(920108, "Network connection issues. All retries failed. " & ex.Message.ToString(), LoggingLevelEnum.ERROR_MSGS, ex, 4)
                        RaiseEvent AuthenticationCompleted(v_AuthenticationResponse)
                        m_clsMXLogging.UpdateActivityLog(920109, "Exit", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)
                        Exit Sub
                    Else
                        v_bytConnectionRetryAttemptCounter += CByte(1)
                        ' Sleeps on the calling thread. With 3 retries, a 2000 ms interval and a
                        ' 30 s timeout, a dead server can hold this method for about 4×30 + 3×2 =
                        ' 126 seconds.
                        Thread.Sleep(m_intInternetConnectionRetryIntervalMilliseconds)
                        m_clsMXLogging.UpdateActivityLog(920107, "Network connection issue. Starting retry attempt " & v_bytConnectionRetryAttemptCounter & " Of " & m_bytInternetConnectionRetryAttempts, LoggingLevelEnum.DETAILED_INFO_MSGS, 4)
                    End If
                End If
            Catch ex As Exception
                ' Catches parse, conversion and null-reference failures from the success branch,
                ' and also an exception thrown by an AuthenticationCompleted handler there. In
                ' that last case the event is raised a second time, with failure flags.
                If v_resWebResponse IsNot Nothing Then v_resWebResponse.Close()
                v_AuthenticationResponse.blnConnectionToHostFailed = True
                v_AuthenticationResponse.blnLoginSuccessful = False
                m_clsMXLogging.UpdateActivityLog(920008, "Authentication Error " & ex.Message.ToString(), LoggingLevelEnum.ERROR_MSGS, ex, 4)
                m_clsMXLogging.UpdateActivityLog(920007, "Exit", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)
                v_AuthenticationResponse.exException = ex
                RaiseEvent AuthenticationCompleted(v_AuthenticationResponse)
                Exit Sub
            End Try
        Loop

    End Sub

#End Region

    ''' <summary>
    ''' Walks only the first child at each level, tenant → company → division → group, copying names
    ''' and the division ID. Every field is reset first, so levels the tree lacks stay empty. For
    ''' example, a tenant whose one company has no divisions yields tenant and company names and an
    ''' empty division, group and division ID. Each non-null node's children array must itself be
    ''' non-null, since .Length is read without a check.
    ''' </summary>
    Private Sub BreakoutOrgInfo(ByVal v_clsAccountInformation As clsAccountLoginInformation)
        m_strTenantName = ""
        m_strCompanyName = ""
        m_strDivisionName = ""
        m_strGroupName = ""
        m_strDivisionID = ""

        If Not (v_clsAccountInformation Is Nothing) Then
            If Not (v_clsAccountInformation.organizations Is Nothing) Then
                m_strTenantName = v_clsAccountInformation.organizations.name
                If v_clsAccountInformation.organizations.children.Length > 0 Then
                    If Not (v_clsAccountInformation.organizations.children(0) Is Nothing) Then
                        m_strCompanyName = v_clsAccountInformation.organizations.children(0).name
                        If v_clsAccountInformation.organizations.children(0).children.Length > 0 Then
                            If Not (v_clsAccountInformation.organizations.children(0).children(0) Is Nothing) Then
                                m_strDivisionName = v_clsAccountInformation.organizations.children(0).children(0).name
                                m_strDivisionID = v_clsAccountInformation.organizations.children(0).children(0).id
                                If v_clsAccountInformation.organizations.children(0).children(0).children.Length > 0 Then
                                    If Not (v_clsAccountInformation.organizations.children(0).children(0).children(0) Is Nothing) Then
                                        m_strGroupName = v_clsAccountInformation.organizations.children(0).children(0).children(0).name
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the 401 body, collects the headers, adds a hint about which credential was likely
    ''' wrong, and writes a single warning. Any exception inside is swallowed, and the function
    ''' returns whatever value was last assigned: 1 by default, 2 for an expired API key.
    ''' </summary>
    Private Function Log401Details(ByVal v_resResponse As HttpWebResponse, ByVal v_strUserID As String, ByVal v_strPassword As String, ByVal v_strBearToken As String, ByVal v_strMessage As String) As Byte

        Log401Details = 1

        Try
            Dim strResponseData As String = ""

            Dim srsrResponseStream As New StreamReader(v_resResponse.GetResponseStream(), System.Text.Encoding.UTF8)
            strResponseData = srsrResponseStream.ReadToEnd()

            srsrResponseStream.Close()
            srsrResponseStream = Nothing

            Dim strHeaders As String = String.Empty

            ' Headers are joined as "name=value||". Two headers give, for example, "A=1||B=2||".
            Dim i As Integer = v_resResponse.Headers.Count
            For ix As Integer = 1 To i
                strHeaders &= v_resResponse.Headers.GetKey(ix - 1).ToString() & "=" & v_resResponse.Headers(ix - 1).ToString() & "||"
            Next

            Dim strCredentials As String
            Dim strLoggedCredentials As String
            ' Only the length of the password or token reaches the log. strCredentials keeps the
            ' real token in the bearer case, so the length test below measures the actual token.
            If m_strBearerToken <> "" Then
                strCredentials = v_strUserID.ToLower() + ":" + v_strBearToken
                strLoggedCredentials = v_strUserID.ToLower() + ":" + Len(v_strBearToken).ToString() + " character token"
            Else
                strCredentials = v_strUserID.ToLower() + ":" + v_strPassword.Length.ToString() + " character password"
                strLoggedCredentials = strCredentials
            End If

            Dim strDetails As String = String.Empty
            ' Line feeds are flattened so the body stays on a single log line.
            strResponseData = strResponseData.Replace(vbLf, " ")

            ' "failedloginexception" contains "loginexception", so it must be tested first or
            ' invalid passwords would be reported as invalid user names.
            If strResponseData.ToLower().Contains("failedloginexception") Then
                strDetails = " (Likely Invalid PASSWORD)"
            ElseIf strResponseData.ToLower().Contains("loginexception") Then
                ' Mainly a bearer-case test: a 10-character user plus ":" plus a 100-character
                ' token gives 111. A Set-Cookie header then points the hint at the API key,
                ' otherwise at the user name.
                If (strCredentials.Length > 100) Then
                    If (strHeaders.ToLower().Contains("set-cookie")) Then
                        strDetails = " (Likely Invalid APIKEY)"
                    Else
                        strDetails = " (Likely Invalid USERNAME)"
                    End If
                Else
                    strDetails = " (Likely Invalid USERNAME)"
                End If
            ElseIf strResponseData.ToLower().Contains("apikeyexpiredexception") Then
                Log401Details = 2
            End If

            m_clsMXLogging.UpdateActivityLog(920358, "Login unauthorized: " & v_strMessage & ", Response:=" & strResponseData & strDetails & ", Credentials:=" & strLoggedCredentials & ", Headers:=" & strHeaders, LoggingLevelEnum.WARNING_MSGS, 4)
        Catch ex As Exception

        End Try
    End Function
#End Region

#Region "Check Account Status Support"
    ''' <summary>
    ''' Synchronous, single-attempt check using the credentials stored by the last HTTP 200 login.
    ''' If none is stored, m_strUserID.ToLower throws and the generic handler returns UNKNOWN.
    ''' Unlike login, it does not request the organization structure.
    ''' </summary>
    Public Function CheckAccountStatus() As AccountStatus

        m_clsMXLogging.UpdateActivityLog(921514, "Enter", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)

        Dim v_resWebResponse As HttpWebResponse
        Dim v_reqWebRequest As HttpWebRequest

        Try
            v_reqWebRequest = DirectCast(WebRequest.Create(m_strServerURL & "/SCVmcServices/login"), HttpWebRequest)

            v_reqWebRequest.Method = "GET"

            If m_strBearerToken <> "" Then
                v_reqWebRequest.Headers.Add("Authorization", "Bearer " + m_strUserID.ToLower() + ":" + m_strBearerToken)
            Else
                v_reqWebRequest.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(m_strUserID.ToLower() & ":" & m_strPassword)))
            End If

            v_reqWebRequest.Timeout = m_shtWebRequestTimeoutSeconds * iC_MILLISECONDS_PER_SECOND
            v_reqWebRequest.Accept = "application/json"

            m_clsMXLogging.UpdateActivityLog(921515, "Executing Get For Checking Account Status To nVoq", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)
            v_resWebResponse = CType(v_reqWebRequest.GetResponse(), HttpWebResponse)
            m_clsMXLogging.UpdateActivityLog(921516, "Web response status code:=" & m_clsUtility.WebResponseStatusCodeToString(v_resWebResponse.StatusCode), LoggingLevelEnum.DETAILED_INFO_MSGS, 4)

            If v_resWebResponse.StatusCode = HttpStatusCode.OK Then
                v_resWebResponse.Close()
                v_resWebResponse = Nothing

                m_clsMXLogging.UpdateActivityLog(921517, "Exit", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)
                Return AccountStatus.OK
            Else
                ' A non-OK success status cannot be classified, so it maps to UNKNOWN.
                Return AccountStatus.UNKNOWN
            End If

        Catch ex As WebException

            'Check for HTTP response 401: unauthorized code.
            If ex.Message.Contains("(401)") Then
                v_resWebResponse = DirectCast(ex.Response, HttpWebResponse)
                ' The return code is ignored, so an expired API key is reported as
                ' INVALID_USERNAME_PASSWORD like every other 401.
                Log401Details(v_resWebResponse, m_strUserID, m_strPassword, m_strBearerToken, ex.Message)
                If ex.Response IsNot Nothing Then ex.Response.Close()

                Return AccountStatus.INVALID_USERNAME_PASSWORD

                'Check for HTTP response 403: forbidden code (password expired, account lockout,...)
            ElseIf ex.Message.Contains("(403)") Then

                Try
                    v_resWebResponse = DirectCast(ex.Response, HttpWebResponse)
                    Dim strResponseData As String = ""

                    Dim srsrResponseStream As New StreamReader(v_resWebResponse.GetResponseStream(), System.Text.Encoding.UTF8)
                    strResponseData = srsrResponseStream.ReadToEnd()

                    srsrResponseStream.Close()
                    srsrResponseStream = Nothing
                    If ex.Response IsNot Nothing Then ex.Response.Close()

                    ' Same case-sensitive checks and order as the 403 handling in
                    ' AuthenticateThreaded, mapped to AccountStatus values instead of response
                    ' flags.
                    If strResponseData.Contains("AccountDisabledException") Then
                        m_clsMXLogging.UpdateActivityLog(921519, "Exit", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)
                        Return AccountStatus.DISABLED

                    ElseIf strResponseData.Contains("AccountLockoutException") Then
                        m_clsMXLogging.UpdateActivityLog(921520, "Exit", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)
                        Return AccountStatus.ACCOUNT_LOCKED_OUT

                    ElseIf strResponseData.Contains("PasswordExpiredException") Then
                        m_clsMXLogging.UpdateActivityLog(921521, "Exit", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)
                        Return AccountStatus.PASSWORD_EXPIRED

                    ElseIf strResponseData.Contains("PasswordChangeRequiredException") Then
                        m_clsMXLogging.UpdateActivityLog(921522, "Exit", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)
                        Return AccountStatus.PASSWORD_CHANGE_REQUIRED

                    Else
                        m_clsMXLogging.UpdateActivityLog(921523, "Exit", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)
                        Return AccountStatus.UNKNOWN
                    End If

                Catch inner_ex As Exception
                    If ex.Response IsNot Nothing Then ex.Response.Close()
                    m_clsMXLogging.UpdateActivityLog(921524, "Check Account Status Error " & inner_ex.Message.ToString(), LoggingLevelEnum.ERROR_MSGS, inner_ex, 4)
                    m_clsMXLogging.UpdateActivityLog(921525, "Exit", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)
                    Return AccountStatus.UNKNOWN
                End Try
            Else
                ' No retry here: timeouts and other connection errors return UNKNOWN immediately.
                If ex.Response IsNot Nothing Then ex.Response.Close()
                m_clsMXLogging.UpdateActivityLog(921526, "Exit", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)
                Return AccountStatus.UNKNOWN
            End If
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(921527, "Check Account Status Error " & ex.Message.ToString(), LoggingLevelEnum.ERROR_MSGS, ex, 4)
            m_clsMXLogging.UpdateActivityLog(921528, "Exit", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)
            Return AccountStatus.UNKNOWN
        End Try

    End Function

#End Region

#Region "Change Password Support"
    ''' <summary>
    ''' True only means the worker thread started. The outcome of the change itself is not reflected
    ''' in this return value.
    ''' </summary>
    Public Function ChangePassword(ByVal v_strUserID As String,
                                   ByVal v_strCurrentPassword As String,
                                   ByVal v_strNewPassword As String) As Boolean

        m_clsMXLogging.UpdateActivityLog(920114, "Enter", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)

        Try
            ' The lambda captures the three arguments, so the thread works with the values passed
            ' to this call.
            Dim thrChangePassword As New Thread(Sub() ChangePasswordThreaded(v_strUserID, v_strCurrentPassword, v_strNewPassword))
            thrChangePassword.Start()

            m_clsMXLogging.UpdateActivityLog(920115, "Exit", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)
            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(920116, "Error occurred While starting change password thread. " & ex.Message.ToString(), LoggingLevelEnum.ERROR_MSGS, ex, 4)
            m_clsMXLogging.UpdateActivityLog(920362, "Exit", LoggingLevelEnum.DETAILED_INFO_MSGS, 4)
            Return False
        End Try

    End Function
#End Region

End Class
