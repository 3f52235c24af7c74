Imports System.Net
Imports System.Text
Imports System.Threading

''' <summary>Account settings of clsCommunicationInterface against the dictation service stand-in.</summary>
Public Class SettingsTests
    Private Const User As String = "settingsuser", Password As String = "Settings#2024"

    ''' <summary>LoadSettings, waiting for LoadSettingsCompleted.</summary>
    Friend Shared Function Load(clsClient As clsCommunicationInterface) As clsCommunicationInterface
        ' The handler is added before LoadSettings is called so that an early completion still
        ' sets the event. The first event argument is taken as the outcome and asserted only after
        ' the handler is removed. The client is returned so that calls can chain, as in
        ' Load(SignIn(...)).
        Dim evtDone As New ManualResetEvent(False)
        Dim blnOk As Boolean
        Dim delDone As clsCommunicationInterface.LoadSettingsCompletedEventHandler = Sub(b, n, e)
                                                                                         blnOk = b
                                                                                         evtDone.Set()
                                                                                     End Sub
        AddHandler clsClient.LoadSettingsCompleted, delDone
        Assert.True(clsClient.LoadSettings())
        Assert.True(evtDone.WaitOne(30000), "LoadSettingsCompleted was not raised")
        RemoveHandler clsClient.LoadSettingsCompleted, delDone
        Assert.True(blnOk)
        Return clsClient
    End Function

    Friend Shared Sub Save(clsClient As clsCommunicationInterface)
        ' blnOk is nullable and there is no wait here, so the assertion passes only if
        ' SaveSettingsCompleted has already been raised with True by the time SaveSettings
        ' returns. If it was never raised, blnOk stays Nothing and Assert.True fails.
        Dim blnOk As Boolean?
        Dim delDone As clsCommunicationInterface.SaveSettingsCompletedEventHandler = Sub(b, n, e, m) blnOk = b
        AddHandler clsClient.SaveSettingsCompleted, delDone
        Assert.True(clsClient.SaveSettings(True))
        RemoveHandler clsClient.SaveSettingsCompleted, delDone
        Assert.True(blnOk)
    End Sub

    <Fact>
    Public Sub LoadAndReadSettings()
        Dim clsClient = Load(SignIn(User, Password))
        ' The account sees its organizations' properties (group A's notification text here).
        Assert.Contains("Welcome", clsClient.GetSetting("groupmotd", ""))
        ' A key the account does not have gives back the supplied default.
        Assert.Equal("none", clsClient.GetSetting("no such setting", "none"))
        ' Assert.Same shows that both methods return one and the same dictionary object, not two
        ' copies.
        Assert.Same(clsClient.GetSettingList(), clsClient.ListSettings())
        Assert.True(clsClient.ListSettings().ContainsKey("lastLogin"))
    End Sub

    <Fact>
    Public Sub SaveOnlyChangedSettingsAndDelete()
        ' Eight hex characters per run keep values from earlier runs from passing the assertions.
        Dim strRun = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim clsSecond = Load(SignIn(User, Password))
        clsSecond.UpdateSetting("otherSetting", "first " & strRun)
        Save(clsSecond)
        ' clsFirst is loaded after the first save, so its copy of otherSetting says "first" and
        ' goes stale once clsSecond saves "second" below. The third client seeing "second" shows
        ' that clsFirst's save sent only the key it changed.
        Dim clsFirst = Load(SignIn(User, Password))
        ' Keys and values with XML's special characters arrive as written.
        Dim strKey = "<key> & ""quoted"""
        Dim strValue = "<b>" & strRun & "</b> & 'more'"
        clsSecond.UpdateSetting("otherSetting", "second " & strRun)
        Save(clsSecond)
        clsFirst.UpdateSetting(strKey, strValue)
        Save(clsFirst)
        Dim clsThird = Load(SignIn(User, Password))
        Assert.Equal(strValue, clsThird.GetSetting(strKey, ""))
        ' The first client's stale copy of otherSetting was not sent over the second's value.
        Assert.Equal("second " & strRun, clsThird.GetSetting("otherSetting", ""))
        ' Deleting succeeds once. A second delete of the same key returns False, and a reload of
        ' another client confirms the key is gone on the service.
        Assert.True(clsThird.DeleteSetting("otherSetting"))
        Assert.Equal("gone", clsThird.GetSetting("otherSetting", "gone"))
        Assert.False(clsThird.DeleteSetting("otherSetting"))
        Assert.Equal("gone", Load(clsSecond).GetSetting("otherSetting", "gone"))
    End Sub
End Class

''' <summary>Notifications, diagnostics requests and log upload against the dictation service stand-in.</summary>
Public Class NotificationTests
    Private Const User As String = "notesuser", Password As String = "Notes#2024"

    <Fact>
    Public Sub BuildReadAndMarkNotifications()
        ' The id changes on every run and stays below one billion, for example ticks ending in
        ' 123456789 give 123456789. It is compared as a Long and as a string below.
        Dim lngID = Date.UtcNow.Ticks Mod 1000000000L
        Dim clsAuthor = SettingsTests.Load(SignIn(User, Password))
        clsAuthor.UpdateSetting("groupmotd", "<properties><entry key=""" & lngID & """>&lt;i&gt;group note&lt;/i&gt;</entry></properties>")
        SettingsTests.Save(clsAuthor)
        ' A separate client is loaded after the save so that the notification is built from the
        ' service's copy, not the author's.
        Dim clsClient = SettingsTests.Load(SignIn(User, Password))
        Assert.True(clsClient.BuildAccountNotifications())
        ' The count is a Short, and exactly one note is expected.
        Assert.Equal(1S, clsClient.AccountNotificationCount)
        Dim antNote = clsClient.GetNextNotification()
        Assert.Equal(lngID, antNote.lngID)
        Assert.Equal("<i>group note</i>", antNote.strNotificationHTML)
        ' Once the single note has been taken, GetNextNotification returns one whose lngID is 0.
        Assert.Equal(0L, clsClient.GetNextNotification().lngID)
        Assert.True(clsClient.MarkNotificationAsRead(lngID.ToString()))
        ' The service keeps it as read: it is no longer offered.
        clsClient = SettingsTests.Load(SignIn(User, Password))
        ' Marking as read is stored in the readNotifications setting, which holds the id as text.
        Assert.Contains(lngID.ToString(), clsClient.GetSetting("readNotifications", ""))
        clsClient.BuildAccountNotifications()
        Assert.Equal(0S, clsClient.AccountNotificationCount)
    End Sub

    <Fact>
    Public Sub DiagnosticRequestsAndLogUpload()
        ' The admin client turns both request flags on and saves. The new client below is not
        ' loaded, so the flags it reports come from GetDiagnosticLoggingAndNotificationRequest
        ' itself.
        Dim clsAdmin = SettingsTests.Load(SignIn(User, Password))
        clsAdmin.UpdateSetting("diagnosticMode", "true")
        clsAdmin.UpdateSetting("uploadClientLogMode", "true")
        SettingsTests.Save(clsAdmin)
        Dim clsClient = SignIn(User, Password)
        Assert.True(clsClient.GetDiagnosticLoggingAndNotificationRequest(False))
        Assert.True(clsClient.DiagnosticModeRequested)
        Assert.True(clsClient.UploadLogFileRequested)

        Dim strLog = Path.Combine(TestLog.Directory, "client.log")
        Dim bytLog = Encoding.UTF8.GetBytes("client log " & Guid.NewGuid().ToString())
        File.WriteAllBytes(strLog, bytLog)
        ' A successful upload clears UploadLogFileRequested on the client.
        Assert.True(clsClient.UploadLogFile(strLog))
        Assert.False(clsClient.UploadLogFileRequested)
        ' The log is fetched with a plain WebClient and Basic credentials, so the bytes are
        ' checked on the service independently of clsCommunicationInterface.
        Using wcService As New WebClient()
            wcService.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(User & ":" & Password)))
            Assert.Equal(bytLog, wcService.DownloadData(BaseUrl & "/SCVmcServices/rest/accounts/notesuser/logs/notesuser:client.log"))
        End Using

        ' Polling notices the service turning diagnostics off.
        Assert.True(clsClient.StartDiagnosticPolling(100))
        ' While polling runs every 100 ms, the admin switches diagnostics off. The loop checks
        ' every 50 ms and gives up after 15 s.
        clsAdmin.UpdateSetting("diagnosticMode", "false")
        SettingsTests.Save(clsAdmin)
        Dim swWatch = Stopwatch.StartNew()
        Do While clsClient.DiagnosticModeRequested AndAlso swWatch.ElapsedMilliseconds < 15000
            Thread.Sleep(50)
        Loop
        Assert.False(clsClient.DiagnosticModeRequested)
        Assert.True(clsClient.StopDiagnosticPolling())

        ' Only telling the service the log was sent: uploadClientLogMode goes back to false.
        Dim evtSaved As New ManualResetEvent(False)
        ' This handler is never removed. It only signals that the request call with True led to a
        ' settings save on this client.
        AddHandler clsClient.SaveSettingsCompleted, Sub(b, n, e, m) evtSaved.Set()
        Assert.True(clsClient.GetDiagnosticLoggingAndNotificationRequest(True))
        Assert.True(evtSaved.WaitOne(30000))
        ' clsAdmin is reloaded so that the value read is the service's, not its own earlier
        ' "true".
        Assert.Equal("false", SettingsTests.Load(clsAdmin).GetSetting("uploadClientLogMode", ""))
    End Sub
End Class
