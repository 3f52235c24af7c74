Imports System.Threading
Imports PELREBEX.Tests.RealTimeDictationTests

''' <summary>Fast dictation over the WebSocket (PROTOCOL section 8) against the stand-in.</summary>
Public Class FastDictationTests
    ' Ogg audio from a file, signed in with a password; the topic picks the WebSocket path (Neurosurgery -> surgery).
    <Fact>
    Public Sub FastDictationFromAnOggFileRaisesFinalText()
        Dim clsClient = SignInForDictation()
        clsClient.Topic = "Neurosurgery"
        Dim objDictation As New Heard(clsClient)
        Assert.True(clsClient.StartRealTimeDictation("fast ogg", True, Speech("normal chest exam period the patient is doing well"), True, 4000, 100))
        objDictation.WaitFinal()
        Assert.Empty(objDictation.Errors)
        Assert.EndsWith("the patient is doing well", objDictation.Text.ToString())
        Assert.Contains(objDictation.Previews, Function(p) p.StartsWith("normal"))
        Assert.True(SpinWait.SpinUntil(Function() clsClient.WebsocketDictationCompleted, 5000))  ' set right after the final text is raised
        Dim objJob = History(clsClient, objDictation.DictationId)
        Assert.Equal("surgery|fast ogg", objJob.topic & "|" & objJob.externalId)
    End Sub

    ' WebM Opus audio (UseWebmAudio), signed in with an API key (PROTOCOL section 8: apikey in STARTDICTATION).
    <Fact>
    Public Sub FastDictationFromAWebmFileWithAnApiKey()
        Dim clsClient = SignInForDictation(strApiKey:="realtimeuser-apikey-0010")
        clsClient.UseWebmAudio = True
        Dim objDictation As New Heard(clsClient)
        Assert.True(clsClient.StartRealTimeDictation("fast webm", True, Speech("the patient is doing well", "webm"), True, 2000, 100))
        objDictation.WaitFinal()
        Assert.Empty(objDictation.Errors)
        Assert.Equal("the patient is doing well", objDictation.Text.ToString())
    End Sub

    ' Live WebM audio from the microphone (clsRaldeRen recording the device stand-in); the text before the pause comes as
    ' stable text before the final text.
    <Fact>
    Public Sub FastDictationFromTheMicrophoneInWebm()
        Dim clsClient = SignInForDictation()
        clsClient.UseWebmAudio = True
        Dim objDictation As New Heard(clsClient)
        Speak(clsClient, Speech("the patient is doing well|normal chest exam", "wav"), Function() clsClient.StartRealTimeDictation("microphone,fast", True), True)
        objDictation.WaitFinal()
        Assert.Empty(objDictation.Errors)
        Assert.Equal("the patient is doing well normal chest exam", objDictation.Text.ToString())
    End Sub

    ' Voice-command mode: the list goes to the service as commands, and a COMMAND frame ends the dictation with the command id.
    <Fact>
    Public Sub VoiceCommandModeEndsWithTheCommandId()
        Dim clsClient = SignInForDictation()
        clsClient.SetVoiceCommandWebSocket = True
        clsClient.VoiceCommandWebsocketList = New List(Of String) From {"print report", "Sign 2 notes"}
        Dim objDictation As New Heard(clsClient)
        Assert.True(clsClient.StartRealTimeDictation("fast voice command", True, Speech("print report"), True, 4000, 100))
        objDictation.WaitFinal()
        Assert.Equal(" {{ print report }}", objDictation.Text.ToString())
    End Sub

    ' Mid-dictation commands: with CreateVocabForRecordingCommands (the default) the bracketed entries of RecordingCommandList
    ' go to the service as commands (phrase from the id); the COMMAND frame's id takes the place of the spoken words in the
    ' text, by its audio offset among the word markers.
    <Fact>
    Public Sub MidDictationCommandIsPlacedInTheText()
        Dim clsClient = SignInForDictation()
        clsClient.EnableMidDictationCommands = True
        clsClient.RecordingCommandList = New List(Of String) From {"[next_paragraph]", "open chart"}
        Dim objDictation As New Heard(clsClient)
        Assert.True(clsClient.StartRealTimeDictation("fast mid command", True, Speech("the patient is doing well next paragraph normal chest exam"), True, 4000, 100))
        objDictation.WaitFinal()
        Assert.Equal("the patient is doing well [next_paragraph] normal chest exam", objDictation.Text.ToString())
    End Sub

    ' Too much silence: the service's error frame ends the dictation through RealTimeDictationOnError.
    <Fact>
    Public Sub TooMuchSilenceEndsInAnError()
        Dim clsClient = SignInForDictation()
        Dim objDictation As New Heard(clsClient)
        Assert.True(clsClient.StartRealTimeDictation("fast silence", True, Speech(""), True, 8000, 50))
        objDictation.WaitFinal()
        Assert.Equal("WebSocket too much silence", objDictation.Errors.Single().Message)
    End Sub

    ' Live audio under the minimum (1500 bytes of WebM) is cancelled: the dictation ends with an empty final text.
    <Fact>
    Public Sub TooLittleLiveAudioIsCancelled()
        Dim clsClient = SignInForDictation()
        clsClient.UseWebmAudio = True
        Dim objDictation As New Heard(clsClient)
        Dim strWav = Path.Combine(TestLog.Directory, "fast-" & Guid.NewGuid.ToString("N") & ".wav")
        Process.Start("sox", $"-n -r 16000 -c 1 -b 16 {strWav} trim 0 0.1").WaitForExit()
        Speak(clsClient, strWav, Function() clsClient.StartRealTimeDictation("short,fast", True), True)
        objDictation.WaitFinal()
        Assert.Empty(objDictation.Errors)
        Assert.Equal("", objDictation.Text.ToString())
    End Sub

    ' Embedded commands split the dictated text: the command goes out as its own piece, and the text after a command that
    ' requires a reset loses its leading space.
    <Fact>
    Public Sub EmbeddedCommandsSplitTheText()
        Dim clsClient = SignInForDictation()
        clsClient.EmbeddedCommands = New String() {"next paragraph"}
        clsClient.EmbeddedCommandsRequiresReset = New Boolean() {True}
        Dim lstTexts As New List(Of String)
        AddHandler clsClient.RealTimeDictationTranscribedTextReceived, Sub(t, p, f, b, i, s, w) If t <> "" Then lstTexts.Add(t)
        Dim objDictation As New Heard(clsClient)
        Assert.True(clsClient.StartRealTimeDictation("fast embedded", True, Speech("the patient is doing well next paragraph normal chest exam"), True, 4000, 100))
        objDictation.WaitFinal()
        Assert.Equal(New String() {"the patient is doing well", " next paragraph", "normal chest exam"}, lstTexts)
    End Sub

    ' SetFastDictationProxyServer: the WebSocket goes through an HTTP CONNECT proxy started here (Debian's privoxy: the
    ' WebSocket library takes only an "HTTP/1.1 200" answer to CONNECT, and tinyproxy answers "HTTP/1.0 200").
    <Fact>
    Public Sub FastDictationThroughAProxy()
        Dim objListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        objListener.Start()
        Dim intPort = CType(objListener.LocalEndpoint, Net.IPEndPoint).Port
        objListener.Stop()
        Dim strBase = Path.Combine(TestLog.Directory, "fast-proxy-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(TestLog.Directory)
        File.WriteAllText(strBase & ".conf", $"listen-address 127.0.0.1:{intPort}{vbLf}debug 1{vbLf}")
        Using objProxy = Process.Start(New ProcessStartInfo("/usr/sbin/privoxy", $"--no-daemon {strBase}.conf") With {.UseShellExecute = False, .RedirectStandardError = True})
            Dim tskLog = objProxy.StandardError.ReadToEndAsync()
            Try
                Dim clsClient = SignInForDictation()
                clsClient.SetFastDictationProxyServer("127.0.0.1", intPort)
                Dim objDictation As New Heard(clsClient)
                Assert.True(clsClient.StartRealTimeDictation("fast proxy", True, Speech("the patient is doing well"), True, 4000, 100))
                objDictation.WaitFinal()
                Assert.Equal("the patient is doing well", objDictation.Text.ToString())
            Finally
                objProxy.Kill()
            End Try
            Assert.Contains("Request: localhost:443/", tskLog.Result)
        End Using
    End Sub

    ' ConvertParagraphToNewParagraph (the default) turns a dictated "paragraph" into two line breaks and capitalizes what follows.
    <Fact>
    Public Sub ParagraphBecomesANewParagraphUnlessTurnedOff()
        Dim strWav = Speech("the patient is doing well next paragraph normal chest exam")
        Dim lstTexts As New List(Of String)
        For Each blnConvert In {True, False}
            Dim clsClient = SignInForDictation()
            clsClient.ConvertParagraphToNewParagraph = blnConvert
            Dim objDictation As New Heard(clsClient)
            Assert.True(clsClient.StartRealTimeDictation("fast paragraph", True, strWav, True, 4000, 100))
            objDictation.WaitFinal()
            lstTexts.Add(objDictation.Text.ToString())
        Next
        Assert.Equal(New String() {"the patient is doing well next" & vbCrLf & vbCrLf & "Normal chest exam", "the patient is doing well next paragraph normal chest exam"}, lstTexts)
    End Sub

    ' Enumerations: "next number" becomes the next number of the list; ResetEnumerationCounter starts the list again.
    <Fact>
    Public Sub NextNumberCountsUntilReset()
        Dim strWav = Speech("next number, the patient is doing well")
        Dim clsClient = SignInForDictation()
        Dim lstTexts As New List(Of String)
        For Each blnReset In {False, False, True}
            If blnReset Then clsClient.ResetEnumerationCounter()
            Dim objDictation As New Heard(clsClient)
            Assert.True(clsClient.StartRealTimeDictation("fast enumeration", True, strWav, True, 4000, 100))
            objDictation.WaitFinal()
            lstTexts.Add(objDictation.Text.ToString())
        Next
        Assert.Equal({vbCrLf & "1. The patient is doing well", vbCrLf & "2. The patient is doing well", vbCrLf & "1. The patient is doing well"}, lstTexts)
    End Sub


    ' Field commands ([next_field], ...) go to the service as mid-dictation commands only with EnableMidDictationFieldCommands;
    ' otherwise the words stay text.
    <Fact>
    Public Sub FieldCommandsNeedEnableMidDictationFieldCommands()
        Dim strWav = Speech("the patient is doing well next field normal chest exam")
        Dim lstTexts As New List(Of String)
        For Each blnFields In {True, False}
            Dim clsClient = SignInForDictation()
            clsClient.EnableMidDictationCommands = True
            clsClient.EnableMidDictationFieldCommands = blnFields
            clsClient.RecordingCommandList = New List(Of String) From {"[next_field]"}
            Dim objDictation As New Heard(clsClient)
            Assert.True(clsClient.StartRealTimeDictation("fast field command", True, strWav, True, 4000, 100))
            objDictation.WaitFinal()
            lstTexts.Add(objDictation.Text.ToString())
        Next
        Assert.StartsWith("the patient is doing well [next_field] normal", lstTexts(0))
        Assert.StartsWith("the patient is doing well next field normal", lstTexts(1))
    End Sub

    ' A key the service refuses ends in its AUTH_FAILED frame: UnauthorizedException, and the client starts no more dictations.
    <Fact>
    Public Sub RefusedApiKeyRaisesUnauthorizedAndStopsDictation()
        Dim clsClient = SignInForDictation(strApiKey:="realtimeuser-apikey-0010")
        clsClient.BearerToken = "realtime-wrong-key"
        Dim evtUnauthorized As New ManualResetEvent(False)
        AddHandler clsClient.UnauthorizedException, Sub() evtUnauthorized.Set()
        Assert.True(clsClient.StartRealTimeDictation("fast refused", True, Speech("normal chest exam"), True, 4000, 100))
        Assert.True(evtUnauthorized.WaitOne(30000), "UnauthorizedException was not raised")
        Assert.False(clsClient.StartRealTimeDictation("fast refused again", True, Speech("normal chest exam"), True, 4000, 100))
    End Sub
    ' A boundary request (FastDictation.SendEndSegmentWithNextAudioChunk) on live audio makes the service commit the text up
    ' to that time at once, as its own piece; the requested time moves later by the non-vocal commands before it (1.1 s + 1 s).
    <Fact>
    Public Sub BoundaryRequestCommitsTheTextUpToItPastNonVocalCommands()
        Dim clsClient = SignInForDictation()
        Dim lstTexts As New List(Of String)
        AddHandler clsClient.RealTimeDictationTranscribedTextReceived, Sub(t, p, f, b, i, s, w) If t <> "" Then lstTexts.Add(t)
        Dim objDictation As New Heard(clsClient)
        Speak(clsClient, Speech("normal chest exam, patient is doing well", "wav"),
              Function()
                  If Not clsClient.StartRealTimeDictation("boundary,fast", True) Then Return False
                  clsClient.FastDictation.NonVocalCommandPositions.Add(New clsFastDictationWebSocket.NonVocalCommandPosition(Date.Now, 500, 500, 1000, clsFastDictationWebSocket.NonVocalCommandType.NextField))
                  clsClient.FastDictation.SendEndSegmentWithNextAudioChunk(1100)
                  Return True
              End Function)
        objDictation.WaitFinal()
        Assert.Equal(New String() {"normal chest exam", " patient is doing well"}, lstTexts)
    End Sub

    ' The built-in "lateral" rules (text starting "lateral period" keeps only the word "period", as after "literal") apply
    ' unless SkipBuiltInLateralSubstitutions.
    <Fact>
    Public Sub LateralPunctuationUnlessSkipBuiltInLateralSubstitutions()
        Dim strWav = Speech("lateral period the patient is doing well")
        Dim lstTexts As New List(Of String)
        For Each blnSkip In {False, True}
            Dim clsClient = SignInForDictation()
            clsClient.SkipBuiltInLateralSubstitutions = blnSkip
            Dim objDictation As New Heard(clsClient)
            Assert.True(clsClient.StartRealTimeDictation("fast lateral", True, strWav, True, 4000, 100))
            objDictation.WaitFinal()
            lstTexts.Add(objDictation.Text.ToString())
        Next
        Assert.Equal(New String() {"period the patient is doing well", "lateral period the patient is doing well"}, lstTexts)
    End Sub
End Class
