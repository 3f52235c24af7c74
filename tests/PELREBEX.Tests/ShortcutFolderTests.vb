Imports Folder = PELREBEX.clsCommunicationInterface.clsFolderJSON

''' <summary>Shortcut folders of the current user, an organization and a named account, through the stand-in.</summary>
Public Class ShortcutFolderTests

    ''' <summary>
    ''' Each assertion on stored state uses ShortcutTests.Reloaded, a freshly loaded client, so
    ''' folder names and memberships come from the service, not from clsClient's local copies.
    ''' </summary>
    <Fact>
    Public Sub UserFolders()
        Dim clsClient = SignIn(ShortcutTests.User, ShortcutTests.Password)
        ShortcutTests.Load(clsClient)
        Dim strName = ShortcutTests.Unique("folder")
        Dim strA = clsClient.ShortcutFolderAdd(strName, "first").strID
        Dim strB = clsClient.ShortcutFolderAdd(strName & " b", "second").strID
        ' The upper-cased name still matches, so the name check ignores case.
        Assert.True(clsClient.ShortcutFolderCheckIfNameExist(strName.ToUpper()))
        ' A taken name: the service refuses it.
        Assert.False(clsClient.ShortcutFolderAdd(strName, "again").blnSuccess)
        Assert.True(clsClient.ShortcutFolderModify(strA, strName & " a", "renamed").blnSuccess)
        ' After the rename the old name is free again.
        Assert.False(clsClient.ShortcutFolderCheckIfNameExist(strName))

        Dim strID = ShortcutTests.Add(clsClient, ShortcutTests.Unique("in folder"))
        Assert.True(clsClient.ShortcutCopyToFolder(strID, strA).blnSuccess)
        ' Copying it there again is a 412 from the service.
        Assert.False(clsClient.ShortcutCopyToFolder(strID, strA).blnSuccess)
        Dim clsFresh = ShortcutTests.Reloaded()
        Dim clsFolder = clsFresh.ShortcutFoldersGet().Single(Function(f) f.ID = strA)
        Assert.Equal(strName & " a", clsFolder.FolderName)
        Assert.Equal("renamed", clsFolder.Description)
        Assert.True(clsFolder.IsUser)
        Assert.Contains(strA, clsFresh.ShortcutsGetByID(strID).FolderIn)

        clsClient.ShortcutMoveFromFolderToFolder(strID, strA, strB)
        clsFresh = ShortcutTests.Reloaded()
        Assert.Contains(strB, clsFresh.ShortcutsGetByID(strID).FolderIn)
        Assert.DoesNotContain(strA, clsFresh.ShortcutsGetByID(strID).FolderIn)
        ' A move whose copy fails (no such folder) leaves the shortcut where it was.
        Assert.False(clsClient.ShortcutMoveFromFolderToFolder(strID, strB, "999999").blnSuccess)
        Assert.Contains(strB, ShortcutTests.Reloaded().ShortcutsGetByID(strID).FolderIn)

        ' After the shortcut leaves B and folder A is deleted, its FolderIn holds only "0".
        ' Deleting A also frees the name " a".
        Assert.True(clsClient.ShortcutDeleteFromFolder(strID, strB).blnSuccess)
        Assert.True(clsClient.ShortcutFolderDelete(strA).blnSuccess)
        Assert.False(clsClient.ShortcutFolderCheckIfNameExist(strName & " a"))
        clsFresh = ShortcutTests.Reloaded()
        Assert.Equal({"0"}, clsFresh.ShortcutsGetByID(strID).FolderIn)
        Assert.DoesNotContain(clsFresh.ShortcutFoldersGet(), Function(f) f.ID = strA)
    End Sub

    <Fact>
    Public Sub OrganizationFolders()
        Dim clsAdmin = SignIn(ShortcutTests.Admin, ShortcutTests.AdminPassword)
        Dim strName = ShortcutTests.Unique("org folder")
        Dim udtAdd = clsAdmin.OrganizationFolderAdd(strName, "group folder", "400")
        Assert.True(udtAdd.blnSuccess)
        Dim udtAgain = clsAdmin.OrganizationFolderAdd(strName, "", "400")
        Assert.True(udtAgain.blnNameAlreadyExist)
        Dim strDivision = clsAdmin.OrganizationFolderAdd(strName & " division", "", "300").strID
        Assert.True(clsAdmin.OrganizationFolderModify(strDivision, strName, "", "300", New List(Of String)).blnSuccess)
        Assert.True(clsAdmin.OrganizationFolderModify(udtAdd.strID, strName & " x", "changed", "400", New List(Of String)).blnSuccess)
        Assert.True(clsAdmin.OrganizationFolderModify(strDivision, strName & " x", "", "300", New List(Of String)).blnSuccess)
        Assert.True(clsAdmin.OrganizationFolderAdd(strName & " y", "", "400").blnSuccess)
        Dim udtTaken = clsAdmin.OrganizationFolderModify(udtAdd.strID, strName & " y", "", "400", New List(Of String))
        Assert.True(udtTaken.blnNameAlreadyExist)

        ' The returned id is used as a string for the folder calls that follow.
        Dim intID = clsAdmin.SaveOrganizationShortcut("400", ShortcutTests.Unique("org in folder"), "w", "", "", "Group A", True, True, True, 0, 2, "", Nothing)
        Assert.True(clsAdmin.OrganizationShortcutCopyToFolder(CStr(intID), udtAdd.strID, "400").blnSuccess)
        Dim objFolder As Folder = clsAdmin.GetOrganizationFolders("400", False).Single(Function(f) f.folderId = udtAdd.strID)
        Assert.Equal(strName & " x", objFolder.name)
        Assert.Equal("changed", objFolder.description)
        Assert.Equal({CStr(intID)}, objFolder.shortcuts)
        ' With False the "300" listing leaves out the folder made under "400"; with True it
        ' includes it.
        Assert.DoesNotContain(clsAdmin.GetOrganizationFolders("300", False), Function(f) f.folderId = udtAdd.strID)
        Assert.Contains(clsAdmin.GetOrganizationFolders("300", True), Function(f) f.folderId = udtAdd.strID)

        ' The dictation user sees the group's folder and its shortcut, read-only.
        Dim clsUser = ShortcutTests.Reloaded()
        Dim clsFolder = clsUser.ShortcutFoldersGet().Single(Function(f) f.ID = udtAdd.strID)
        ' Seen from the dictation user, the organization folder is marked read-only and not the
        ' user's own, yet it still counts in the shortcut's FolderIn.
        Assert.True(clsFolder.ReadOnly)
        Assert.False(clsFolder.IsUser)
        Assert.Contains(udtAdd.strID, clsUser.ShortcutsGetByID(CStr(intID)).FolderIn)

        Assert.True(clsAdmin.OrganizationDeleteShortcutFromFolder(CStr(intID), udtAdd.strID, "400").blnSuccess)
        ' After removal the folder stays, with an empty shortcut list, until
        ' OrganizationFolderDelete removes it.
        Assert.Empty(clsAdmin.GetOrganizationFolders("400", False).Single(Function(f) f.folderId = udtAdd.strID).shortcuts)
        Assert.True(clsAdmin.OrganizationFolderDelete(udtAdd.strID, "400").blnSuccess)
        Assert.DoesNotContain(clsAdmin.GetOrganizationFolders("400", False), Function(f) f.folderId = udtAdd.strID)
    End Sub

    <Fact>
    Public Sub AccountFolders()
        Dim clsAdmin = SignIn(ShortcutTests.Admin, ShortcutTests.AdminPassword)
        Const strAccount As String = "ShortcutUser2"
        Dim strName = ShortcutTests.Unique("account folder")
        Dim udtAdd = clsAdmin.AccountFolderAdd(strName, "for shortcutuser2", strAccount)
        Assert.True(udtAdd.blnSuccess)
        Assert.True(clsAdmin.AccountFolderAdd(strName, "", strAccount).blnNameAlreadyExist)
        Dim strOther = clsAdmin.AccountFolderAdd(strName & " other", "", strAccount).strID
        Assert.True(clsAdmin.AccountFolderModify(strOther, strName, "", strAccount, New List(Of String)).blnNameAlreadyExist)

        Dim intID = clsAdmin.SaveUserShortcut(strAccount, ShortcutTests.Unique("account in folder"), "w", "", "", "", True, True, True, 0, 2, "", Nothing)
        ' A zero id would mean the save failed, so it is rejected before the id is used.
        Assert.NotEqual(0, intID)
        Assert.True(clsAdmin.AccountShortcutCopyToFolder(CStr(intID), udtAdd.strID, strAccount).blnSuccess)
        ' Copying the same shortcut into the same folder a second time is refused.
        Assert.False(clsAdmin.AccountShortcutCopyToFolder(CStr(intID), udtAdd.strID, strAccount).blnSuccess)
        Assert.True(clsAdmin.AccountFolderModify(strOther, strName & " renamed", "d", strAccount, New List(Of String) From {CStr(intID)}).blnSuccess)
        Dim lstFolders = clsAdmin.GetAccountFolders(strAccount)
        Assert.Equal({CStr(intID)}, lstFolders.Single(Function(f) f.folderId = udtAdd.strID).shortcuts)
        Assert.Equal(strName & " renamed", lstFolders.Single(Function(f) f.folderId = strOther).name)
        Assert.Equal({CStr(intID)}, lstFolders.Single(Function(f) f.folderId = strOther).shortcuts)

        ' Removing the shortcut from one folder leaves that folder empty but in place, until
        ' AccountFolderDelete removes it from the account's listing.
        Assert.True(clsAdmin.AccountDeleteShortcutFromFolder(CStr(intID), udtAdd.strID, strAccount).blnSuccess)
        Assert.Empty(clsAdmin.GetAccountFolders(strAccount).Single(Function(f) f.folderId = udtAdd.strID).shortcuts)
        Assert.True(clsAdmin.AccountFolderDelete(udtAdd.strID, strAccount).blnSuccess)
        Assert.DoesNotContain(clsAdmin.GetAccountFolders(strAccount), Function(f) f.folderId = udtAdd.strID)
    End Sub
End Class
