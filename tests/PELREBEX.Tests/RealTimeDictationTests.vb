Imports System.Threading
Imports RALDEREN

''' <summary>Real-time dictation over HTTP (PROTOCOL section 7) against the stand-in, which recognizes the audio with pocketsphinx.</summary>
Public Class RealTimeDictationTests
    ''' <summary>Speech made with flite (voice rms, which pocketsphinx hears best; | makes a pause that ends an utterance; 16 s of silence for no text), as a 16 kHz mono WAV and, when asked, Ogg Opus or WebM Opus.</summary>
    Friend Shared Function Speech(ByVal strText As String, Optional ByVal strFormat As String = "ogg") As String
        Dim strBase = Path.Combine(TestLog.Directory, "realtime-" & Guid.NewGuid.ToString("N"))
        If strText = "" Then
            Run("sox", $"-n -r 16000 -c 1 -b 16 {strBase}.wav trim 0 16")
        Else
            Dim astrParts = strText.Split("|"c)
            For intPart = 0 To astrParts.Length - 1
                Run("flite", $"-voice rms -t ""{astrParts(intPart)}"" -o {strBase}-raw.wav")
                Run("sox", $"{strBase}-raw.wav -r 16000 -c 1 -b 16 {strBase}-{intPart}.wav pad 0.3 {If(intPart < astrParts.Length - 1, 2, 0.5)}")
            Next
            Run("sox", String.Join(" ", Enumerable.Range(0, astrParts.Length).Select(Function(i) $"{strBase}-{i}.wav")) & $" {strBase}.wav")
        End If
        If strFormat = "wav" Then Return strBase & ".wav"
        Run("ffmpeg", $"-nostdin -loglevel quiet -y -i {strBase}.wav -c:a libopus {strBase}.{strFormat}")
        Return strBase & "." & strFormat
    End Function

    Private Shared Sub Run(ByVal strFile As String, ByVal strArgs As String)
        IO.Directory.CreateDirectory(TestLog.Directory)
        Using objProcess = Process.Start(New ProcessStartInfo(strFile, strArgs) With {.UseShellExecute = False})
            objProcess.WaitForExit()
            Assert.Equal(0, objProcess.ExitCode)
        End Using
    End Sub

    ''' <summary>What one dictation raised: the committed text, the previews, states and errors, and when the final text came.</summary>
    Friend Class Heard
        Public ReadOnly Final As New ManualResetEvent(False)
        Public ReadOnly Text As New System.Text.StringBuilder
        Public ReadOnly Previews As New List(Of String)
        Public ReadOnly Backspaces As New List(Of Short)
        Public ReadOnly Errors As New List(Of Exception)
        Public States As Integer
        Public DictationId As String

        Public Sub New(ByVal clsClient As clsCommunicationInterface)
            AddHandler clsClient.RealTimeDictationTranscribedTextReceived,
                Sub(strText, strPreview, blnFinal, shtBack, strId, blnPost, blnWireless)
                    SyncLock Me
                        Text.Append(strText)
                        If strPreview <> "" Then Previews.Add(strPreview)
                        Backspaces.Add(shtBack)
                        If strId <> "" Then DictationId = strId
                    End SyncLock
                    If blnFinal Then Final.Set()
                End Sub
            AddHandler clsClient.RealTimeDictationStateUpdate, Sub(s) Interlocked.Increment(States)
            AddHandler clsClient.RealTimeDictationOnError,
                Sub(blnWeb, ex, blnSocket)
                    SyncLock Me
                        Errors.Add(ex)
                    End SyncLock
                    Final.Set()
                End Sub
        End Sub

        Public Sub WaitFinal()
            Assert.True(Final.WaitOne(90000), "no final text")
        End Sub
    End Class

    Friend Shared Function SignInForDictation(Optional ByVal strUser As String = "realtimeuser", Optional ByVal strPassword As String = "Realtime#2024", Optional ByVal strApiKey As String = "") As clsCommunicationInterface
        Dim atrResponse As clsCommunicationInterface.AuthenticationResponse
        Dim clsClient = SignIn(strUser, strPassword, atrResponse, strApiKey)
        Assert.True(atrResponse.blnLoginSuccessful, "sign-in failed")
        clsClient.Topic = "General Medicine"
        clsClient.SetDictationDemographics(New Dictionary(Of String, String))
        Return clsClient
    End Function

    Friend Shared ReadOnly Microphone As New Object

    ''' <summary>Plays the WAV through the device stand-in's microphone into clsRaldeRen (a Realtime recording, Ogg or WebM), handed to the client, while the dictation runs; the recording stops after the WAV's length.</summary>
    Friend Shared Sub Speak(ByVal clsClient As clsCommunicationInterface, ByVal strWav As String, ByVal delStart As Func(Of Boolean), Optional ByVal blnWebm As Boolean = False)
        SyncLock Microphone
            Environment.SetEnvironmentVariable("AUDIODEVICES_INPUT_WAV", strWav)
            Dim clsRaldeRen As New clsRaldeRen(Logger) With {.UseWebmAudio = blnWebm}
            clsRaldeRen.CreateWaveInDevice()
            Assert.True(clsRaldeRen.InitializeNewRecording(RALDEREN.Globals.DictationType.Realtime, Path.GetFileName(Path.ChangeExtension(strWav, ".rec.wav"))))
            Assert.True(clsRaldeRen.StartRecording())
            clsClient.SetAudioObject(clsRaldeRen)
            Assert.True(delStart())
            Thread.Sleep(CInt(New FileInfo(strWav).Length / 32) + 500)
            clsRaldeRen.StopRecording(True)
        End SyncLock
    End Sub

    ' Live Ogg audio from the microphone (clsRaldeRen recording the device stand-in), posted every chunk posting delay,
    ' the text polled at its own interval.
    <Fact>
    Public Sub HttpDictationFromTheMicrophone()
        Dim clsClient = SignInForDictation()
        clsClient.RealTimeDictationChunkPostingDelay = 300
        clsClient.RealTimeDictationMinimumChunkSize = 0
        clsClient.RealTimeDictationTextPollingWaitInterval = 200
        Dim objDictation As New Heard(clsClient)
        Speak(clsClient, Speech("the patient is doing well", "wav"), Function() clsClient.StartRealTimeDictation("realtime http mic", False))
        objDictation.WaitFinal()
        Assert.Empty(objDictation.Errors)
        Assert.Equal("the patient is doing well", objDictation.Text.ToString())
    End Sub

    ' "next" and "field" recognized as two utterances are joined again: the second piece comes as "next field" with the
    ' backspace count that removes the "next" already typed (audio sent at about real-time pace, so the first piece is
    ' committed and read before the second).
    <Fact>
    Public Sub SplitCommandIsJoinedWithBackspaces()
        Dim clsClient = SignInForDictation()
        Dim lstTexts As New List(Of String)
        AddHandler clsClient.RealTimeDictationTranscribedTextReceived, Sub(t, p, f, b, i, s, w) If t <> "" Then lstTexts.Add(t & "#" & b)
        Dim objDictation As New Heard(clsClient)
        Assert.True(clsClient.StartRealTimeDictation("realtime backspace", False, Speech("the patient is doing well next|field"), True, 800, 200))
        objDictation.WaitFinal()
        Assert.Equal(New String() {"the patient is doing well next#0", " next field#5"}, lstTexts)
    End Sub

    ''' <summary>The job as the dictation history shows it.</summary>
    Friend Shared Function History(ByVal clsClient As clsCommunicationInterface, ByVal strId As String) As clsCommunicationInterface.clsDictations
        Return clsClient.GetDictations(Date.Now.AddHours(-1), Date.Now.AddHours(1), False, False, True, True).Single(Function(d) d.id = strId)
    End Function

    ' Audio from a file in chunks at a send rate; previews while it is recognized, then the final text; the topic goes
    ' through TranslateSpeechTopic (Oncology -> General Medicine).
    <Fact>
    Public Sub HttpDictationFromAFileRaisesPreviewAndFinalText()
        Dim clsClient = SignInForDictation()
        clsClient.Topic = "Oncology"
        Dim objDictation As New Heard(clsClient)
        Assert.True(clsClient.StartRealTimeDictation("realtime http file", False, Speech("normal chest exam period the patient is doing well"), True, 2000, 200))
        objDictation.WaitFinal()
        Assert.Empty(objDictation.Errors)
        Assert.EndsWith("the patient is doing well", objDictation.Text.ToString())
        Assert.Contains(objDictation.Previews, Function(p) p.StartsWith("normal"))
        Assert.True(objDictation.States > 0)
        Dim objJob = History(clsClient, objDictation.DictationId)
        Assert.Equal("General Medicine|realtime http file", objJob.topic & "|" & objJob.externalId)
    End Sub

    ' FinalizeRealTimeDictation ends a dictation and unlocks; the next dictation on the same client then gets its own text.
    <Fact>
    Public Sub FinalizeLetsTheNextDictationRun()
        Dim clsClient = SignInForDictation()
        Dim objFirst As New Heard(clsClient)
        Assert.True(clsClient.StartRealTimeDictation("realtime first", False, Speech("normal chest exam"), True, 8000, 50))
        objFirst.WaitFinal()
        Assert.True(clsClient.FinalizeRealTimeDictation())
        Assert.False(clsClient.RealTimeDictationLocked)
        Dim objSecond As New Heard(clsClient)
        Assert.True(clsClient.StartRealTimeDictation("realtime second", False, Speech("the patient is doing well"), True, 8000, 50))
        objSecond.WaitFinal()
        Assert.Equal("the patient is doing well", objSecond.Text.ToString())
        Assert.True(clsClient.UnlockRealTimeDictation())
        Assert.False(clsClient.RealTimeDictationLocked)
    End Sub

    ' A file that cannot be read ends in RealTimeDictationOnError; FinalizeRealTimeDictation stops the polling.
    <Fact>
    Public Sub MissingFileRaisesRealTimeDictationOnError()
        Dim clsClient = SignInForDictation()
        Dim objDictation As New Heard(clsClient)
        Assert.True(clsClient.StartRealTimeDictation("realtime missing", False, Path.Combine(TestLog.Directory, "realtime-missing.ogg"), True, 4000, 100))
        objDictation.WaitFinal()
        Assert.IsType(Of FileNotFoundException)(objDictation.Errors.First())
        Assert.True(clsClient.FinalizeRealTimeDictation())
    End Sub

    ' The account's substitutions show on dictated text: the service applies the Literal, Regex and Regex Plus ones to
    ' the committed text, the client runs the fn- formatting scripts (VBScriptEngine) on it; PostJobSubstitutedText then
    ' keeps the text the program ended with as the job's substituted text.
    <Fact>
    Public Sub SubstitutionsAndFormattingScriptsShowOnDictatedTextAndPostJobSubstitutedText()
        Dim clsClient = SubstitutionTests.SignInFresh("realtimesub", "RealtimeSub#2024")
        clsClient.Topic = "General Medicine"
        Assert.True(clsClient.SubstitutionAdd("", "", "", "", New List(Of clsCommunicationInterface.clsSubstitutionsJSON) From {
            Entry("doing well", "stable", "Literal"), Entry("\bpatient\b", "pt", "Regex"), Entry("(normal)", "match.group(1).toUpperCase()", "Regex Plus"),
            Entry("realtime script", "'fn-realtime" & vbLf & "CurrentText = CurrentText & ""!""", "Regex Plus")}).blnSuccess)
        Assert.True(SubstitutionTests.Load(clsClient))
        Dim objDictation As New Heard(clsClient)
        Assert.True(clsClient.StartRealTimeDictation("realtime substitutions", False, Speech("normal chest exam period the patient is doing well"), True, 4000, 100))
        objDictation.WaitFinal()
        Dim strText = objDictation.Text.ToString()
        Assert.StartsWith("NORMAL ", strText)
        Assert.EndsWith(" the pt is stable!", strText)
        Assert.True(clsClient.PostJobSubstitutedText(objDictation.DictationId, strText & " realtime"))
        Dim strUrl = "/SCVmcServices/rest/transactions/" & objDictation.DictationId & "/substitutedText"
        Dim datEnd = Date.Now.AddSeconds(30)
        Do Until clsClient.GetDictationSubstitutedText(strUrl) = strText & " realtime" OrElse Date.Now > datEnd
            Thread.Sleep(200)
        Loop
        Assert.Equal(strText & " realtime", clsClient.GetDictationSubstitutedText(strUrl))
    End Sub

    Private Shared Function Entry(ByVal strSpoken As String, ByVal strWritten As String, ByVal strType As String) As clsCommunicationInterface.clsSubstitutionsJSON
        Return New clsCommunicationInterface.clsSubstitutionsJSON With {.spoken = strSpoken, .written = strWritten, .type = strType, .enabled = True, .description = ""}
    End Function

    ' The two alternating instances: recording that starts again while the first job is still being recognized goes to a
    ' job on the second instance, which takes over when the first is done; the text of both arrives.
    <Fact>
    Public Sub RecordingAgainGoesToTheSecondInstance()
        Dim clsClient = SignInForDictation()
        Dim objDictation As New Heard(clsClient)
        Dim evtFirstDone As New ManualResetEvent(False)
        Dim blnSecondUsed As Boolean
        AddHandler clsClient.RealTimeDictationStateUpdate, Sub(s)
                                                               If s.blnInstanceOneChunkingFinished Then evtFirstDone.Set()
                                                               If s.blnInstanceTwoIsMain Then blnSecondUsed = True
                                                           End Sub
        Dim strFirst = Speech("normal chest exam", "wav"), strSecond = Speech("the patient is doing well", "wav")
        SyncLock Microphone
            Environment.SetEnvironmentVariable("AUDIODEVICES_INPUT_WAV", strFirst)
            Dim clsRaldeRen As New clsRaldeRen(Logger)
            clsRaldeRen.CreateWaveInDevice()
            Assert.True(clsRaldeRen.InitializeNewRecording(RALDEREN.Globals.DictationType.Realtime, "realtime_two.wav"))
            Assert.True(clsRaldeRen.StartRecording())
            clsClient.SetAudioObject(clsRaldeRen)
            Assert.True(clsClient.StartRealTimeDictation("realtime two instances", False))
            Thread.Sleep(CInt(New FileInfo(strFirst).Length / 32) + 500)
            clsRaldeRen.StopRecording(False)
            Assert.True(evtFirstDone.WaitOne(10000))
            Environment.SetEnvironmentVariable("AUDIODEVICES_INPUT_WAV", strSecond)
            Assert.True(clsRaldeRen.StartRecording())
            Thread.Sleep(CInt(New FileInfo(strSecond).Length / 32) + 500)
            clsRaldeRen.StopRecording(True)
        End SyncLock
        objDictation.WaitFinal()
        Assert.Empty(objDictation.Errors)
        Assert.True(blnSecondUsed)
        Assert.Equal("normal chest examthe patient is doing well", objDictation.Text.ToString())
    End Sub
    ' ResetDroppedText mid-dictation forgets the text already typed: "field" after the reset is no longer joined to "next".
    <Fact>
    Public Sub ResetDroppedTextForgetsTheTypedText()
        Dim clsClient = SignInForDictation()
        Dim lstTexts As New List(Of String)
        AddHandler clsClient.RealTimeDictationTranscribedTextReceived, Sub(t, p, f, b, i, s, w)
                                                                             If t = "" Then Return
                                                                             lstTexts.Add(t & "#" & b)
                                                                             clsClient.ResetDroppedText()
                                                                         End Sub
        Dim objDictation As New Heard(clsClient)
        Assert.True(clsClient.StartRealTimeDictation("realtime reset", False, Speech("the patient is doing well next|field"), True, 800, 200))
        objDictation.WaitFinal()
        Assert.Equal(New String() {"the patient is doing well next#0", " field#0"}, lstTexts)
    End Sub
End Class
