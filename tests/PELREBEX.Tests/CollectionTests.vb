''' <summary>
''' Exercises the in-memory collections for substitutions, vocabularies and wireless microphones,
''' with no service calls. Each test loads one entry as if it came from the server and adds one as
''' the user would. It then checks lookups, edits and deletes by id. Lookups by spoken, written or
''' display form are expected to ignore letter case.
''' </summary>
Public Class CollectionTests
    <Fact>
    Public Sub SubstitutionsAddModifyDeleteAndCheck()
        Dim clsSubs As New clsSubstitutions(Logger)
        clsSubs.LoadSubstitution("1", clsSubstitutions.SubstitutionCategory.ORGANIZATION, clsSubstitutions.SubstitutionType.SUBSTITUTION, "", "as soon as possible", "asap")
        clsSubs.AddSubstitution("2", "b.i.d.", "twice daily", "", clsSubstitutions.SubstitutionType.SUBSTITUTION_REGEX)
        Assert.True(clsSubs.CheckIfSpokenFormExists("ASAP"))
        Assert.True(clsSubs.CheckIfWrittenFormExists("B.I.D."))
        ' Index 1 is the entry added with AddSubstitution, which is expected to take the USER
        ' category rather than the loaded ORGANIZATION one.
        Assert.Equal(clsSubstitutions.SubstitutionCategory.USER, clsSubs.GetSubstitutions()(1).Category)

        Assert.True(clsSubs.ModifySubstitution("2", "bid", "two times a day", "d", clsSubstitutions.SubstitutionType.SUBSTITUTION))
        ' Modifying an entry replaces its old spoken form, so that form no longer matches.
        Assert.False(clsSubs.CheckIfSpokenFormExists("twice daily"))
        Assert.True(clsSubs.DeleteSubstitution("1"))
        Assert.False(clsSubs.CheckIfSpokenFormExists("asap"))
        Assert.Single(clsSubs.GetSubstitutions())
    End Sub

    <Fact>
    Public Sub VocabulariesTrackOwnerAndMissingIds()
        Dim clsVocab As New clsVocabularies(Logger)
        clsVocab.LoadVocabulary("v1", "Biopsy", "buy opsy", clsVocabularies.VocabularyCategory.ORGANIZATION)
        ' The empty id marks this vocabulary as still lacking a server id. That is why
        ' CheckIfAnyVocabularyHaveMissingID is True until UpdateVocabularyID assigns "v2".
        clsVocab.AddVocabulary("", "Naproxen", "nap rocks en")
        Assert.False(clsVocab.GetVocabularies()(0).IsUser)
        Assert.True(clsVocab.GetVocabularies()(1).IsUser)
        Assert.True(clsVocab.CheckIfWrittenFormExists("BIOPSY"))
        Assert.True(clsVocab.CheckIfFullFormExists("naproxen", "NAP ROCKS EN"))
        ' A full-form match needs both the written and the spoken form to agree.
        Assert.False(clsVocab.CheckIfFullFormExists("naproxen", "other"))

        Assert.True(clsVocab.CheckIfAnyVocabularyHaveMissingID())
        clsVocab.UpdateVocabularyID("v2", "Naproxen", "nap rocks en", "")
        Assert.False(clsVocab.CheckIfAnyVocabularyHaveMissingID())
        Assert.True(clsVocab.DeleteVocabulary("v1"))
        Assert.False(clsVocab.CheckIfWrittenFormExists("Biopsy"))
    End Sub

    <Fact>
    Public Sub WirelessMicrophonesByNameAndId()
        Dim clsMics As New clsWirelessMicrophones(Logger)
        clsMics.LoadWirelessMicrophoneDestinations("Desk", "id-1")
        clsMics.AddWirelessMicrophone("Phone", "id-2")
        Assert.True(clsMics.CheckIfDisplayNameExists("DESK"))
        ' Microphones are deleted by unique id, not by display name.
        Assert.True(clsMics.DeleteWirelessMicrophone("id-1"))
        Assert.False(clsMics.CheckIfDisplayNameExists("Desk"))
        Assert.Equal("id-2", clsMics.GetWirelessMicrophones().Single().UniqueID)
    End Sub
End Class
