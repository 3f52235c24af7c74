Imports Microsoft.ClearScript
Imports Microsoft.ClearScript.Windows

Public Class FormattingScriptTests
    ' The way clsCommunicationInterface runs a formatting script: the clsFormattingScript object is
    ' added with its members global, the script runs, and CurrentText holds the result.
    <Fact>
    Public Sub ScriptChangesCurrentTextOfTheHostObject()
        Dim clsScript As New clsFormattingScript()
        clsScript.CurrentText = "seen March three"
        clsScript.LastDroppedText = ""
        Using objEngine As New VBScriptEngine
            objEngine.AddHostObject("Formatting", HostItemFlags.GlobalMembers, clsScript)
            objEngine.HostWindow = New clsHostWindow
            objEngine.ExecuteCommand("'FN-Small_Number_Formatting" & vbCrLf &
                                     "Formatting.ProcessBeforeEmbedded=True" & vbCrLf &
                                     "Formatting.ProcessOrder=5" & vbCrLf &
                                     "CurrentText = SmallNumberProcessDates(CurrentText) & "" on "" & ReplaceTextNumberWithNumeric(""nine one"")" & vbCrLf &
                                     "Formatting.CharactersToBackSpace = 2 ' trailing comment")
        End Using
        Assert.Equal("seen March 3 on 9 1", clsScript.CurrentText)
        Assert.Equal(2S, clsScript.CharactersToBackSpace)
        Assert.True(clsScript.ProcessBeforeEmbedded)
        Assert.Equal(5S, clsScript.ProcessOrder)
    End Sub

    <Fact>
    Public Sub StatementsOutsideTheFormattingSubsetAreScriptErrors()
        Dim clsScript As New clsFormattingScript()
        Using objEngine As New VBScriptEngine
            objEngine.AddHostObject("Formatting", HostItemFlags.GlobalMembers, clsScript)
            Assert.Throws(Of ScriptEngineException)(Sub() objEngine.ExecuteCommand("If CurrentText = """" Then CurrentText = ""x"""))
            Assert.Throws(Of ScriptEngineException)(Sub() objEngine.ExecuteCommand("NoSuchMember(""x"")"))
        End Using
    End Sub
End Class
