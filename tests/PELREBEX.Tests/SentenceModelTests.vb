''' <summary>Sentence model documents kept by the dictation service stand-in for substitutionuser (an organization model seeded in settings.json).</summary>
Public Class SentenceModelTests
    <Fact>
    Public Sub SentenceModelDocumentIsUploadedAddedListedReadAndDeleted()
        Dim clsClient = SignIn("substitutionuser", "Substitute#2024")
        Dim strName = "model-" & Guid.NewGuid.ToString("N") & ".txt"
        Dim strLocation = clsClient.UploadSentenceModelDocument("the patient is quite stable" & vbLf)
        Assert.StartsWith(BaseUrl & "/", strLocation)
        Dim blnSizeLimit As Boolean
        Assert.True(clsClient.AddSentenceModelDocument(strName, strLocation, blnSizeLimit))
        Assert.False(blnSizeLimit)

        Dim objModel = clsClient.GetSentenceModels(clsCommunicationInterface.enmSentenceModelLevel.only).Single(Function(m) m.documentName = strName)
        Assert.Equal("user", objModel.ownerType)
        Assert.Equal("the patient is quite stable" & vbLf, clsClient.GetSentenceModelDocumentText(objModel.url))
        Assert.DoesNotContain(clsClient.GetSentenceModels(clsCommunicationInterface.enmSentenceModelLevel.only), Function(m) m.ownerType <> "user")
        ' Level above also takes in the organization model seeded in settings.json, which the
        ' account can list but which is marked read-only (the property is spelled readyonly).
        Dim objOrg = clsClient.GetSentenceModels(clsCommunicationInterface.enmSentenceModelLevel.above).Single(Function(m) m.documentName = "org-model.txt")
        Assert.True(objOrg.readyonly)

        Assert.True(clsClient.DeleteSentenceModelDocument(objModel.id))
        ' The deleted id is checked at level above, the wider listing, so it is gone from every
        ' level these tests query.
        Assert.DoesNotContain(clsClient.GetSentenceModels(clsCommunicationInterface.enmSentenceModelLevel.above), Function(m) m.id = objModel.id)
    End Sub

    ' A document over 1 MB is refused with the size-limit answer, which the client reports through its ByRef flag.
    <Fact>
    Public Sub OversizedDocumentReportsTheSizeLimit()
        Dim clsClient = SignIn("substitutionuser", "Substitute#2024")
        ' 1024 * 1024 + 1 gives 1,048,577 characters, one past 1,048,576. The upload's result is
        ' not checked; the refusal is asserted at AddSentenceModelDocument.
        Dim strLocation = clsClient.UploadSentenceModelDocument(New String("x"c, 1024 * 1024 + 1))
        Dim blnSizeLimit As Boolean
        Assert.False(clsClient.AddSentenceModelDocument("big-model.txt", strLocation, blnSizeLimit))
        Assert.True(blnSizeLimit)
    End Sub
End Class
