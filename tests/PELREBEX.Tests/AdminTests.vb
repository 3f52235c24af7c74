Imports System.Net

''' <summary>Administration jobs of clsCommunicationInterface against the dictation service stand-in.</summary>
Public Class AdminTests
    Private Const Admin As String = "orgadmin", AdminPassword As String = "OrgAdmin#2024"
    Private Const Member As String = "groupmember", MemberPassword As String = "Member#2024"

    ''' <summary>
    ''' Builds a value unique to each call: "admin " followed by the first eight hex digits of a new
    ''' GUID. A value left on the service by an earlier run therefore can't make a round-trip
    ''' equality check pass.
    ''' </summary>
    Private Shared Function Unique() As String
        Return "admin " & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    <Fact>
    Public Sub RolesFromSignIn()
        Dim atrResponse As clsCommunicationInterface.AuthenticationResponse
        Dim clsClient = SignIn(Admin, AdminPassword, atrResponse)
        Assert.True(atrResponse.blnIsAdmin)
        ' The two arrays pair by position. The organization admin is expected to hold exactly the
        ' customer-admin and no-dictation roles, and none of the other four flags.
        Assert.Equal({True, False, False, False, True, False},
                     {clsClient.IsAdminCustomerAdmin, clsClient.IsAdminReadOnly, clsClient.IsAdminShortcutDesigner, clsClient.IsAdminTranscriber, clsClient.IsAdminWithNoDictation, clsClient.IsTenantLevelAdmin})
        Assert.Equal({"Stand-in Tenant", "Stand-in Company", "Stand-in Division", "300", "Group A"},
                     {clsClient.TenantName, clsClient.CompanyName, clsClient.DivisionName, clsClient.DivisionID, clsClient.GroupName})
        ' Each further account is checked for the one role that sets it apart.
        Assert.True(SignIn("readonlyadmin", "ReadOnly#2024").IsAdminReadOnly)
        clsClient = SignIn("designer", "Designer#2024")
        Assert.True(clsClient.IsAdminShortcutDesigner)
        ' Unlike the organization admin, the shortcut designer still has dictation.
        Assert.False(clsClient.IsAdminWithNoDictation)
        Assert.True(SignIn("transcriber", "Transcribe#2024").IsAdminTranscriber)
        clsClient = SignIn("tenantadmin", "Tenant#2024")
        Assert.True(clsClient.IsTenantLevelAdmin)
        ' A tenant-level admin is expected to count as a customer admin as well.
        Assert.True(clsClient.IsAdminCustomerAdmin)
        clsClient = SignIn(Member, MemberPassword, atrResponse)
        Assert.False(atrResponse.blnIsAdmin)
        ' The three flags are joined with OrElse, so a single admin flag left on a plain member
        ' fails the test.
        Assert.False(clsClient.IsAdminCustomerAdmin OrElse clsClient.IsTenantLevelAdmin OrElse clsClient.IsAdminWithNoDictation)
    End Sub

    <Fact>
    Public Sub OrganizationStructure()
        Dim clsClient = SignIn(Admin, AdminPassword)
        ' The root id depends on who asks. The organization admin's tree starts at "200", the
        ' read-only admin's at "300", the tenant admin's at "100". Its grandchildren "400" and
        ' "401" are groups.
        Dim clsTree = clsClient.GetAdminOrganizationStructureAsClass()
        Assert.Equal("200", clsTree.id)
        Assert.Equal({"400", "401"}, clsTree.children(0).children.Select(Function(o) o.id))
        ' Same structure as a clsOrganizationItems tree, which carries Name and Level rather than
        ' the id-based shape.
        Dim clsTop As clsCommunicationInterface.clsOrganizationItems = clsClient.GetAdminOrganizationStructure()
        Assert.Equal("Stand-in Company", clsTop.Name)
        Assert.Equal("division", clsTop.children(0).Level)
        Assert.Equal("300", SignIn("readonlyadmin", "ReadOnly#2024").GetAdminOrganizationStructureAsClass().id)
        Assert.Equal("100", SignIn("tenantadmin", "Tenant#2024").GetAdminOrganizationStructureAsClass().id)
        ' The service refuses a user without an admin role (403), which the client passes on.
        Assert.Throws(Of WebException)(Sub() SignIn(Member, MemberPassword).GetAdminOrganizationStructureAsClass())
    End Sub

    <Fact>
    Public Sub AccountInformation()
        Dim clsClient = SignIn(Admin, AdminPassword)
        ' Single throws unless exactly one listed account has the member's username.
        Dim clsMember = clsClient.GetAdminAccountInformation().Single(Function(a) a.username = Member)
        Assert.Equal({"401", "401", "Group B", "Mia"}, {clsMember.groupIdentifier, clsMember.user_roles.dictation, clsMember.group, clsMember.firstName})
        ' Passing a group id narrows the list to that group. Assert.All then checks every account
        ' returned, so an account from another group fails the test.
        Dim lstGroup = clsClient.GetAdminAccountInformation("401")
        Assert.Contains(lstGroup, Function(a) a.username = Member)
        Assert.All(lstGroup, Sub(a) Assert.Equal("401", a.groupIdentifier))
    End Sub

    <Fact>
    Public Sub AccountPropertiesTrackChanges()
        ' A fresh note per run keeps a stale value on the service from satisfying the equality
        ' checks below.
        Dim strNote = Unique()
        Dim clsClient = SignIn(Admin, AdminPassword)
        ' Reading the member's properties loads them into the admin client. UpdateAdminSetting and
        ' SaveAdminAccountProperties then work on that loaded copy.
        Assert.Equal("en-US", clsClient.GetAdminAccountProperties(Member)("recognizerLocale"))
        ' The member changes memberColor after the admin read it; the admin saves only what it changed.
        Dim clsMember = SettingsTests.Load(SignIn(Member, MemberPassword))
        clsMember.UpdateSetting("memberColor", strNote)
        SettingsTests.Save(clsMember)
        ' The value mixes <, > and &, so the reads below show these characters are stored and
        ' returned unchanged.
        Assert.True(clsClient.UpdateAdminSetting("adminNote", "<" & strNote & "> & more"))
        Assert.Equal("<" & strNote & "> & more", clsClient.GetAdminSetting("adminNote", ""))
        Assert.True(clsClient.SaveAdminAccountProperties(Member))
        SettingsTests.Load(clsMember)
        Assert.Equal("<" & strNote & "> & more", clsMember.GetSetting("adminNote", ""))
        ' memberColor still holds the member's own change. This shows the admin's save sent only
        ' adminNote, not its older copy of every setting.
        Assert.Equal(strNote, clsMember.GetSetting("memberColor", ""))

        ' Entity text such as "&lt;" is expected back literally, not decoded.
        Assert.True(clsClient.SaveAdminMultipleAccountProperties(Member, New Dictionary(Of String, String) From {{"adminMulti", strNote}, {"adminText", "5 &lt; 6 &amp; R&D"}}))
        Assert.Equal(strNote, clsClient.GetAdminAccountProperties(Member)("adminMulti"))
        ' After a multiple save, the admin client's own settings read back the saved values as
        ' well.
        Assert.Equal("5 &lt; 6 &amp; R&D", clsClient.GetAdminSetting("adminText", ""))
        Assert.Equal(strNote, clsClient.GetAdminSetting("adminMulti", ""))
        ' An unknown account: the service answers 400; reading gives no settings (not the last account's), saving fails.
        Assert.Empty(clsClient.GetAdminAccountProperties("nosuchuser"))
        Assert.False(clsClient.SaveAdminMultipleAccountProperties("nosuchuser", New Dictionary(Of String, String) From {{"a", "b"}}))
        ' A save the service refuses keeps the change for the next save.
        Assert.True(clsClient.UpdateAdminSetting("adminRetry", strNote))
        ' The refused save leaves adminRetry pending, so the next save to the real member still
        ' carries it.
        Assert.False(clsClient.SaveAdminAccountProperties("nosuchuser"))
        Assert.True(clsClient.SaveAdminAccountProperties(Member))
        Assert.Equal(strNote, clsClient.GetAdminAccountProperties(Member)("adminRetry"))
        ' A read-only admin may read but not change.
        Dim clsReadOnly = SignIn("readonlyadmin", "ReadOnly#2024")
        Assert.Equal(strNote, clsReadOnly.GetAdminAccountProperties(Member)("adminMulti"))
        ' The read succeeds just above, but the save is expected to fail for a read-only admin.
        Assert.False(clsReadOnly.SaveAdminMultipleAccountProperties(Member, New Dictionary(Of String, String) From {{"adminMulti", "x"}}))
    End Sub

    <Fact>
    Public Sub OrganizationProperties()
        Dim strNote = Unique()
        Dim clsClient = SignIn(Admin, AdminPassword)
        ' Loads group 401's properties into the client. The update and save calls below act on
        ' this loaded set.
        clsClient.GetAdminOrganizationProperties("401")
        Assert.True(clsClient.UpdateAdminOrganizationProperties("orgNote", strNote))
        ' The pending value can be read back before anything is saved.
        Assert.Equal(strNote, clsClient.GetOrganizationProperties("orgNote", ""))
        Assert.True(clsClient.SaveAdminOrganizationProperties("401"))
        Assert.Equal(strNote, clsClient.GetAdminSingleOrganizationProperties("401", "orgNote")("orgNote").ToString())
        Assert.Equal(strNote, clsClient.GetAdminOrganizationProperties("401")("orgNote"))
        ' Members of the group see it among their settings.
        Assert.Equal(strNote, SettingsTests.Load(SignIn(Member, MemberPassword)).GetSetting("orgNote", ""))
        ' A read-only admin may not change it.
        Dim clsReadOnly = SignIn("readonlyadmin", "ReadOnly#2024")
        clsReadOnly.GetAdminOrganizationProperties("401")
        clsReadOnly.UpdateAdminOrganizationProperties("orgNote", "x")
        Assert.False(clsReadOnly.SaveAdminOrganizationProperties("401"))
        ' Saved as given; once saved, a property is not sent again, so a deleted one stays deleted.
        clsClient.UpdateAdminOrganizationProperties("orgNote", "&lt;b&gt;" & strNote)
        Assert.True(clsClient.SaveAdminOrganizationProperties("401"))
        Assert.Equal("&lt;b&gt;" & strNote, clsClient.GetAdminSingleOrganizationProperties("401", "orgNote")("orgNote").ToString())
        Assert.True(clsClient.DeleteOrganizationProperty("401", "orgNote"))
        clsClient.UpdateAdminOrganizationProperties("orgOther", strNote)
        Assert.True(clsClient.SaveAdminOrganizationProperties("401"))
        ' orgNote stays deleted even though a save for the group happened after the delete.
        Assert.Null(clsClient.GetAdminSingleOrganizationProperties("401", "orgNote"))
        ' Deleting a property that is already gone returns False.
        Assert.False(clsClient.DeleteOrganizationProperty("401", "orgNote"))
    End Sub
End Class
