Imports System.Threading

''' <summary>Substitutions kept by the dictation service stand-in for substitutionuser (organization entries seeded in settings.json).</summary>
Public Class SubstitutionTests
    ''' <summary>Signs in as substitutionuser and removes the account's own substitutions left by earlier runs.</summary>
    Friend Shared Function SignInFresh(Optional ByVal strUser As String = "substitutionuser", Optional ByVal strPassword As String = "Substitute#2024") As clsCommunicationInterface
        Dim clsClient = SignIn(strUser, strPassword)
        Assert.True(Load(clsClient))
        ' Only entries with Category "user" belong to the account; the organization entries are
        ' left in place.
        Dim lstOwn = clsClient.SubstitutionsGet.Where(Function(s) s.Category = "user").Select(Function(s) s.ID).ToList()
        If lstOwn.Count > 0 Then
            ' One call with an empty id and the list of IDs deletes them all. Its result is not
            ' checked; the reload after it must still succeed.
            clsClient.SubstitutionDelete("", lstOwn)
            ' Reloads, so SubstitutionsGet matches the service after the delete.
            Assert.True(Load(clsClient))
        End If
        Return clsClient
    End Function

    ''' <summary>LoadSubstitutions, waiting for LoadSubstitutionsCompleted.</summary>
    Friend Shared Function Load(ByVal clsClient As clsCommunicationInterface) As Boolean
        ' Manual-reset, so a completion raised before the wait starts is still seen.
        Dim evtDone As New ManualResetEvent(False)
        Dim blnSuccess As Boolean
        ' The first argument is the load's success flag; the other two are not used here.
        Dim delHandler As clsCommunicationInterface.LoadSubstitutionsCompletedEventHandler = Sub(b, n, e)
                                                                                                 blnSuccess = b
                                                                                                 evtDone.Set()
                                                                                             End Sub
        ' The handler is attached before the load starts, so the completion cannot be missed, and
        ' removed after, so repeated loads on one client do not pile up handlers.
        AddHandler clsClient.LoadSubstitutionsCompleted, delHandler
        ' True here only means the load started; its outcome comes in the event.
        Assert.True(clsClient.LoadSubstitutions())
        Assert.True(evtDone.WaitOne(30000), "LoadSubstitutionsCompleted was not raised")
        RemoveHandler clsClient.LoadSubstitutionsCompleted, delHandler
        Return blnSuccess
    End Function

    Private Shared Function Entry(ByVal strSpoken As String, ByVal strWritten As String, ByVal strType As String, Optional ByVal blnEnabled As Boolean = True) As clsCommunicationInterface.clsSubstitutionsJSON
        ' Builds one entry for the list forms of SubstitutionAdd and SubstitutionModify.
        ' Description is set to an empty string, not left as Nothing.
        Return New clsCommunicationInterface.clsSubstitutionsJSON With {.spoken = strSpoken, .written = strWritten, .type = strType, .enabled = blnEnabled, .description = ""}
    End Function

    ' Only enabled entries are kept (the disabled one is named anew each run, as cleanup cannot see it); owner type "user" is personal and any other is organization; the type names map to the local ones.
    <Fact>
    Public Sub LoadSubstitutionsKeepsEnabledEntriesByOwnerAndType()
        Dim clsClient = SignInFresh()
        ' List form: the four string arguments are empty and the entries come from the list. The
        ' disabled entry's spoken form carries a GUID, so it never clashes with one from an
        ' earlier run.
        Assert.True(clsClient.SubstitutionAdd("", "", "", "", New List(Of clsCommunicationInterface.clsSubstitutionsJSON) From {
            Entry("subst regex (\d)", "R$1", "Regex"), Entry("subst plus", """P""", "Regex Plus"), Entry("subst off " & Guid.NewGuid.ToString("N"), "OFF", "Literal", False)}).blnSuccess)
        Assert.True(Load(clsClient))
        ' Keyed by written form: ToDictionary would throw if two loaded entries shared one.
        Dim dicByWritten = clsClient.SubstitutionsGet.ToDictionary(Function(s) s.WrittenForm)
        ' Type "Regex" loads as substitution_regex, "Regex Plus" as substitution_script, and the
        ' organization's literal SUBST-ORG as substitution.
        Assert.Equal("user|substitution_regex", dicByWritten("R$1").Category & "|" & dicByWritten("R$1").Type)
        Assert.Equal("user|substitution_script", dicByWritten("""P""").Category & "|" & dicByWritten("""P""").Type)
        Assert.Equal("organization|substitution", dicByWritten("SUBST-ORG").Category & "|" & dicByWritten("SUBST-ORG").Type)
        Assert.Equal("organization", dicByWritten("SUBST-GROUP").Category)
        ' Neither the disabled entry added here nor the disabled organization entry SUBST-OFF is
        ' in the loaded list.
        Assert.False(dicByWritten.ContainsKey("OFF"))
        Assert.False(dicByWritten.ContainsKey("SUBST-OFF"))
    End Sub

    <Fact>
    Public Sub SubstitutionAddModifyDeleteAreKeptByTheService()
        Dim clsClient = SignInFresh()
        ' Single-entry form: written form first, then spoken form, description and type.
        Assert.True(clsClient.SubstitutionAdd("Subst Written", "subst spoken", "mine", "Literal").blnSuccess)
        ' SubstitutionAdd updates the client's list without a reload, so the new entry is found at
        ' once.
        Dim objAdded = clsClient.SubstitutionsGet.Single(Function(s) s.SpokenForm = "subst spoken")
        Assert.Equal("mine", objAdded.Description)
        ' The existence checks ignore case: the upper-case spoken form and the lower-case written
        ' form both match.
        Assert.True(clsClient.SubstitutionCheckIfSpokenFormExist("SUBST SPOKEN"))
        Assert.True(clsClient.SubstitutionCheckIfWrittenFormExist("subst written"))
        Assert.False(clsClient.SubstitutionCheckIfWrittenFormExist("subst unknown"))

        Assert.True(clsClient.SubstitutionModify(objAdded.ID, "Subst Changed", "subst spoken", "mine", "Literal").blnSuccess)
        Assert.True(clsClient.SubstitutionAdd("", "", "", "", New List(Of clsCommunicationInterface.clsSubstitutionsJSON) From {Entry("subst second", "2nd", "Literal"), Entry("subst third", "3rd", "Literal")}).blnSuccess)
        Dim lstIds = clsClient.SubstitutionsGet.Where(Function(s) s.SpokenForm = "subst second" Or s.SpokenForm = "subst third").Select(Function(s) s.ID).ToList()
        Dim objSecond = Entry("subst second", "second!", "Literal")
        ' The list form of modify identifies the entry by the id inside the JSON; the string
        ' arguments stay empty.
        objSecond.id = lstIds(0)
        Assert.True(clsClient.SubstitutionModify("", "", "", "", "", New List(Of clsCommunicationInterface.clsSubstitutionsJSON) From {objSecond}).blnSuccess)
        ' A reload from the service shows that both changes were kept there, not only in the
        ' client's list.
        Assert.True(Load(clsClient))
        Assert.Equal("Subst Changed", clsClient.SubstitutionsGet.Single(Function(s) s.ID = objAdded.ID).WrittenForm)
        Assert.Equal("second!", clsClient.SubstitutionsGet.Single(Function(s) s.ID = lstIds(0)).WrittenForm)

        Assert.True(clsClient.SubstitutionDelete(objAdded.ID).blnSuccess)
        Assert.True(clsClient.SubstitutionDelete("", lstIds).blnSuccess)
        Assert.True(Load(clsClient))
        ' After both deletes and a reload, only organization entries remain.
        Assert.Empty(clsClient.SubstitutionsGet.Where(Function(s) s.Category = "user"))
    End Sub

    ' A spoken form the account already has is answered 412: a failure that is not a network failure.
    <Fact>
    Public Sub DuplicateSubstitutionIsRefusedAsDuplicate()
        Dim clsClient = SignInFresh()
        Assert.True(clsClient.SubstitutionAdd("first", "subst twice", "", "Literal").blnSuccess)
        ' The same spoken form in another case counts as a duplicate, so the comparison ignores
        ' case.
        Dim objResult = clsClient.SubstitutionAdd("second", "Subst Twice", "", "Literal")
        Assert.False(objResult.blnSuccess)
        ' blnWebException stays False, which separates a refusal from a failed connection.
        Assert.False(objResult.blnWebException)
        ' The first entry keeps its written form.
        Assert.Equal("first", clsClient.SubstitutionsGet.Single(Function(s) s.SpokenForm.ToLower = "subst twice").WrittenForm)
        ' A change or delete the service refuses (a duplicate spoken form, an organization entry) is a failure.
        Assert.True(clsClient.SubstitutionAdd("third", "subst other", "", "Literal").blnSuccess)
        ' Changing another entry's spoken form to one that exists is refused.
        Assert.False(clsClient.SubstitutionModify(clsClient.SubstitutionsGet.Single(Function(s) s.SpokenForm = "subst other").ID, "third", "subst twice", "", "Literal").blnSuccess)
        ' Deleting the organization entry by its ID is refused.
        Assert.False(clsClient.SubstitutionDelete(clsClient.SubstitutionsGet.Single(Function(s) s.WrittenForm = "SUBST-ORG").ID).blnSuccess)
    End Sub
End Class
