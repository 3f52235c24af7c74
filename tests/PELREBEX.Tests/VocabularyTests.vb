Imports System.Threading

''' <summary>Vocabulary kept by the dictation service stand-in for substitutionuser (organization entries seeded in settings.json).</summary>
Public Class VocabularyTests
    ''' <summary>
    ''' Same pattern as SubstitutionTests.Load: the handler is attached before LoadVocabulary starts
    ''' and removed after, and the success flag comes from the completion event, not from the call.
    ''' </summary>
    Private Shared Function Load(ByVal clsClient As clsCommunicationInterface) As Boolean
        Dim evtDone As New ManualResetEvent(False)
        Dim blnSuccess As Boolean
        Dim delHandler As clsCommunicationInterface.LoadVocabularyCompletedEventHandler = Sub(b, n, e)
                                                                                              blnSuccess = b
                                                                                              evtDone.Set()
                                                                                          End Sub
        AddHandler clsClient.LoadVocabularyCompleted, delHandler
        Assert.True(clsClient.LoadVocabulary())
        Assert.True(evtDone.WaitOne(30000), "LoadVocabularyCompleted was not raised")
        RemoveHandler clsClient.LoadVocabularyCompleted, delHandler
        Return blnSuccess
    End Function

    Private Shared Function SignInFresh() As clsCommunicationInterface
        Dim clsClient = SignIn("substitutionuser", "Substitute#2024")
        Assert.True(Load(clsClient))
        ' The account's own words have Category "User", capitalized, unlike the "user" category of
        ' substitutions; organization words are kept.
        Dim lstOwn = clsClient.VocabulariesGet.Where(Function(v) v.Category = "User").Select(Function(v) v.ID).ToList()
        If lstOwn.Count > 0 Then
            ' One call with an empty id and the ID list deletes them all; its result is not
            ' checked, and a reload follows.
            clsClient.VocabularyDelete("", lstOwn)
            Assert.True(Load(clsClient))
        End If
        Return clsClient
    End Function

    ' Owner type "user" is User, "organization" is Organization, any other is left out.
    <Fact>
    Public Sub LoadVocabularyKeepsUserAndOrganizationEntries()
        Dim clsClient = SignInFresh()
        ' VocabularyAdd updates the client's list without a reload, so the dictionary below
        ' already holds the new word.
        Assert.True(clsClient.VocabularyAdd("VocabMine", "vocab mine").blnSuccess)
        ' ToDictionary throws if two entries share a written form.
        Dim dicByWritten = clsClient.VocabulariesGet.ToDictionary(Function(v) v.WrittenForm)
        Assert.True(dicByWritten("VocabMine").IsUser)
        Assert.Equal("Organization", dicByWritten("VocabOrgword").Category)
        Assert.False(dicByWritten("VocabOrgword").IsUser)
        ' A word whose owner type is neither user nor organization is not loaded.
        Assert.False(dicByWritten.ContainsKey("VocabSysword"))
    End Sub

    <Fact>
    Public Sub VocabularyAddModifyDeleteAreKeptByTheService()
        Dim clsClient = SignInFresh()
        Assert.True(clsClient.VocabularyAdd("VocabWord", "vocab word").blnSuccess)
        ' The checks ignore case: "VOCABWORD" and "Vocab Word" match the stored "VocabWord" and
        ' "vocab word".
        Assert.True(clsClient.VocabularyCheckIfWrittenFormExist("vocabword"))
        Assert.True(clsClient.VocabularyCheckIfFullFormExist("VOCABWORD", "Vocab Word"))
        ' Both forms must match: the right written form with another sounds-like form is False.
        Assert.False(clsClient.VocabularyCheckIfFullFormExist("VocabWord", "vocab other"))
        ' The same written form in another case is refused as a duplicate, without a web
        ' exception.
        Dim objDuplicate = clsClient.VocabularyAdd("vocabword", "again")
        Assert.False(objDuplicate.blnSuccess)
        Assert.False(objDuplicate.blnWebException)
        ' A change or delete of the organization's entry is refused by the service: a failure.
        Dim strOrgId = clsClient.VocabulariesGet.Single(Function(v) v.WrittenForm = "VocabOrgword").ID
        Assert.False(clsClient.VocabularyModify(strOrgId, "VocabOrgword", "vocab org changed").blnSuccess)
        Assert.False(clsClient.VocabularyDelete(strOrgId).blnSuccess)

        Dim strId = clsClient.VocabulariesGet.Single(Function(v) v.WrittenForm = "VocabWord").ID
        Assert.True(clsClient.VocabularyModify(strId, "VocabWord", "vocab changed").blnSuccess)
        ' List form: the two string arguments are empty and each JSON entry gives the written and
        ' sounds-like forms.
        Assert.True(clsClient.VocabularyAdd("", "", New List(Of clsCommunicationInterface.clsVocabularyJSON) From {
            New clsCommunicationInterface.clsVocabularyJSON With {.written = "VocabTwo", .soundsLike = "vocab two"},
            New clsCommunicationInterface.clsVocabularyJSON With {.written = "VocabThree", .soundsLike = "vocab three"}}).blnSuccess)
        ' The list form of modify identifies the entry by the id inside the JSON, taken from the
        ' client's list.
        Dim objTwo = New clsCommunicationInterface.clsVocabularyJSON With {.id = clsClient.VocabulariesGet.Single(Function(v) v.WrittenForm = "VocabTwo").ID, .written = "VocabTwo", .soundsLike = "vocab too"}
        Assert.True(clsClient.VocabularyModify("", "", "", New List(Of clsCommunicationInterface.clsVocabularyJSON) From {objTwo}).blnSuccess)
        ' A reload shows the service kept both changes.
        Assert.True(Load(clsClient))
        Assert.True(clsClient.VocabularyCheckIfFullFormExist("VocabWord", "vocab changed"))
        Assert.True(clsClient.VocabularyCheckIfFullFormExist("VocabTwo", "vocab too"))

        Assert.True(clsClient.VocabularyDelete(strId).blnSuccess)
        ' Deletes the remaining user words (VocabTwo and VocabThree) in one call with an empty id.
        Assert.True(clsClient.VocabularyDelete("", clsClient.VocabulariesGet.Where(Function(v) v.IsUser).Select(Function(v) v.ID).ToList()).blnSuccess)
        Assert.True(Load(clsClient))
        Assert.Empty(clsClient.VocabulariesGet.Where(Function(v) v.IsUser))
    End Sub
End Class
