Public Class FormattingScriptHelperTests
    <Fact>
    Public Sub NumberWordsAfterMonthsBecomeDigits()
        Dim clsScript As New clsFormattingScript()
        clsScript.LastDroppedText = ""
        Assert.Equal("seen March 3", clsScript.SmallNumberProcessDates("seen March three"))
        Assert.Equal("9 8 1", clsScript.ReplaceTextNumberWithNumeric("nine eight one"))
        Assert.Equal("seven", clsScript.SmallNumberSpelledOut("7", "LD1"))
        Assert.Equal("a\.b", clsScript.EscapeStringForRegularExpressionPattern("a.b"))
        ' The number word that repeats the digit the last text ended in is replaced whatever its case.
        clsScript.LastDroppedText = "seen March 1"
        Assert.Equal("1 more", clsScript.SmallNumberProcessDates("One more"))
        clsScript.LastDroppedText = "item 1."
        Assert.Equal(" None.", clsScript.SmallNumberProcessDates("One. None."))
        ' A span the first pass rewrote is not joined again to the word before it.
        clsScript.LastDroppedText = "specimen before"
        clsScript.CharactersToBackSpace = 0
        clsScript.PathLetterNumberMissRecognitions(" to canine to benign")
        Assert.Equal(0S, clsScript.CharactersToBackSpace)
    End Sub

    <Fact>
    Public Sub VersionCompatibility()
        Dim clsScript As New clsFormattingScript()
        Assert.True(clsScript.IsVersionCompatible("99.0"))
        Assert.False(clsScript.IsVersionCompatible("0.1"))
        Assert.False(clsScript.IsVersionCompatible("not a version"))
    End Sub
End Class
