''' <summary>One real logger for the tests; its file shows the entries the classes under test write.</summary>
Public Module TestLog
    Public ReadOnly Directory As String = Path.Combine(Path.GetTempPath(), "PELREBEX.Tests")
    Public ReadOnly Logger As New MXLOGGING.clsLogging(Directory)
End Module
