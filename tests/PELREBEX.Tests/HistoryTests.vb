Imports System.Threading

''' <summary>One batch dictation of batchuser ("the patient is doing well"), sent after the account got the substitution
''' "doing well" -> "stable", and found again in the dictation history.</summary>
Public Class HistoryFixture
    Public ReadOnly Client As clsCommunicationInterface = BatchClient()
    Public ReadOnly Job As String = "Job Batch-" & Guid.NewGuid.ToString("N").Substring(0, 8) & ",3"
    Public ReadOnly Started As Date = Now
    Public ReadOnly Ogg As Byte()
    Public ReadOnly Sent As clsCommunicationInterface.clsDictations

    Public Sub New()
        Assert.True(SubstitutionTests.SignInFresh("batchuser", "Batch#2024").SubstitutionAdd("stable", "doing well", "", "Literal").blnSuccess)
        Dim strFile = EncryptedOgg("the patient is doing well")
        Ogg = Decrypted(strFile)
        Dim evtDone As ManualResetEvent
        Completions(Client, 1, evtDone)
        Assert.True(Client.StartBatchDictation(strFile, Job, True, ""))
        Assert.True(evtDone.WaitOne(120000), "BatchDictationCompleted was not raised")
        Sent = Client.GetDictations(Started.AddMinutes(-1), Now.AddMinutes(1), False, False, True, True).Single(Function(d) d.externalId = Job)
    End Sub
End Class

Public Class HistoryTests
    Implements IClassFixture(Of HistoryFixture)
    Private ReadOnly m_objFixture As HistoryFixture

    Public Sub New(ByVal objFixture As HistoryFixture)
        m_objFixture = objFixture
    End Sub

    Private Function Listed(ByVal clsClient As clsCommunicationInterface, ByVal datFrom As Date, ByVal datTo As Date, ByVal blnStandard As Boolean, ByVal blnFrontEnd As Boolean, ByVal blnAll As Boolean, ByVal blnMine As Boolean) As Boolean
        Return clsClient.GetDictations(datFrom, datTo, blnStandard, blnFrontEnd, blnAll, blnMine).Any(Function(d) d.id = m_objFixture.Sent.id)
    End Function

    ' Each filter: a batch dictation is a standard one (source_type=12) with no word markers (so not a front-end job); the
    ' account list and the list of all the signed-in user may see (an organization admin sees the account's). The range
    ' is sent as local time with its offset: a range that ends before the dictation leaves it out.
    <Fact>
    Public Sub GetDictationsListsTheDictationByFilterAndDateRange()
        Dim clsClient = m_objFixture.Client, datFrom = m_objFixture.Started, datTo = Now.AddMinutes(1)
        Assert.Equal("site=batch|source_type=12|General Medicine|batchuser", m_objFixture.Sent.metadata & "|" & m_objFixture.Sent.topic & "|" & m_objFixture.Sent.userName)
        Assert.True(Listed(clsClient, datFrom, datTo, True, False, False, True))
        Assert.False(Listed(clsClient, datFrom, datTo, False, True, False, True))
        Assert.True(Listed(clsClient, datFrom, datTo, False, False, True, False))
        Assert.True(Listed(SignIn("batchadmin", "BatchAdmin#2024"), datFrom, datTo, True, False, False, False))
        Assert.False(Listed(clsClient, datFrom.AddHours(-1), datFrom, False, False, True, True))
    End Sub

    ' The audio is the Ogg file that was uploaded; the substituted text has the account's substitution applied, until
    ' PostJobSubstitutedText (server version 14.0.0) replaces it.
    <Fact>
    Public Sub AudioAndSubstitutedTextAndPostedSubstitutedText()
        Dim clsClient = m_objFixture.Client
        Assert.Equal(m_objFixture.Ogg, clsClient.GetDictationAudio(m_objFixture.Sent.audioUrl))
        Assert.Equal("the patient is stable", clsClient.GetDictationSubstitutedText(m_objFixture.Sent.substitutedTextUrl))
        Assert.True(clsClient.PostJobSubstitutedText(m_objFixture.Sent.id, "Batch posted text"))
        Dim datUntil = Now.AddSeconds(30)
        Do Until clsClient.GetDictationSubstitutedText(m_objFixture.Sent.substitutedTextUrl) = "Batch posted text" OrElse Now > datUntil
            Thread.Sleep(500)
        Loop
        Assert.Equal("Batch posted text", clsClient.GetDictationSubstitutedText(m_objFixture.Sent.substitutedTextUrl))
    End Sub

    ' A correction is kept with " (T)" put before the comma of a "Job " external id; the organization's corrected
    ' transactions (clsBatchDictation.GetBatchTransactions) list it with its corrected text, which GetDictationItem saves to
    ' a file, as it saves the audio. An empty correction sets the status back to new: no longer listed as corrected.
    <Fact>
    Public Sub CorrectionIsKeptAndListedAsCorrected()
        Dim clsClient = m_objFixture.Client, datFrom = m_objFixture.Started, datTo = Now.AddMinutes(1)
        Assert.True(clsClient.PostDictationCorrectedText(m_objFixture.Sent.id, m_objFixture.Job, "the patient is well"))
        Assert.Equal(m_objFixture.Job.Replace(",", " (T),"), clsClient.GetDictations(datFrom, datTo, False, False, True, True).Single(Function(d) d.id = m_objFixture.Sent.id).externalId)

        Dim clsBatch As New clsBatchDictation(Logger, "", "", 1, 15, 100, BaseUrl, "", "batchadmin", "BatchAdmin#2024", "", "", "", "", 0)
        Dim astrItem = clsBatch.GetBatchTransactions(datFrom, datTo, "400", "dictation", True).Single(Function(t) t IsNot Nothing AndAlso t.StartsWith(m_objFixture.Sent.id & vbLf)).Split(CChar(vbLf))
        Dim strDir = Path.Combine(TestLog.Directory, "batch-items-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(strDir)
        Assert.True(clsBatch.GetDictationItem(astrItem(14), m_objFixture.Sent.id, "TXT", strDir))
        Assert.Equal("the patient is well", File.ReadAllText(Path.Combine(strDir, m_objFixture.Sent.id & ".TXT")))
        Assert.True(clsBatch.GetDictationItem(astrItem(11), m_objFixture.Sent.id, "AUDIO", strDir))
        Assert.Equal(m_objFixture.Ogg, File.ReadAllBytes(Path.Combine(strDir, m_objFixture.Sent.id & ".AUDIO")))

        Assert.True(clsClient.PostDictationCorrectedText(m_objFixture.Sent.id, "", ""))
        Assert.DoesNotContain(clsBatch.GetBatchTransactions(datFrom, datTo, "400", "", True), Function(t) t IsNot Nothing AndAlso t.StartsWith(m_objFixture.Sent.id & vbLf))
    End Sub
End Class
