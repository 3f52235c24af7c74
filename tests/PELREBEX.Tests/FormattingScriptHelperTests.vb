Public Class FormattingScriptHelperTests
    <Fact>
    Public Sub NumberWordsAfterMonthsBecomeDigits()
        Dim clsScript As New clsFormattingScript()
        clsScript.LastDroppedText = ""
        Assert.Equal("seen March 3", clsScript.SmallNumberProcessDates("seen March three"))
        Assert.Equal("9 8 1", clsScript.ReplaceTextNumberWithNumeric("nine eight one"))
        Assert.Equal("seven", clsScript.SmallNumberSpelledOut("7", "LD1"))
        Assert.Equal("a\.b", clsScript.EscapeStringForRegularExpressionPattern("a.b"))
    End Sub

    <Fact>
    Public Sub VersionCompatibility()
        Dim clsScript As New clsFormattingScript()
        Assert.True(clsScript.IsVersionCompatible("99.0"))
        Assert.False(clsScript.IsVersionCompatible("0.1"))
        Assert.False(clsScript.IsVersionCompatible("not a version"))
    End Sub
End Class
