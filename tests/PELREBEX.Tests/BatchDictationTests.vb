Imports System.Net
Imports System.Threading

''' <summary>Dictations as a dictation program leaves them, and the batch client that sends them.</summary>
Friend Module Dictation
    ''' <summary>Says the words with flite into the test directory, encodes them to Ogg with clsRaldeRen and encrypts the Ogg
    ''' with clsFileEncryptorDecryptor; returns the ".ogg.encrypted" path. Empty words give an empty Ogg file.</summary>
    Function EncryptedOgg(ByVal strWords As String, Optional ByVal strBase As String = Nothing) As String
        strBase = If(strBase, Path.Combine(TestLog.Directory, "batch-" & Guid.NewGuid.ToString("N")))
        If strWords = "" Then
            File.WriteAllBytes(strBase & ".ogg", New Byte() {})
        Else
            Run("flite", "-voice rms -t """ & strWords & """ -o " & strBase & ".8k.wav")
            Run("sox", strBase & ".8k.wav -r 16000 -c 1 -b 16 " & strBase & ".wav")
            Assert.True(New RALDEREN.clsRaldeRen(Logger).EncodeOGGFile(strBase & ".wav"))
            File.Delete(strBase & ".8k.wav")
            File.Delete(strBase & ".wav")
        End If
        Dim clsCrypto As New clsFileEncryptorDecryptor(Logger)
        Assert.True(clsCrypto.Initialize())
        Assert.True(clsCrypto.EncryptOrDecryptFile(strBase & ".ogg", clsFileEncryptorDecryptor.CryptoAction.ActionEncrypt))
        Return strBase & ".ogg.encrypted"
    End Function

    ''' <summary>The Ogg bytes of an encrypted dictation, as the batch client uploads them.</summary>
    Function Decrypted(ByVal strFile As String) As Byte()
        Dim clsCrypto As New clsFileEncryptorDecryptor(Logger)
        Assert.True(clsCrypto.Initialize())
        Return clsCrypto.DecryptToByteArray(strFile, False)
    End Function

    Private Sub Run(ByVal strFile As String, ByVal strArgs As String)
        Dim objProcess = Process.Start(New ProcessStartInfo(strFile, strArgs) With {.UseShellExecute = False})
        objProcess.WaitForExit()
        Assert.Equal(0, objProcess.ExitCode)
    End Sub

    ''' <summary>Signs in with the topic and demographics a dictation program sets before batch dictation.</summary>
    Function BatchClient(Optional ByVal strUser As String = "batchuser", Optional ByVal strPassword As String = "Batch#2024") As clsCommunicationInterface
        Dim clsClient = SignIn(strUser, strPassword)
        clsClient.Topic = "General Medicine"
        clsClient.SetDictationDemographics(New Dictionary(Of String, String) From {{"site", "batch"}})
        Return clsClient
    End Function

    ''' <summary>Records each BatchDictationCompleted (job id, success, text) until the count is reached.</summary>
    Function Completions(ByVal clsClient As clsCommunicationInterface, ByVal intCount As Integer, ByRef r_evtDone As ManualResetEvent) As List(Of String)
        Dim lstDone As New List(Of String)
        Dim evtDone As New ManualResetEvent(False)
        AddHandler clsClient.BatchDictationCompleted, Sub(b, t, id)
                                                          SyncLock lstDone
                                                              lstDone.Add(id & "|" & b & "|" & t)
                                                              If lstDone.Count = intCount Then evtDone.Set()
                                                          End SyncLock
                                                      End Sub
        r_evtDone = evtDone
        Return lstDone
    End Function
End Module

Public Class BatchDictationTests
    ' Two files queued one after the other both run, in turn on the one worker the first start began; the first asks for
    ' its text and gets what was said, the second does not and completes with no text; the sent files are deleted and the
    ' queue is idle after both.
    <Fact>
    Public Sub QueuedDictationsRunInTurnAndReturnTheTextWhenAsked()
        Dim clsClient = BatchClient()
        Dim strFirst = EncryptedOgg("the patient is doing well"), strSecond = EncryptedOgg("hello world")
        Dim evtDone As ManualResetEvent
        Dim lstDone = Completions(clsClient, 2, evtDone)
        Assert.True(clsClient.StartBatchDictation(strFirst, "Batch Job 1,1", True, ""))
        Assert.True(clsClient.StartBatchDictation(strSecond, "Batch Job 2,2", False, ""))
        Assert.True(clsClient.BatchDictationIsProcessing())
        Assert.True(evtDone.WaitOne(120000), "BatchDictationCompleted was not raised twice")
        Assert.Equal({"Batch Job 1,1|True|the patient is doing well", "Batch Job 2,2|True|"}, lstDone.OrderBy(Function(d) d))
        ' The queue ends and the sent files go just after the last completion is raised.
        Assert.True(SpinWait.SpinUntil(Function() Not clsClient.BatchDictationIsProcessing(), 10000))
        Assert.True(SpinWait.SpinUntil(Function() Not (File.Exists(strFirst) OrElse File.Exists(strSecond)), 10000))
    End Sub

    ' Audio the service refuses (an empty file) ends in BatchDictationOnError with the web error, and a job id without the
    ' comma the microphone field is split from in the general error; each then in BatchDictationOnErrorUserNotification,
    ' and the file is kept and marked with a .fail file beside it.
    <Fact>
    Public Sub FailingJobsRaiseTheErrorEvents()
        Dim clsClient = BatchClient()
        Dim strEmpty = EncryptedOgg(""), strNoComma = EncryptedOgg("hello world")
        Dim evtDone As New ManualResetEvent(False)
        Dim lstErrors As New List(Of String), lstNotified As New List(Of String)
        AddHandler clsClient.BatchDictationOnError, Sub(blnWeb, ex, id)
                                                        SyncLock lstErrors
                                                            lstErrors.Add(id & "|" & blnWeb & "|" & ex.GetType.Name & "|" & ex.Message)
                                                        End SyncLock
                                                    End Sub
        AddHandler clsClient.BatchDictationOnErrorUserNotification, Sub(ByRef r_blnRetry As Boolean, id As String, dat As Date, strDemographics As String)
                                                                        SyncLock lstNotified
                                                                            lstNotified.Add(id & "|" & strDemographics)
                                                                            If lstNotified.Count = 2 Then evtDone.Set()
                                                                        End SyncLock
                                                                    End Sub
        Assert.True(clsClient.StartBatchDictation(strEmpty, "Batch Empty,1", True, "batch demo"))
        Assert.True(clsClient.StartBatchDictation(strNoComma, "Batch NoComma", True, ""))
        Assert.True(evtDone.WaitOne(60000), "BatchDictationOnErrorUserNotification was not raised twice")
        Assert.Equal({"Batch Empty,1|batch demo", "Batch NoComma|"}, lstNotified.OrderBy(Function(n) n))
        Assert.Equal({"Batch Empty,1|True|WebException|The remote server returned an error: (400) Bad Request.", "Batch NoComma|False|IndexOutOfRangeException|Index was outside the bounds of the array."}, lstErrors.OrderBy(Function(n) n))
        ' The marker is written just after the notification is raised.
        Assert.True(SpinWait.SpinUntil(Function() {strEmpty, strNoComma}.All(Function(f) File.Exists(f) AndAlso File.Exists(f.Replace(".ogg.encrypted", ".fail"))), 10000))
    End Sub

    ' A recovered pair (data file + audio file) of the signed-in user is sent with the stored job id, topic and
    ' demographics; a pair saved by another user is left alone.
    <Fact>
    Public Sub AbandonedDictationsOfTheUserAreSentAgain()
        Dim clsClient = BatchClient()
        Dim strDir = Path.Combine(TestLog.Directory, "batch-abandoned-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(strDir)
        Dim strJob = "Batch Abandoned " & Guid.NewGuid.ToString("N") & ",5"
        Dim clsCrypto As New clsFileEncryptorDecryptor(Logger)
        clsCrypto.Initialize()
        For Each strUser In {"batchuser", "someoneelse"}
            EncryptedOgg(If(strUser = "batchuser", "hello world", ""), Path.Combine(strDir, strUser))
            File.WriteAllLines(Path.Combine(strDir, strUser & ".dat"), {strUser, "Neurosurgery", "DictationList-batch", strJob, "1.0", "site=batchabandoned"})
            Assert.True(clsCrypto.EncryptOrDecryptFile(Path.Combine(strDir, strUser & ".dat"), clsFileEncryptorDecryptor.CryptoAction.ActionEncrypt))
        Next
        Dim datStart = Now.AddMinutes(-1)
        Dim evtDone As ManualResetEvent
        Dim lstDone = Completions(clsClient, 1, evtDone)
        Assert.True(clsClient.ProcessAbandonedBatchDictations(strDir))
        Assert.True(evtDone.WaitOne(60000), "BatchDictationCompleted was not raised")
        Assert.Equal(strJob & "|True|", lstDone.Single())
        Dim objSent = clsClient.GetDictations(datStart, Now.AddMinutes(1), False, False, True, True).Single(Function(d) d.externalId = strJob)
        Assert.Equal("site=batchabandoned|source_type=12|Surgery", objSent.metadata & "|" & objSent.topic)
        ' The sent file is deleted just after the completion is raised.
        SpinWait.SpinUntil(Function() IO.Directory.GetFiles(strDir).Length = 2, 10000)
        Assert.Equal({"someoneelse.dat.encrypted", "someoneelse.ogg.encrypted"}, IO.Directory.GetFiles(strDir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
    End Sub

    ' When the service holds fewer bytes than were sent, the audio is uploaded again and the dictation is made from the
    ' whole file (the stand-in keeps the account's next upload one byte short on request).
    <Fact>
    Public Sub ShortUploadIsSentAgain()
        Dim clsClient = BatchClient("batchretry", "BatchRetry#2024")
        Dim strFile = EncryptedOgg("hello world")
        Dim bytOgg = Decrypted(strFile)
        Dim objRequest = WebRequest.Create(BaseUrl & "/stub/fileserver/batchretry/shortupload")
        objRequest.Method = "POST"
        objRequest.ContentLength = 0
        objRequest.GetResponse().Close()
        Dim datStart = Now.AddMinutes(-1)
        Dim evtDone As ManualResetEvent
        Dim lstDone = Completions(clsClient, 1, evtDone)
        Assert.True(clsClient.StartBatchDictation(strFile, "Batch Retry,1", True, ""))
        Assert.True(evtDone.WaitOne(120000), "BatchDictationCompleted was not raised")
        Assert.Equal("Batch Retry,1|True|hello world", lstDone.Single())
        Dim objSent = clsClient.GetDictations(datStart, Now.AddMinutes(1), False, False, True, True).Last(Function(d) d.externalId = "Batch Retry,1")
        Assert.Equal(bytOgg, clsClient.GetDictationAudio(objSent.audioUrl))
    End Sub

    ' The phonetics of a word come back from a batch dictation of its audio made with the written form as pronunciation.
    <Fact>
    Public Sub GetPhoneticsFromAudioReturnsThePhones()
        Dim clsClient = BatchClient()
        Dim strPhones = clsClient.GetPhoneticsFromAudio("hello", EncryptedOgg("hello"))
        Assert.Matches("^[A-Z]+( [A-Z]+)+$", strPhones)
        Assert.Contains("L", strPhones.Split(" "c))
    End Sub
End Class
