Imports System.Threading
Imports Shortcut = PELREBEX.clsShortcutsAndFolders.clsShortcut

''' <summary>
''' The current user's shortcut jobs of clsCommunicationInterface against the dictation service stand-in:
''' what one client saves, a fresh sign-in reads back with LoadShortcutsAndFolders.
''' </summary>
Public Class ShortcutTests
    ''' <summary>
    ''' Credentials of the dictation account that most tests, and the matching tests, sign in with;
    ''' AddModifyDeleteAndRead checks that a reloaded personal shortcut reports this name as its
    ''' OwnerID, so the service must use the sign-in name as the owner id.
    ''' </summary>
    Friend Const User As String = "shortcutuser", Password As String = "Shortcut#2024"
    ''' <summary>
    ''' The administrator signs in to save and read shortcuts for organizations ("400", "300",
    ''' "401") and for other accounts, which the dictation account may not change.
    ''' </summary>
    Friend Const Admin As String = "shortcutadmin", AdminPassword As String = "ShortcutAdmin#2024"

    ''' <summary>A spoken form no other test or earlier run has used.</summary>
    Friend Shared Function Unique(strName As String) As String
        ' The result is "shortcut ", the name, a space and the first eight hex digits of a new
        ' GUID. Shortcuts persist on the service between runs, and a repeated spoken form is
        ' refused (412, or 0 from the Save calls), so each test needs fresh spoken forms.
        Return "shortcut " & strName & " " & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>LoadShortcutsAndFolders, checking the result it returns and the one LoadShortcutsAndFoldersCompleted carries.</summary>
    Friend Shared Sub Load(clsClient As clsCommunicationInterface)
        ' Nullable so that an event that never fires leaves Nothing, and xUnit's Assert.True on a
        ' Boolean? fails on Nothing as well as on False.
        Dim blnRaised As Boolean?
        ' Held in a variable so the same delegate can be removed afterwards; only the first
        ' argument, the success flag, is kept.
        Dim delDone As clsCommunicationInterface.LoadShortcutsAndFoldersCompletedEventHandler = Sub(b, d, e) blnRaised = b
        AddHandler clsClient.LoadShortcutsAndFoldersCompleted, delDone
        ' The handler is removed as soon as this call returns, so the event must be raised before
        ' then or blnRaised stays Nothing and the check below fails.
        Assert.True(clsClient.LoadShortcutsAndFolders())
        ' Removing it keeps later loads on the same client from writing into this closure.
        RemoveHandler clsClient.LoadShortcutsAndFoldersCompleted, delDone
        Assert.True(blnRaised)
    End Sub

    ''' <summary>
    ''' A new sign-in and load, so the checks read what the service stored rather than the calling
    ''' client's local list.
    ''' </summary>
    Friend Shared Function Reloaded() As clsCommunicationInterface
        Dim clsClient = SignIn(User, Password)
        Load(clsClient)
        Return clsClient
    End Function

    ''' <summary>
    ''' The defaults add a type 2 shortcut ("Insert" in TypesMapToServerTypes) with written form
    ''' "text" to the root folder. The call asserts success and a non-empty ID, and returns that ID.
    ''' </summary>
    Friend Shared Function Add(clsClient As clsCommunicationInterface, strSpoken As String, Optional strWritten As String = "text", Optional shtType As Short = 2, Optional strFolder As String = "") As String
        Dim udtResult = clsClient.ShortcutAdd(strSpoken, strWritten, shtType, "", strFolder, "desc", "notes", "user", New List(Of clsCommunicationInterface.clsShortcutAlternate), True, True, True, "")
        Assert.True(udtResult.blnSuccess)
        Assert.NotEqual("", udtResult.strID)
        Return udtResult.strID
    End Function

    Private Shared Function Find(clsClient As clsCommunicationInterface, strSpoken As String) As Shortcut
        ' Exact, case-sensitive match on the spoken form, or Nothing when absent; tests use
        ' Nothing to prove a shortcut is gone.
        Return clsClient.ShortcutsGet().FirstOrDefault(Function(s) s.SpokenForm = strSpoken)
    End Function

    <Fact>
    Public Sub AddModifyDeleteAndRead()
        Dim clsClient = SignIn(User, Password)
        Load(clsClient)
        Dim intChanged As Integer
        ' Interlocked makes the count exact even if the handler runs on a thread other than the
        ' test's.
        AddHandler clsClient.ShortcutChanged, Sub() Interlocked.Increment(intChanged)
        Dim strSpoken = Unique("normal exam")
        Dim strID = Add(clsClient, strSpoken, "The exam is normal.")
        ' The lookups work on the local list straight after Add, with no reload.
        Assert.Equal(strID, clsClient.GetShortcutIDFromSpokenForm(strSpoken))
        Assert.Equal(strSpoken, clsClient.ShortcutsGetByID(strID).SpokenForm)
        ' ShortcutsGet hands out the same list instance the account shortcut class holds, not a
        ' copy.
        Assert.Same(clsClient.GetAccountShortcutClass().GetShortcuts(), clsClient.ShortcutsGet())
        ' The existence check ignores case: the upper-cased spoken form is still found.
        Assert.True(clsClient.ShortcutCheckIfSpokenFormExist(strSpoken.ToUpper()))
        Assert.True(clsClient.ShortcutCheckIfPersonalSpokenFormExist(strSpoken))

        ' A second shortcut with the same spoken form: the service answers 412 and the client reports failure.
        Dim udtDuplicate = clsClient.ShortcutAdd(strSpoken, "other", 2, "", "", "", "", "user", New List(Of clsCommunicationInterface.clsShortcutAlternate), True, True, True, "")
        ' Failure with blnWebException False means the refusal came back as an HTTP answer, not a
        ' transport error.
        Assert.False(udtDuplicate.blnSuccess)
        Assert.False(udtDuplicate.blnWebException)

        ' Renames the spoken form, and type 1 should read back as "Template"; the False flag is
        ' expected to surface as IsVoiceEnabled "False", a string.
        Dim udtModify = clsClient.ShortcutModify(strID, strSpoken & " two", "The exam is abnormal.", 1, "", "", "new desc", "new notes", True, False, New List(Of clsCommunicationInterface.clsShortcutAlternate), "")
        Assert.True(udtModify.blnSuccess)
        Dim clsFresh = Reloaded()
        Dim clsShortcut = Find(clsFresh, strSpoken & " two")
        Assert.Equal("The exam is abnormal.", clsShortcut.WrittenForm)
        Assert.Equal("Template", clsShortcut.ShortcutType)
        Assert.Equal("new desc", clsShortcut.Description)
        Assert.Equal("new notes", clsShortcut.InternalNotes)
        Assert.Equal("False", clsShortcut.IsVoiceEnabled)
        Assert.True(clsShortcut.IsUser)
        Assert.Equal(User, clsShortcut.OwnerID)
        ' The old spoken form is gone after reload, so Modify renamed the shortcut rather than
        ' adding a second one.
        Assert.Null(Find(clsFresh, strSpoken))

        Assert.True(clsClient.ShortcutDelete(strID).blnSuccess)
        ' An unknown spoken form yields "" rather than Nothing.
        Assert.Equal("", clsClient.GetShortcutIDFromSpokenForm(strSpoken & " two"))
        ' Three changes raised the event: the add, the modify and the delete. The refused
        ' duplicate add raised none, or the count would be 4.
        Assert.Equal(3, intChanged)
        Assert.Null(Find(Reloaded(), strSpoken & " two"))
    End Sub

    <Fact>
    Public Sub TypesMapToServerTypes()
        Dim clsClient = SignIn(User, Password)
        Dim strTag = Unique("type")
        Dim dicExpected As New Dictionary(Of Short, String)
        ' Each type code from 0 to 19 except 14 is added, 19 shortcuts in all.
        For shtType As Short = 0 To 19
            If shtType <> 14 Then
                Add(clsClient, strTag & " " & shtType, "text " & shtType, shtType)
                ' The expected server name by code: 0 HTML, 1 Template, 2 Insert, 3 to 5 Keyboard,
                ' 6 Open File, 7 Open Web, everything higher Workflow. For example, code 4 gives
                ' "Keyboard" and code 12 gives "Workflow".
                dicExpected(shtType) = If(shtType = 0, "HTML", If(shtType = 1, "Template", If(shtType = 2, "Insert", If(shtType <= 5, "Keyboard", If(shtType = 6, "Open File", If(shtType = 7, "Open Web", "Workflow"))))))
            End If
        Next
        ' The service keeps the type names; SearchUserShortcuts and the load leave HTML out.
        Dim lstSearch = clsClient.SearchUserShortcuts().Where(Function(s) s.SpokenForm.StartsWith(strTag)).ToList()
        ' The reload happens after all adds, so one load answers for every code.
        Dim clsFresh = Reloaded()
        For Each kv In dicExpected
            Dim strSpoken = strTag & " " & kv.Key
            Dim clsSearched = lstSearch.FirstOrDefault(Function(s) s.SpokenForm = strSpoken)
            Dim clsLoaded = Find(clsFresh, strSpoken)
            If kv.Key = 0 Then
                ' Code 0 (HTML) must be missing from both the search and the load.
                Assert.Null(clsSearched)
                Assert.Null(clsLoaded)
            Else
                ' A missing shortcut makes clsSearched Nothing, so this line throws and fails the
                ' test as surely as a wrong name would.
                Assert.Equal(kv.Value, clsSearched.QuickTypeName)
                Assert.Equal(kv.Value, clsLoaded.ShortcutType)
            End If
        Next
    End Sub

    <Fact>
    Public Sub AlternatesLinksAndFolderMembership()
        Dim clsClient = SignIn(User, Password)
        Load(clsClient)
        Dim strSpoken = Unique("chest")
        ' Only the folder's ID is kept; the new shortcut is placed in it.
        Dim strFolder = clsClient.ShortcutFolderAdd(Unique("folder"), "mine").strID
        Assert.NotEqual("", strFolder)
        ' The written form carries markup the service splits off: each alternate is "visible;name"
        ' separated by "|", and the Links section holds the link target. Only "Chest clear." is
        ' plain text.
        Dim strWritten = "Chest clear.<AlternateSpokenForms>True;" & strSpoken & " alt|False;" & strSpoken & " hidden</AlternateSpokenForms><Links>" & strSpoken & " target</Links>"
        Dim strID = Add(clsClient, strSpoken, strWritten, 2, strFolder)

        Dim clsFresh = Reloaded()
        Dim clsShortcut = Find(clsFresh, strSpoken)
        ' Sorting by length puts the root folder "0" before the longer folder ID, so the shortcut
        ' belongs to both the root and the new folder.
        Assert.Equal({"0", strFolder}, clsShortcut.FolderIn.OrderBy(Function(s) s.Length).ToArray())
        ' Alternates keep their order and names; the flags below give True for "alt" and False for
        ' "hidden".
        Assert.Equal({strSpoken & " alt", strSpoken & " hidden"}, clsShortcut.Alternates.Select(Function(a) a.name).ToArray())
        Assert.Equal({True, False}, clsShortcut.Alternates.Select(Function(a) a.visible).ToArray())
        Assert.Equal(strSpoken & " target", clsShortcut.Links)
        ' A hidden alternate still counts as an existing spoken form, and the check ignores case.
        Assert.True(clsFresh.ShortcutCheckIfSpokenFormExist(strSpoken & " HIDDEN"))
        ' Alternates of a personal shortcut count as personal spoken forms.
        Assert.True(clsFresh.ShortcutCheckIfPersonalSpokenFormExist(strSpoken & " alt"))
    End Sub

    <Fact>
    Public Sub Favorites()
        Dim clsClient = SignIn(User, Password)
        Load(clsClient)
        Dim strSpoken = Unique("favorite")
        Dim strID = Add(clsClient, strSpoken)
        Assert.True(clsClient.SetShortcutAsFavoriteToNVOQ(strID).blnSuccess)
        ' The local copy is updated at once; the reload on the next line shows the service stored
        ' it too. Here the flag reads "true" in lower case.
        Assert.Equal("true", clsClient.ShortcutsGetByID(strID).IsFavorite)
        Assert.Equal("true", Reloaded().ShortcutsGetByID(strID).IsFavorite)
        Assert.True(clsClient.RemoveShortcutAsFavoriteToNVOQ(strID).blnSuccess)
        Assert.Equal("false", Reloaded().ShortcutsGetByID(strID).IsFavorite)
        ' An unknown shortcut: the service answers 404 and the client reports failure.
        Assert.False(clsClient.SetShortcutAsFavoriteToNVOQ("999999").blnSuccess)
    End Sub

    <Fact>
    Public Sub OwnerPrecedenceOnLoad()
        Dim clsAdmin = SignIn(Admin, AdminPassword)
        Dim strSpoken = Unique("collide")
        ' The organization copy uses the upper-cased spoken form, so it collides with the personal
        ' one only if the load compares spoken forms without case.
        Dim intOrgID = clsAdmin.SaveOrganizationShortcut("400", strSpoken.ToUpper(), "organization text", "", "", "Group A", True, True, True, 0, 2, "", Nothing)
        Dim intOrgOnly = clsAdmin.SaveOrganizationShortcut("300", strSpoken & " division", "division text", "", "", "Stand-in Division", True, True, True, 0, 2, "", Nothing)
        ' The Save calls return 0 on failure, so a non-zero ID proves the organization shortcut
        ' exists.
        Assert.NotEqual(0, intOrgID)
        Dim clsClient = SignIn(User, Password)
        Dim strUserID = Add(clsClient, strSpoken, "user text")

        Dim clsFresh = Reloaded()
        ' On a collision the personal shortcut wins.
        Assert.Equal("user text", Find(clsFresh, strSpoken).WrittenForm)
        ' The losing organization shortcut is dropped entirely. ShortcutsGetByID gives back an
        ' empty shortcut with ID "" rather than Nothing for an unknown ID.
        Assert.Equal("", clsFresh.ShortcutsGetByID(CStr(intOrgID)).ID)
        Dim clsOrg = clsFresh.ShortcutsGetByID(CStr(intOrgOnly))
        ' The non-colliding division shortcut still loads, marked as organization-owned, with the
        ' division as owner.
        Assert.False(clsOrg.IsUser)
        Assert.Equal("Organization", clsOrg.Category)
        Assert.Equal("300", clsOrg.OwnerID)
        ' Only the personal copy counts as personal.
        Assert.True(clsFresh.ShortcutCheckIfSpokenFormExist(strSpoken & " division"))
        Assert.False(clsFresh.ShortcutCheckIfPersonalSpokenFormExist(strSpoken & " division"))
    End Sub

    <Fact>
    Public Sub LoadForAdminWithNoDictation()
        Dim clsAdmin = SignIn(Admin, AdminPassword)
        Dim strSpoken = Unique("admin load")
        Dim intGroup = clsAdmin.SaveOrganizationShortcut("400", strSpoken, "group text", "", "", "Group A", True, True, True, 0, 6, "", Nothing)
        Dim intDivision = clsAdmin.SaveOrganizationShortcut("300", strSpoken & " division", "division text", "", "", "Stand-in Division", True, True, True, 0, 2, "", Nothing)
        Dim intOwn = clsAdmin.SaveUserShortcut(Admin, strSpoken & " own", "own text", "", "", "", True, True, True, 0, 3, "", Nothing)
        ' The admin's load takes the group reached by the first child at each level (400) and the admin's own shortcuts.
        Load(clsAdmin)
        ' Saved as type 6, read back as "Open File".
        Assert.Equal("Open File", clsAdmin.ShortcutsGetByID(CStr(intGroup)).ShortcutType)
        Assert.False(clsAdmin.ShortcutsGetByID(CStr(intGroup)).IsUser)
        ' The division "300" is not reached by this load, so its shortcut is absent.
        Assert.Equal("", clsAdmin.ShortcutsGetByID(CStr(intDivision)).ID)
        Assert.True(clsAdmin.ShortcutsGetByID(CStr(intOwn)).IsUser)
        ' Saved as type 3, read back as "Keyboard".
        Assert.Equal("Keyboard", clsAdmin.ShortcutsGetByID(CStr(intOwn)).ShortcutType)
    End Sub

    <Fact>
    Public Sub QuickKeysAndConversion()
        ' A client that has not signed in, since quick keys and conversion are checked locally.
        Dim clsClient As New clsCommunicationInterface()
        ' As the cases show, one word gives its first two letters and its last ("Le" + "r"), three
        ' words give their initials with doubled spaces ignored ("Nce"), and a hyphen is dropped
        ' ("x-ray" gives "xr" + "y").
        Assert.Equal("Ler", clsClient.AutoGenerateQuickKeys("Letter"))
        Assert.Equal("Chx", clsClient.AutoGenerateQuickKeys("Chest x"))
        Assert.Equal("Apa", clsClient.AutoGenerateQuickKeys("Ab pain"))
        Assert.Equal("Nce", clsClient.AutoGenerateQuickKeys("Normal  chest exam"))
        Assert.Equal("xry", clsClient.AutoGenerateQuickKeys("x-ray"))
        Assert.Equal("", clsClient.AutoGenerateQuickKeys("a-b"))
        Assert.Equal("", clsClient.AutoGenerateQuickKeys("12lead"))
        Assert.Equal("1le", clsClient.AutoGenerateQuickKeys("1 lead ecg"))

        ' The second argument False marks an organization shortcut; the numeric id 7 becomes the
        ' string "7".
        Dim clsOld = clsClient.ConvertNewShortcutToOld(New clsCommunicationInterface.clsOrganizationShortcut With {
            .id = 7, .spokenForm = "s", .writtenForm = "w", .quickTypeName = "Open Web", .favorite = True, .ownerId = "400"}, False)
        Assert.Equal("7", clsOld.ID)
        Assert.Equal("Open Web", clsOld.ShortcutType)
        Assert.Equal("Organization", clsOld.Category)
        Assert.False(clsOld.IsUser)
        ' A True favorite becomes "True" with a capital here, unlike the lower-case "true" that
        ' Favorites reads from a load.
        Assert.Equal("True", clsOld.IsFavorite)
        ' Passing True makes the converted shortcut personal even with no other fields set.
        Assert.True(clsClient.ConvertNewShortcutToOld(New clsCommunicationInterface.clsOrganizationShortcut With {.id = 8}, True).IsUser)
    End Sub

    <Fact>
    Public Sub OrganizationShortcuts()
        Dim clsAdmin = SignIn(Admin, AdminPassword)
        Dim strSpoken = Unique("org")
        ' Saved as type 7, which reads back as "Open Web" below.
        Dim intID = clsAdmin.SaveOrganizationShortcut("400", strSpoken, "group text", "d", "args", "Group A", True, True, True, 0, 7, "n", Nothing)
        Dim intDivision = clsAdmin.SaveOrganizationShortcut("300", strSpoken & " division", "division text", "", "", "Stand-in Division", True, True, True, 0, 1, "", Nothing)
        Assert.NotEqual(0, intID)
        ' The same spoken form twice in one organization is refused.
        Assert.Equal(0, clsAdmin.SaveOrganizationShortcut("400", strSpoken, "again", "", "", "Group A", True, True, True, 0, 2, "", Nothing))

        Dim objShortcut = clsAdmin.GetOrganizationShortcut("400", intID)
        Assert.Equal("group text", objShortcut.writtenForm)
        Assert.Equal("Open Web", objShortcut.quickTypeName)
        Assert.Equal("organization", objShortcut.ownerType)
        Assert.Equal("400", objShortcut.ownerId)
        ' The update changes the type to 2, so the search at the end reports "Insert".
        Assert.True(clsAdmin.UpdateOrganizationShortcut("400", intID, strSpoken, "changed text", "d2", "args", "Group A", True, False, True, 0, 2, "n2", Nothing))
        Assert.Equal("changed text", clsAdmin.GetOrganizationShortcut("400", intID).writtenForm)
        Dim lstHistory = clsAdmin.GetOrganizationShortcutHistory("400", intID)
        ' Each save adds one history version: the create is version 1 and the update version 2.
        Assert.Equal({1, 2}, lstHistory.Select(Function(v) v.version).ToArray())
        Assert.Equal({"group text", "changed text"}, lstHistory.Select(Function(v) v.writtenForm).ToArray())
        Assert.Equal(Admin, lstHistory(1).actorUsername)
        ' The update's timestamp must lie within five minutes of the test clock, which tolerates
        ' clock skew between client and service.
        Assert.True(Math.Abs((lstHistory(1).TimestampUtc - DateTime.UtcNow).TotalMinutes) < 5)

        ' Levels: only the group, the group and those above it, the division and those below it.
        Dim Has = Function(lst As List(Of clsCommunicationInterface.clsOrganizationShortcut), i As Integer) lst.Any(Function(s) s.id = i)
        ' "only" lists the group's own shortcuts, so the division shortcut is excluded.
        Dim lstOnly = clsAdmin.GetOrganizationShortcuts("400", clsCommunicationInterface.OrganizationLevel.only)
        Assert.True(Has(lstOnly, intID) And Not Has(lstOnly, intDivision))
        ' Starts as True so the assertion proves the call clears the flag on success.
        Dim blnFailure As Boolean = True
        Dim lstAbove = clsAdmin.GetOrganizationShortcuts("400", clsCommunicationInterface.OrganizationLevel.above, blnFailure)
        Assert.False(blnFailure)
        ' From group 400, "above" reaches division 300, and "below" from 300 reaches 400 in turn.
        Assert.True(Has(lstAbove, intID) And Has(lstAbove, intDivision))
        Dim lstBelow = clsAdmin.GetOrganizationShortcuts("300", clsCommunicationInterface.OrganizationLevel.below)
        Assert.True(Has(lstBelow, intID) And Has(lstBelow, intDivision))
        ' Group 401 does not lie on 400's path, so 400's shortcut is not above it.
        Assert.False(Has(clsAdmin.GetOrganizationShortcuts("401", clsCommunicationInterface.OrganizationLevel.above), intID))

        Dim lstSearch = clsAdmin.SearchOrganizationShortcuts("400", clsCommunicationInterface.OrganizationLevel.only, True)
        Assert.Equal("changed text", lstSearch.Single(Function(s) s.SpokenForm = strSpoken).WrittenForm)
        Assert.Equal("Insert", clsAdmin.SearchOrganizationShortcuts("400", clsCommunicationInterface.OrganizationLevel.above, False).Single(Function(s) s.SpokenForm = strSpoken).QuickTypeName)

        Assert.True(clsAdmin.DeleteOrganizationShortcut("400", intID))
        Assert.False(Has(clsAdmin.GetOrganizationShortcuts("400", clsCommunicationInterface.OrganizationLevel.only), intID))
        ' A deleted shortcut reads back as Nothing.
        Assert.Null(clsAdmin.GetOrganizationShortcut("400", intID))
        ' A dictation user may read the organization's shortcuts but not change them.
        Dim clsUser = SignIn(User, Password)
        Assert.True(Has(clsUser.GetOrganizationShortcuts("300", clsCommunicationInterface.OrganizationLevel.only), intDivision))
        Assert.False(clsUser.DeleteOrganizationShortcut("300", intDivision))
    End Sub

    <Fact>
    Public Sub AccountShortcuts()
        Dim clsAdmin = SignIn(Admin, AdminPassword)
        ' Saved with mixed case, yet the service reports the owner id in lower case and the
        ' account signs in as "shortcutuser2".
        Const strAccount As String = "ShortcutUser2"
        Dim strSpoken = Unique("account")
        ' Type 8 reads back as "Workflow".
        Dim intID = clsAdmin.SaveUserShortcut(strAccount, strSpoken, "account text", "d", "", "", True, True, True, 0, 8, "n", Nothing)
        Assert.NotEqual(0, intID)
        ' A second shortcut with the same spoken form on the same account is refused with 0.
        Assert.Equal(0, clsAdmin.SaveUserShortcut(strAccount, strSpoken, "again", "", "", "", True, True, True, 0, 2, "", Nothing))
        Dim intGroup = clsAdmin.SaveOrganizationShortcut("401", strSpoken & " group", "group text", "", "", "Group B", True, True, True, 0, 2, "", Nothing)

        Dim objShortcut = clsAdmin.GetUserShortcut(strAccount, intID)
        Assert.Equal("Workflow", objShortcut.quickTypeName)
        Assert.Equal("user", objShortcut.ownerType)
        Assert.Equal("shortcutuser2", objShortcut.ownerId)
        Assert.True(clsAdmin.UpdateUserShortcut(strAccount, intID, strSpoken, "changed", "d", "", "shortcutuser2", True, True, False, 0, 8, "n", Nothing))
        ' The history keeps both written forms in save order.
        Assert.Equal({"account text", "changed"}, clsAdmin.GetUserShortcutHistory(strAccount, intID).Select(Function(v) v.writtenForm).ToArray())

        Assert.Equal("changed", clsAdmin.SearchAccountShortcuts(strAccount).Single(Function(s) s.SpokenForm = strSpoken).WrittenForm)
        Dim lstOnly = clsAdmin.GetUserShortcutList(strAccount, clsCommunicationInterface.OrganizationLevel.only)
        Assert.Contains(lstOnly, Function(s) s.id = intID)
        Assert.DoesNotContain(lstOnly, Function(s) s.id = intGroup)
        ' Group 401's shortcut shows up at the "above" level, so that group lies on the account's
        ' path.
        Assert.Contains(clsAdmin.GetUserShortcutList(strAccount, clsCommunicationInterface.OrganizationLevel.above), Function(s) s.id = intGroup)

        ' The account's own sign-in sees what the admin saved for it, but may not manage another account.
        Dim clsOwner = SignIn("shortcutuser2", "Shortcut#2025")
        Load(clsOwner)
        Assert.Equal("changed", clsOwner.ShortcutsGetByID(CStr(intID)).WrittenForm)
        Assert.True(clsOwner.ShortcutsGetByID(CStr(intID)).IsUser)
        ' An account may not save shortcuts into another account, so the call yields 0.
        Assert.Equal(0, clsOwner.SaveUserShortcut(User, Unique("not mine"), "w", "", "", "", True, True, True, 0, 2, "", Nothing))

        Assert.True(clsAdmin.DeleteUserShortcut(strAccount, intID))
        Assert.DoesNotContain(clsAdmin.GetUserShortcutList(strAccount, clsCommunicationInterface.OrganizationLevel.only), Function(s) s.id = intID)
    End Sub

    <Fact>
    Public Sub ChangeTracking()
        Dim clsClient = SignIn(User, Password)
        Load(clsClient)
        ' One second earlier than now, to allow for clock resolution.
        Dim datBefore = DateTime.UtcNow.AddSeconds(-1)
        Assert.True(clsClient.UpdateLastShortcutModifyTimeThreaded(True, "", "", clsCommunicationInterface.ShortcutModifyTimeType.Personal))
        Assert.True(clsClient.LastShortcutModifyTimePersonalLocal >= datBefore)
        Dim clsFresh = SignIn(User, Password)
        Assert.True(clsFresh.GetLastShortcutModifyValuesFromServer())
        ' Compared as millisecond strings, so the service must keep the stamp to the millisecond.
        Assert.Equal(clsClient.LastShortcutModifyTimePersonalLocal.ToString("yyyy-MM-dd HH:mm:ss.fff"), clsFresh.LastShortcutModifyTimePersonalDB.ToString("yyyy-MM-dd HH:mm:ss.fff"))
        ' The group's time lives in the organization's properties; members of the group see it (or a later stamp).
        Dim clsMember = SignIn("shortcutuser2", "Shortcut#2025")
        ' Group stamps take the organization ID ("401"), not a user name.
        Assert.True(clsMember.UpdateLastShortcutModifyTimeThreaded(False, "", "401", clsCommunicationInterface.ShortcutModifyTimeType.Group))
        Dim clsOther = SignIn("shortcutuser2", "Shortcut#2025")
        Assert.True(clsOther.GetLastShortcutModifyValuesFromServer())
        ' Another test may write a later stamp, so at least the local value is required, less 1 ms
        ' of rounding slack.
        Assert.True(clsOther.LastShortcutModifyTimeGroupDB >= clsMember.LastShortcutModifyTimeGroupLocal.AddMilliseconds(-1))
        clsOther.LogLastShortcutModifyTimeInfo()
        ' The log shows the group stamp in local time with milliseconds, so the expected text is
        ' converted the same way.
        Assert.True(WaitForLog("LastShortcutModifyTimeGroupDB:=" & clsOther.LastShortcutModifyTimeGroupDB.ToLocalTime.ToString("yyyy-MM-dd HH:mm:ss.fff")))
        ' The modify-time query asks for the user's shortcuts changed since the last load.
        Assert.True(clsClient.UpdateLastShortcutModifyTime(True, User, "", clsCommunicationInterface.ShortcutModifyTimeType.Personal))
    End Sub

    <Fact>
    Public Sub UsageIsRecorded()
        Dim clsClient = SignIn(User, Password)
        Dim strExternal = Guid.NewGuid().ToString("N")
        ' The handler fills the ByRef argument, which supplies the external ID sent with the usage
        ' record.
        AddHandler clsClient.GetExternalID, Sub(ByRef r As Object) r = strExternal
        ' A fresh UUID ensures the log line found below comes from this post, not from an earlier
        ' run.
        Dim strUuid = "shortcut-usage-" & Guid.NewGuid().ToString("N")
        Assert.True(clsClient.PostShortcutUsage(clsCommunicationInterface.ShortcutRecognitionType.SERVER, strUuid, "12", "34", "shortcut usage"))
        ' The service answers with the ids it recorded; the client logs that answer.
        Assert.True(WaitForLog("Shortcut usage status:={""success"":[""" & strUuid & """]"))
    End Sub

    ''' <summary>Waits up to 30 s for the test log to hold the text.</summary>
    Friend Shared Function WaitForLog(strText As String) As Boolean
        ' Polls for up to 30 seconds, checking at least once even if the deadline has passed.
        Dim datEnd = DateTime.Now.AddSeconds(30)
        Do
            ' FileShare.ReadWrite lets the read succeed while the logger still holds the file open
            ' for writing. Each pass reads the whole file again, so text written between passes is
            ' found.
            Using objStream As New FileStream(Path.Combine(Directory, "ActivityLog.log"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite), objReader As New StreamReader(objStream)
                If objReader.ReadToEnd().Contains(strText) Then Return True
            End Using
            ' 100 ms between passes keeps the polling from spinning.
            Thread.Sleep(100)
        Loop While DateTime.Now < datEnd
        Return False
    End Function
End Class
