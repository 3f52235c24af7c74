Imports System.Net

''' <summary>Administration jobs of clsCommunicationInterface against the dictation service stand-in.</summary>
Public Class AdminTests
    Private Const Admin As String = "orgadmin", AdminPassword As String = "OrgAdmin#2024"
    Private Const Member As String = "h12member", MemberPassword As String = "Member#2024"

    Private Shared Function Unique() As String
        Return "h12 " & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    <Fact>
    Public Sub RolesFromSignIn()
        Dim atrResponse As clsCommunicationInterface.AuthenticationResponse
        Dim clsClient = SignIn(Admin, AdminPassword, atrResponse)
        Assert.True(atrResponse.blnIsAdmin)
        Assert.Equal({True, False, False, False, True, False},
                     {clsClient.IsAdminCustomerAdmin, clsClient.IsAdminReadOnly, clsClient.IsAdminShortcutDesigner, clsClient.IsAdminTranscriber, clsClient.IsAdminWithNoDictation, clsClient.IsTenantLevelAdmin})
        Assert.Equal({"Stand-in Tenant", "Stand-in Company", "Stand-in Division", "300", "Group A"},
                     {clsClient.TenantName, clsClient.CompanyName, clsClient.DivisionName, clsClient.DivisionID, clsClient.GroupName})
        Assert.True(SignIn("readonlyadmin", "ReadOnly#2024").IsAdminReadOnly)
        clsClient = SignIn("designer", "Designer#2024")
        Assert.True(clsClient.IsAdminShortcutDesigner)
        Assert.False(clsClient.IsAdminWithNoDictation)
        Assert.True(SignIn("transcriber", "Transcribe#2024").IsAdminTranscriber)
        clsClient = SignIn("h12tenant", "Tenant#2024")
        Assert.True(clsClient.IsTenantLevelAdmin)
        Assert.True(clsClient.IsAdminCustomerAdmin)
        clsClient = SignIn(Member, MemberPassword, atrResponse)
        Assert.False(atrResponse.blnIsAdmin)
        Assert.False(clsClient.IsAdminCustomerAdmin OrElse clsClient.IsTenantLevelAdmin OrElse clsClient.IsAdminWithNoDictation)
    End Sub

    <Fact>
    Public Sub OrganizationStructure()
        Dim clsClient = SignIn(Admin, AdminPassword)
        Dim clsTree = clsClient.GetAdminOrganizationStructureAsClass()
        Assert.Equal("200", clsTree.id)
        Assert.Equal({"400", "401"}, clsTree.children(0).children.Select(Function(o) o.id))
        Dim clsTop As clsCommunicationInterface.clsOrganizationItems = clsClient.GetAdminOrganizationStructure()
        Assert.Equal("Stand-in Company", clsTop.Name)
        Assert.Equal("division", clsTop.children(0).Level)
        Assert.Equal("300", SignIn("readonlyadmin", "ReadOnly#2024").GetAdminOrganizationStructureAsClass().id)
        Assert.Equal("100", SignIn("h12tenant", "Tenant#2024").GetAdminOrganizationStructureAsClass().id)
        ' The service refuses a user without an admin role (403), which the client passes on.
        Assert.Throws(Of WebException)(Sub() SignIn(Member, MemberPassword).GetAdminOrganizationStructureAsClass())
    End Sub

    <Fact>
    Public Sub AccountInformation()
        Dim clsClient = SignIn(Admin, AdminPassword)
        Dim clsMember = clsClient.GetAdminAccountInformation().Single(Function(a) a.username = Member)
        Assert.Equal({"401", "401", "Group B", "Mia"}, {clsMember.groupIdentifier, clsMember.user_roles.dictation, clsMember.group, clsMember.firstName})
        Dim lstGroup = clsClient.GetAdminAccountInformation("401")
        Assert.Contains(lstGroup, Function(a) a.username = Member)
        Assert.All(lstGroup, Sub(a) Assert.Equal("401", a.groupIdentifier))
    End Sub

    <Fact>
    Public Sub AccountPropertiesTrackChanges()
        Dim strNote = Unique()
        Dim clsClient = SignIn(Admin, AdminPassword)
        Assert.Equal("en-US", clsClient.GetAdminAccountProperties(Member)("recognizerLocale"))
        ' The member changes h12Color after the admin read it; the admin saves only what it changed.
        Dim clsMember = SettingsTests.Load(SignIn(Member, MemberPassword))
        clsMember.UpdateSetting("h12Color", strNote)
        SettingsTests.Save(clsMember)
        Assert.True(clsClient.UpdateAdminSetting("h12Note", "<" & strNote & "> & more"))
        Assert.Equal("<" & strNote & "> & more", clsClient.GetAdminSetting("h12Note", ""))
        Assert.True(clsClient.SaveAdminAccountProperties(Member))
        SettingsTests.Load(clsMember)
        Assert.Equal("<" & strNote & "> & more", clsMember.GetSetting("h12Note", ""))
        Assert.Equal(strNote, clsMember.GetSetting("h12Color", ""))

        Assert.True(clsClient.SaveAdminMultipleAccountProperties(Member, New Dictionary(Of String, String) From {{"h12Multi", strNote}}))
        Assert.Equal(strNote, clsClient.GetAdminAccountProperties(Member)("h12Multi"))
        Assert.Equal(strNote, clsClient.GetAdminSetting("h12Multi", ""))
        ' An unknown account: the service answers 400; reading keeps what was read before, saving fails.
        Assert.Equal(strNote, clsClient.GetAdminAccountProperties("h12nosuchuser")("h12Multi"))
        Assert.False(clsClient.SaveAdminMultipleAccountProperties("h12nosuchuser", New Dictionary(Of String, String) From {{"a", "b"}}))
        ' A read-only admin may read but not change.
        Dim clsReadOnly = SignIn("readonlyadmin", "ReadOnly#2024")
        Assert.Equal(strNote, clsReadOnly.GetAdminAccountProperties(Member)("h12Multi"))
        Assert.False(clsReadOnly.SaveAdminMultipleAccountProperties(Member, New Dictionary(Of String, String) From {{"h12Multi", "x"}}))
    End Sub

    <Fact>
    Public Sub OrganizationProperties()
        Dim strNote = Unique()
        Dim clsClient = SignIn(Admin, AdminPassword)
        clsClient.GetAdminOrganizationProperties("401")
        Assert.True(clsClient.UpdateAdminOrganizationProperties("h12OrgNote", strNote))
        Assert.Equal(strNote, clsClient.GetOrganizationProperties("h12OrgNote", ""))
        Assert.True(clsClient.SaveAdminOrganizationProperties("401"))
        Assert.Equal(strNote, clsClient.GetAdminSingleOrganizationProperties("401", "h12OrgNote")("h12OrgNote").ToString())
        Assert.Equal(strNote, clsClient.GetAdminOrganizationProperties("401")("h12OrgNote"))
        ' Members of the group see it among their settings.
        Assert.Equal(strNote, SettingsTests.Load(SignIn(Member, MemberPassword)).GetSetting("h12OrgNote", ""))
        ' A read-only admin may not change it.
        Dim clsReadOnly = SignIn("readonlyadmin", "ReadOnly#2024")
        clsReadOnly.GetAdminOrganizationProperties("401")
        clsReadOnly.UpdateAdminOrganizationProperties("h12OrgNote", "x")
        Assert.False(clsReadOnly.SaveAdminOrganizationProperties("401"))
        Assert.True(clsClient.DeleteOrganizationProperty("401", "h12OrgNote"))
        Assert.Null(clsClient.GetAdminSingleOrganizationProperties("401", "h12OrgNote"))
        Assert.False(clsClient.DeleteOrganizationProperty("401", "h12OrgNote"))
    End Sub
End Class
