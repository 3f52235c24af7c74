Imports System.Threading
Imports Status = PELREBEX.clsCommunicationInterface.AccountStatus

''' <summary>Sign-in and account jobs of clsCommunicationInterface against the dictation service stand-in.</summary>
Public Class SignInTests
    ''' <summary>
    ''' PwUser is the account whose password the password tests change; PwOriginal is the password a
    ''' reset request gives it back, so every test that changes it starts and ends with a reset.
    ''' </summary>
    Private Const PwUser As String = "passworduser", PwOriginal As String = "Password#2024"

    ''' <summary>
    ''' Builds a client that is initialized but not signed in. The defaults give one retry 100 ms
    ''' apart; NetworkFailureIsRetried passes an unreachable URL, 2 retries and 400 ms so it can
    ''' time the waits.
    ''' </summary>
    Private Shared Function NewClient(Optional strUrl As String = BaseUrl, Optional bytRetries As Byte = 1, Optional intInterval As Integer = 100) As clsCommunicationInterface
        EnsureRunning()
        Dim clsClient As New clsCommunicationInterface()
        ' Initialize must return True here, so a setup failure fails the test at this point and
        ' not in a later call.
        Assert.True(clsClient.Initialize(strUrl, 15, TestLog.Directory, Logger, bytRetries, intInterval))
        Return clsClient
    End Function

    ''' <summary>
    ''' Signs in expecting a refusal and returns the response, so the caller can assert which flag
    ''' explains it. The key defaults to empty for the password-only callers.
    ''' </summary>
    Private Shared Function Refused(strUser As String, strPassword As String, Optional strApiKey As String = "") As clsCommunicationInterface.AuthenticationResponse
        Dim atrResponse As clsCommunicationInterface.AuthenticationResponse
        SignIn(strUser, strPassword, atrResponse, strApiKey)
        Assert.False(atrResponse.blnLoginSuccessful)
        Return atrResponse
    End Function

    ''' <summary>
    ''' ChangePassword only starts the change: it returned True even for the too weak password
    ''' below. The flags the tests check arrive in ChangePasswordCompleted, so this waits for that
    ''' event and returns its response.
    ''' </summary>
    Private Shared Function ChangePassword(clsClient As clsCommunicationInterface, strCurrent As String, strNew As String) As clsCommunicationInterface.PasswordChangeResponse
        ' Manual-reset, so a completion raised before WaitOne starts is still seen.
        Dim evtDone As New ManualResetEvent(False)
        Dim pcrResponse As clsCommunicationInterface.PasswordChangeResponse
        ' The handler stays attached after this returns, so a client used for several changes
        ' gains one handler per call; each sets only its own event and local.
        AddHandler clsClient.ChangePasswordCompleted, Sub(r)
                                                          pcrResponse = r
                                                          evtDone.Set()
                                                      End Sub
        Assert.True(clsClient.ChangePassword(PwUser, strCurrent, strNew))
        ' Thirty seconds bounds the wait, so a missing event fails with this message instead of
        ' hanging the run.
        Assert.True(evtDone.WaitOne(30000), "ChangePasswordCompleted was not raised")
        Return pcrResponse
    End Function

    <Fact>
    Public Sub AuthenticateWithPassword()
        Dim atrResponse As clsCommunicationInterface.AuthenticationResponse
        ' A successful sign-in fills the client's user, role, organization and name properties
        ' from the service's answer; they are checked below against the values expected for
        ' dictuser.
        Dim clsClient = SignIn("dictuser", "Dictate#2024", atrResponse)
        Assert.True(atrResponse.blnLoginSuccessful)
        Assert.False(atrResponse.blnIsAdmin)
        Assert.True(atrResponse.blnPasswordExpirationDisabled)
        Assert.Equal("Strong", atrResponse.strPasswordStrength)
        Assert.Equal("dictuser", clsClient.UserID)
        Assert.Equal("400", clsClient.UserRoles.dictation)
        Assert.Equal("tenant", clsClient.UserOrganization.level)
        Assert.Equal({"Stand-in Tenant", "Stand-in Company", "Stand-in Division", "300", "Group A"},
                     {clsClient.TenantName, clsClient.CompanyName, clsClient.DivisionName, clsClient.DivisionID, clsClient.GroupName})
        ' The client's time from the service must be within one minute of Date.Now either way, so
        ' a wrong offset fails here.
        Assert.InRange(clsClient.LocalTimeBasedOnServer, Date.Now.AddMinutes(-1), Date.Now.AddMinutes(1))
        Assert.True(clsClient.TestAuthentication("dictuser", "Dictate#2024"))
        ' After DeInitialize the client no longer gives settings: GetSettingList returns Nothing
        ' instead of the user's list.
        Assert.True(clsClient.DeInitialize())
        Assert.Null(clsClient.GetSettingList())
    End Sub

    <Fact>
    Public Sub AuthenticateWithApiKey()
        Dim atrResponse As clsCommunicationInterface.AuthenticationResponse
        ' An API key with an empty password is enough to sign the account in.
        Dim clsClient = SignIn("settingsuser", "", atrResponse, "settingsuser-apikey-0006")
        Assert.True(atrResponse.blnLoginSuccessful)
        ' Later calls carry the key: the account status check passes without a password.
        Assert.Equal(Status.OK, clsClient.CheckAccountStatus())
        Assert.True(clsClient.TestAuthentication("settingsuser", ""))
        ' A wrong key is reported as unauthorized, while an expired key has its own flag, so
        ' callers can tell the two apart.
        Assert.True(Refused("settingsuser", "", "wrong-key").blnUnauthorized)
        Assert.True(Refused("keyexpireduser", "", "expired-apikey-0003").blnAPIKeyExpired)
    End Sub

    <Fact>
    Public Sub SignInRefusals()
        ' A wrong password and an unknown user both give blnUnauthorized, so the response does not
        ' say which one was wrong.
        Assert.True(Refused("settingsuser", "wrong").blnUnauthorized)
        Assert.True(Refused("nosuchuser", "x").blnUnauthorized)
        ' Disabled, locked and expired accounts are refused even with the right password, and each
        ' sets its own flag.
        Assert.True(Refused("disableduser", "Disabled#2024").blnDisabledAccount)
        Assert.True(Refused("lockeduser", "Locked#2024").blnLockedFromToManyLoginAttempts)
        Assert.True(Refused("expireduser", "Expired#2024").blnPasswordExpired)
        ' A password about to expire: signed in, with the days left and the warning period.
        Dim atrResponse As clsCommunicationInterface.AuthenticationResponse
        SignIn("expiringuser", "Expiring#2024", atrResponse)
        Assert.True(atrResponse.blnLoginSuccessful)
        ' The days left may be 9 or 10, while the notification period must be exactly 14.
        Assert.InRange(atrResponse.shtDaysRemainingBeforePasswordExpiration, 9S, 10S)
        Assert.Equal(14S, atrResponse.shtExpriationNotificationDays)
        ' TestAuthentication checks without keeping the credentials.
        Dim clsClient = NewClient()
        Assert.True(clsClient.TestAuthentication("settingsuser", "Settings#2024"))
        Assert.False(clsClient.TestAuthentication("settingsuser", "wrong"))
        ' A locked account fails the check even with its right password.
        Assert.False(clsClient.TestAuthentication("lockeduser", "Locked#2024"))
        Assert.Null(clsClient.UserID)
    End Sub

    <Fact>
    Public Sub NetworkFailureIsRetried()
        ' Nothing listens on port 9: each attempt fails at once, and the client waits between its retries.
        Dim clsClient = NewClient("https://localhost:9", 2, 400)
        ' With 2 retries 400 ms apart, the lower bound of 800 ms (2 × 400) shows the client waited
        ' between attempts; 20 s only guards against a hang.
        Dim swWatch = Stopwatch.StartNew()
        Assert.False(clsClient.TestAuthentication("settingsuser", "Settings#2024"))
        Assert.InRange(swWatch.ElapsedMilliseconds, 800L, 20000L)
        Dim evtDone As New ManualResetEvent(False)
        Dim atrResponse As clsCommunicationInterface.AuthenticationResponse
        AddHandler clsClient.AuthenticationCompleted, Sub(r)
                                                          atrResponse = r
                                                          evtDone.Set()
                                                      End Sub
        ' Authenticate reports through AuthenticationCompleted. Its response must mark a failed
        ' connection to the host, not a refusal.
        clsClient.Authenticate("settingsuser", "Settings#2024")
        Assert.True(evtDone.WaitOne(30000))
        Assert.True(atrResponse.blnConnectionToHostFailed)
    End Sub

    <Fact>
    Public Sub AccountStatusLockoutAndEnableAccount()
        Dim clsAdmin = SignIn("orgadmin", "OrgAdmin#2024")
        ' Enabling the account first clears any lockout an earlier run left, so the sign-in below
        ' can succeed.
        Assert.True(clsAdmin.EnableAccount("lockoutuser"))
        Dim clsClient = SignIn("lockoutuser", "Lockout#2024")
        Assert.Equal(Status.OK, clsClient.CheckAccountStatus())
        ' Three wrong passwords lock the account (the stand-in's settings for lockoutuser).
        Dim clsOther = NewClient()
        ' The wrong passwords come from a second client, so clsClient keeps its session; the
        ' lockout still reaches clsClient, so the service counts the attempts against the account.
        For i = 1 To 3
            Assert.False(clsOther.TestAuthentication("lockoutuser", "wrong"))
        Next
        Assert.Equal(Status.ACCOUNT_LOCKED_OUT, clsClient.CheckAccountStatus())
        Assert.True(Refused("lockoutuser", "Lockout#2024").blnLockedFromToManyLoginAttempts)
        ' EnableAccount sends the fixed administrator account, whatever the signed-in user.
        Assert.True(clsAdmin.EnableAccount("lockoutuser"))
        Assert.Equal(Status.OK, clsClient.CheckAccountStatus())
        ' EnableAccount returns False for a user the service does not know.
        Assert.False(clsAdmin.EnableAccount("nosuchuser"))
    End Sub

    <Fact>
    Public Sub ChangePasswordAndReset()
        ' A reset first puts the account back on PwOriginal, whatever an earlier or failed run
        ' left.
        Assert.True(NewClient().RequestUserPasswordReset(PwUser, ""))
        Dim clsClient = SignIn(PwUser, PwOriginal)
        ' A second session on the old password, used to show that other sessions see the change.
        Dim clsStale = SignIn(PwUser, PwOriginal)
        ' A too weak password is refused with its own flag, and the current password stays; the
        ' next change, made with PwOriginal, shows it.
        Assert.True(ChangePassword(clsClient, PwOriginal, "weak").blnPasswordNotStrongEnough)
        ' A new password each run, "Pw#" plus the first 10 hex digits of a GUID (13 characters),
        ' so it is never in the account's history; reusing PwOriginal below is refused as
        ' previously used.
        Dim strNew = "Pw#" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Assert.True(ChangePassword(clsClient, PwOriginal, strNew).blnPasswordChangeSuccessful)
        ' On success the client keeps the new password, so its own status check passes, while the
        ' stale session gets INVALID_USERNAME_PASSWORD.
        Assert.Equal(strNew, clsClient.UserPassword)
        Assert.Equal(Status.OK, clsClient.CheckAccountStatus())
        Assert.Equal(Status.INVALID_USERNAME_PASSWORD, clsStale.CheckAccountStatus())
        SignIn(PwUser, strNew)
        Assert.True(ChangePassword(clsClient, strNew, PwOriginal).blnPasswordPreviouslyUsed)
        ' A wrong current password fails the change.
        Assert.False(ChangePassword(clsClient, "wrong", "Another#2024").blnPasswordChangeSuccessful)
        ' The stand-in answers a reset request (by e-mail address here) by restoring the password in its settings file.
        Assert.True(NewClient().RequestUserPasswordReset("", "passworduser@example.test"))
        SignIn(PwUser, PwOriginal)
        ' A reset request for an unknown user name returns False.
        Assert.False(NewClient().RequestUserPasswordReset("nosuchuser", ""))
    End Sub

    <Fact>
    Public Sub UnauthorizedStopsLaterCalls()
        ' A reset first, so PwOriginal signs in whatever an earlier run left.
        Assert.True(NewClient().RequestUserPasswordReset(PwUser, ""))
        Dim clsClient = SignIn(PwUser, PwOriginal)
        Dim evtUnauthorized As New ManualResetEvent(False)
        AddHandler clsClient.UnauthorizedException, Sub() evtUnauthorized.Set()
        ' The password changes elsewhere: the next call gets a 401 and raises UnauthorizedException.
        Assert.True(ChangePassword(SignIn(PwUser, PwOriginal), PwOriginal, "Pw#" & Guid.NewGuid().ToString("N").Substring(0, 10)).blnPasswordChangeSuccessful)
        ' The 401 raises UnauthorizedException before this call returns: the event is already set
        ' when it is checked with a zero wait.
        Assert.False(clsClient.MarkNotificationAsRead("1"))
        Assert.True(evtUnauthorized.WaitOne(0))
        ' Once the password is good again, this client still makes no calls; a new sign-in does.
        Assert.True(NewClient().RequestUserPasswordReset(PwUser, ""))
        Assert.False(clsClient.MarkNotificationAsRead("1"))
        ' In this state GetAdminAccountProperties gives an empty collection rather than failing.
        Assert.Empty(clsClient.GetAdminAccountProperties(PwUser))
        ' A fresh sign-in with the restored password works, so the refusal belongs only to the old
        ' client.
        Assert.True(SignIn(PwUser, PwOriginal).MarkNotificationAsRead("1"))
    End Sub

    ' A call that meets the 401 reports failure, not the success it assumed before asking.
    <Fact>
    Public Sub UnauthorizedCallsReportFailure()
        Assert.True(NewClient().RequestUserPasswordReset(PwUser, ""))
        ' Six sessions are signed in before the change, one for each call below, because after its
        ' first 401 a client makes no further calls.
        Dim lstClients = Enumerable.Range(0, 6).Select(Function(i) SignIn(PwUser, PwOriginal)).ToList()
        Assert.True(ChangePassword(SignIn(PwUser, PwOriginal), PwOriginal, "Pw#" & Guid.NewGuid().ToString("N").Substring(0, 10)).blnPasswordChangeSuccessful)
        ' Each call returns a result with blnSuccess; each must be False after the 401.
        Assert.False(lstClients(0).ShortcutFolderAdd("unauthorized folder", "").blnSuccess)
        Assert.False(lstClients(1).ShortcutFolderDelete("1").blnSuccess)
        Assert.False(lstClients(2).ShortcutDelete("1").blnSuccess)
        Assert.False(lstClients(3).AccountFolderAdd("unauthorized folder", "", PwUser).blnSuccess)
        Assert.False(lstClients(4).AccountShortcutCopyToFolder("1", "1", PwUser).blnSuccess)
        Assert.False(lstClients(5).VocabularyAdd("Unauthorized", "unauthorized").blnSuccess)
        ' Restores PwOriginal for the other tests that sign in as this account.
        Assert.True(NewClient().RequestUserPasswordReset(PwUser, ""))
    End Sub
End Class
