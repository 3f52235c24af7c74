Imports System.Threading
Imports RALDEREN

''' <summary>
''' Shortcut matching: the spoken shortcut name plays through the device stand-in's microphone into clsRaldeRen, the client
''' streams it with its grammar to the stand-in's matching service, which answers with the grammar item it heard.
''' </summary>
Public Class ShortcutMatchingTests
    Private Shared ReadOnly s_objMicrophone As New Object

    ''' <summary>The phrase spoken by flite as a 16 kHz WAV with a little silence around it.</summary>
    Private Shared Function Speech(strPhrase As String) As String
        Dim strRaw = Path.Combine(TestLog.Directory, "shortcut_" & Guid.NewGuid().ToString("N") & "_raw.wav")
        Dim strWav = strRaw.Replace("_raw.wav", ".wav")
        Run("flite", "-voice rms -t """ & strPhrase & """ -o """ & strRaw & """")
        Run("sox", """" & strRaw & """ -r 16000 -c 1 -b 16 """ & strWav & """ pad 0.3 1")
        Return strWav
    End Function

    Private Shared Sub Run(strProgram As String, strArguments As String)
        Using objProcess = Process.Start(New ProcessStartInfo(strProgram, strArguments) With {.UseShellExecute = False})
            objProcess.WaitForExit()
            Assert.Equal(0, objProcess.ExitCode)
        End Using
    End Sub

    ''' <summary>Says the phrase into the microphone during ShortcutProcessAudioMatchingStreaming; returns the matched spoken form and type.</summary>
    Private Shared Function Match(clsClient As clsCommunicationInterface, strPhrase As String, Optional strSelectAndSay As String = "") As Tuple(Of String, Byte)
        Dim strWav = Speech(strPhrase)
        Dim evtDone As New ManualResetEvent(False)
        Dim objResult As Tuple(Of String, Byte) = Nothing
        Dim excError As Exception = Nothing
        AddHandler clsClient.ShortcutMatchingMatchReceived, Sub(c, s, t, a, w, l)
                                                                 objResult = Tuple.Create(s, t)
                                                                 evtDone.Set()
                                                             End Sub
        AddHandler clsClient.ShortcutMatchingOnError, Sub(w, e)
                                                          excError = e
                                                          evtDone.Set()
                                                      End Sub
        SyncLock s_objMicrophone
            Environment.SetEnvironmentVariable("AUDIODEVICES_INPUT_WAV", strWav)
            Dim clsRaldeRen As New clsRaldeRen(Logger)
            clsRaldeRen.CreateWaveInDevice()
            Assert.True(clsRaldeRen.InitializeNewRecording(RALDEREN.Globals.DictationType.Shortcut, "shortcut_match.wav"))
            Assert.True(clsRaldeRen.StartRecording())
            clsClient.SetAudioObject(clsRaldeRen)
            Assert.True(clsClient.ShortcutProcessAudioMatchingStreaming("shortcut-external"))
            If strSelectAndSay <> "" Then clsClient.ShortcutUpdateText(strSelectAndSay)
            ' The microphone plays the WAV at real-time pace; the host turns it off when the speaker is done.
            Thread.Sleep(CInt(New FileInfo(strWav).Length / 32))
            clsRaldeRen.StopRecording(True)
            clsRaldeRen.DeviceAudioState = RALDEREN.Globals.AudioState.TURNED_OFF
            Assert.True(evtDone.WaitOne(60000), "neither ShortcutMatchingMatchReceived nor ShortcutMatchingOnError was raised")
        End SyncLock
        Assert.Null(excError)
        Return objResult
    End Function

    <Fact>
    Public Sub SpokenShortcutMatches()
        Dim clsClient = SignIn(ShortcutTests.User, ShortcutTests.Password)
        ShortcutTests.Load(clsClient)
        For Each strSpoken In {"normal chest exam", "insert signature block"}
            If Not clsClient.ShortcutCheckIfPersonalSpokenFormExist(strSpoken) Then ShortcutTests.Add(clsClient, strSpoken)
            clsClient.m_lstActiveShortcutsForActiveApplication.Add(New clsCommunicationInterface.clsActiveShortcutsForActiveApplication With {.SpokenForm = strSpoken})
        Next
        Assert.Equal("normal chest exam", Match(clsClient, "normal chest exam", "the patient has a cough").Item1)
        ' With option-box items set, the grammar holds only them.
        clsClient.SetOptionBoxGrammarItems(New List(Of clsCommunicationInterface.ComboBoxCommand) From {
            New clsCommunicationInterface.ComboBoxCommand With {.SpokenForm = "left lower lobe"}, New clsCommunicationInterface.ComboBoxCommand With {.SpokenForm = "right upper lobe"}})
        Assert.Equal("left lower lobe", Match(clsClient, "left lower lobe").Item1)
        Assert.Equal("<no_match>", Match(clsClient, "normal chest exam").Item1)
        clsClient.ClearOptionBoxGrammarItems()
        Assert.Equal("insert signature block", Match(clsClient, "insert signature block").Item1)
    End Sub

    <Fact>
    Public Sub ClientSideRecognitionIsRecorded()
        Dim clsClient = SignIn(ShortcutTests.User, ShortcutTests.Password)
        Dim bytAudio = File.ReadAllBytes(Speech("insert signature block")).Skip(44).ToArray()
        ' The grammar and the audio go to the file server; the usage record names them.
        Assert.True(clsClient.PostClientSideASRRecognitionThreaded(bytAudio, "insert signature block", "insert signature block", 0))
        Assert.True(ShortcutTests.WaitForLog("Shortcut usage status:={""success"":[""clientsidereco-"))
        Assert.True(clsClient.PostClientSideASRRecognition(bytAudio, "insert signature block", "insert signature block", 1500))
        Assert.True(ShortcutTests.WaitForLog("Shortcut usage status:={""success"":[""clientsidekeyw-"))
    End Sub

    <Fact>
    Public Sub SelectAndSayGrammarUpload()
        Dim clsClient = SignIn(ShortcutTests.User, ShortcutTests.Password)
        ShortcutTests.Load(clsClient)
        ' ShortcutUpdateText supplies the select-and-say text only while a grammar update is awaited.
        clsClient.ShortcutSetGrammarWait(True)
        clsClient.ShortcutUpdateText("the patient has a cough")
        Assert.True(clsClient.GenerateGrammarWithSelectAndSayForMatchingService())
    End Sub
End Class
