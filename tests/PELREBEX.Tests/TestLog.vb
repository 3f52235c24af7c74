' The tests share one stand-in service, one microphone (a process-wide setting) and the machine's recognizer: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>One real logger for the tests; its file shows the entries the classes under test write.</summary>
Public Module TestLog
    Public ReadOnly Directory As String = Path.Combine(Path.GetTempPath(), "PELREBEX.Tests")
    Public ReadOnly Logger As New MXLOGGING.clsLogging(Directory)
End Module
