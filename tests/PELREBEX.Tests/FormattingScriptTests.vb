Imports System.Reflection
Imports System.Threading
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
    ' The text processing the dictation paths call on each piece of dictated text (Private: reached by reflection, after
    ' ResetDroppedText as each dictation path resets the context first). v_blnApplyConfiguredSubs is False on those paths.
    Private Shared Function Process(ByVal clsClient As clsCommunicationInterface, ByVal strText As String, Optional ByVal blnConfigured As Boolean = False) As String
        Dim objResult = GetType(clsCommunicationInterface).GetMethod("ApplySubstitutions", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(clsClient, New Object() {strText, True, blnConfigured, False})
        Return CStr(objResult.GetType.GetField("strText").GetValue(objResult))
    End Function

    Private Shared Function Script(ByVal strSpoken As String, ByVal strDescription As String, ByVal strType As String, ByVal ParamArray astrLines() As String) As clsCommunicationInterface.clsSubstitutionsJSON
        Return New clsCommunicationInterface.clsSubstitutionsJSON With {.spoken = strSpoken, .description = strDescription, .type = strType, .enabled = True, .written = String.Join(vbLf, astrLines)}
    End Function

    ' Regex Plus substitutions marked fn- (description, //fn- or 'fn- written form) are scripts: those with
    ' Formatting.ProcessBeforeEmbedded=True (not commented out) run before the built-in steps, the rest after,
    ' each list in ProcessOrder (99 when none); unmarked ones and other types are not scripts.
    <Fact>
    Public Sub FormattingScriptsRunInTheirListAndOrderOnDictatedText()
        Dim clsClient = SubstitutionTests.SignInFresh("scriptuser", "Formatting#2024")
        Assert.True(clsClient.SubstitutionAdd("", "", "", "", New List(Of clsCommunicationInterface.clsSubstitutionsJSON) From {
            Script("script post late", "fn-post late", "Regex Plus", "CurrentText = CurrentText & "" p99"""),
            Script("script post early", "", "Regex Plus", "//fn-post early", "Formatting.ProcessOrder=1", "CurrentText = CurrentText & "" p1"""),
            Script("script pre five", "", "Regex Plus", "'fn-pre five", "Formatting.ProcessBeforeEmbedded=True", "Formatting.ProcessOrder=5", "CurrentText = CurrentText & "" e5"""),
            Script("script pre two", "", "Regex Plus", "'FN-pre two", "Formatting.ProcessBeforeEmbedded=True", "Formatting.ProcessOrder=2", "CurrentText = CurrentText & "" e2"""),
            Script("script commented", "fn-commented", "Regex Plus", "'Formatting.ProcessBeforeEmbedded=True", "Formatting.ProcessOrder=3", "CurrentText = CurrentText & "" p3"""),
            Script("script unmarked", "", "Regex Plus", "CurrentText = ""lost"""),
            Script("script literal", "fn-literal", "Literal", "CurrentText = ""lost""")}).blnSuccess)
        clsClient.ResetDroppedText()
        Assert.Equal("script words e2 e5 p1 p3 p99", Process(clsClient, "script words"))
    End Sub

    ' The configured substitutions as ApplyConfigurableSubs applies them: literal ones longest spoken form first and
    ' as whole words, Regex ones with .NET replacements, Regex Plus ones as match.group expressions.
    <Fact>
    Public Sub LiteralRegexAndRegexPlusSubstitutionsChangeText()
        Dim clsClient = SubstitutionTests.SignInFresh("scriptuser", "Formatting#2024")
        Assert.True(clsClient.SubstitutionAdd("", "", "", "", New List(Of clsCommunicationInterface.clsSubstitutionsJSON) From {
            Script("script full", "", "Literal", "X"), Script("script full stop", "", "Literal", "STOP"),
            Script("script (\d+) mg", "", "Regex", "$1mg"), Script("script item (\w+)", "", "Regex Plus", """Item "" + match.group(1).toUpperCase()")}).blnSuccess)
        clsClient.ResetDroppedText()
        Assert.Equal("say STOP then X and 5mg of Item ABC", Process(clsClient, "say script full stop then script full and script 5 mg of script item abc", True))
        Assert.Equal("say script full", Process(clsClient, "say script full"))
        ' Each match is replaced on its own: a Regex Plus pattern with its own groups, a literal one with its own spacing.
        Assert.Equal("Item ABC and Item DE, STOP b STOP", Process(clsClient, "script item abc and script item de, script full stop b script full stop", True))
    End Sub

    ' The built-in steps join a keyword that ended the last piece to a word the next piece starts with, whole words
    ' only and whatever their case.
    <Fact>
    Public Sub BuiltInStepsJoinWholeWordsAcrossPieces()
        Dim clsClient = SubstitutionTests.SignInFresh("scriptuser", "Formatting#2024")
        clsClient.ResetDroppedText()
        Process(clsClient, "see page 2")
        Assert.Equal("today", Process(clsClient, "today"))
        Process(clsClient, " and literal")
        Assert.Equal("0", Process(clsClient, " Zero"))
        clsClient.ResetDroppedText()
        Assert.Equal("knowledge is key", Process(clsClient, "knowledge is key"))
    End Sub

    ' After a line break, a spoken list cue or a "#" and its number becomes that numbered item.
    <Fact>
    Public Sub ListCuesAfterALineBreakBecomeNumberedItems()
        Dim clsClient = SubstitutionTests.SignInFresh("scriptuser", "Formatting#2024")
        clsClient.ResetDroppedText()
        Process(clsClient, "the patient is doing well")
        Assert.Equal(" " & vbCrLf & "2. Normal chest exam", Process(clsClient, " new line number too normal chest exam"))
        clsClient.ResetDroppedText()
        Process(clsClient, "the patient is doing well" & vbLf)
        Assert.Equal("12. Normal chest exam", Process(clsClient, "#12 normal chest exam"))
        clsClient.ResetDroppedText()
        Process(clsClient, "the patient is doing well" & vbLf)
        Assert.Equal("1. Dose was 11.5 mg", Process(clsClient, "1. Dose was 11.5 mg"))
    End Sub

    ' The group triggers from the service's automation scripts, and the same keys from the account's settings.
    <Fact>
    Public Sub GroupTriggersComeFromAutomationScriptsAndSettings()
        Dim clsClient = SignIn("substitutionuser", "Substitute#2024")
        Dim evtDone As New AutoResetEvent(False)
        Dim blnSuccess As Boolean
        AddHandler clsClient.LoadGroupTriggersCompleted, Sub(b, n, e)
                                                             blnSuccess = b
                                                             evtDone.Set()
                                                         End Sub
        AddHandler clsClient.LoadSettingsCompleted, Sub(b, n, e)
                                                        blnSuccess = b
                                                        evtDone.Set()
                                                    End Sub
        Assert.True(clsClient.LoadGroupTriggers())
        Assert.True(evtDone.WaitOne(30000) And blnSuccess)
        Assert.Equal("StartupTrigger = ""startup""", clsClient.GroupTriggers.strStartupAutomation)
        Assert.Equal("EndTrigger = ""<end> & done""", clsClient.GroupTriggers.strEndOfDictationAutomation)
        Assert.True(clsClient.LoadSettings())
        Assert.True(evtDone.WaitOne(30000) And blnSuccess)
        Assert.Equal("StartupTrigger = ""startup""", clsClient.GroupTriggers.strStartupAutomation)
        Assert.Equal("", clsClient.GroupTriggers.strShortcutResultAutomation)
        Assert.True(clsClient.LoadGroupTriggersImmediate() And blnSuccess)
        Assert.Equal("EndTrigger = ""<end> & done""", clsClient.GroupTriggers.strEndOfDictationAutomation)
    End Sub
End Class
