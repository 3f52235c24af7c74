''' <summary>
''' Checks small helpers: case-insensitive text replacement, speech topic mapping, form encoding and
''' HTTP status naming.
''' </summary>
Public Class GeneralTests
    <Fact>
    Public Sub GenReplaceIgnoresCaseAndKeepsTheRest()
        ' Every occurrence is replaced whatever its case, and the text around it is kept.
        Assert.Equal("a-X-b-X", GenReplace("a-foo-b-FOO", "foo", "X"))
        ' Nothing comes back as an empty string rather than Nothing.
        Assert.Equal("", GenReplace(Nothing, "a", "b"))
        ' An empty search string leaves the input unchanged.
        Assert.Equal("abc", GenReplace("abc", "", "x"))
    End Sub

    <Fact>
    Public Sub TranslateSpeechTopicMapsTranslatedTopics()
        Assert.Equal("General Medicine", TranslateSpeechTopic("Oncology"))
        Assert.Equal("Surgery", TranslateSpeechTopic("neurosurgery"))
        Assert.Equal("Radiology", TranslateSpeechTopic("Radiology"))
    End Sub

    <Fact>
    Public Sub FormEncodingEscapesValuesInOrder()
        Dim clsUtility As New clsUtility(Logger)
        Dim dicData As New Dictionary(Of String, String) From {{"a", "b c"}, {"x", "1&2"}}
        ' Pairs are joined in insertion order, with the space escaped as %20 and the ampersand as
        ' %26.
        Assert.Equal("a=b%20c&x=1%262", clsUtility.ToXwwwFromUrlEncoded(dicData))
        Assert.Equal("", clsUtility.ToXwwwFromUrlEncoded(New Dictionary(Of String, String)))
    End Sub

    <Fact>
    Public Sub StatusCodesAreNamedInBrackets()
        Dim clsUtility As New clsUtility(Logger)
        Assert.Equal("<NotFound>", clsUtility.WebResponseStatusCodeToString(Net.HttpStatusCode.NotFound))
        ' 300 is both Ambiguous and MultipleChoices in HttpStatusCode, and the name given is
        ' Ambiguous.
        Assert.Equal("<Ambiguous>", clsUtility.WebResponseStatusCodeToString(CType(300, Net.HttpStatusCode)))
    End Sub
End Class
