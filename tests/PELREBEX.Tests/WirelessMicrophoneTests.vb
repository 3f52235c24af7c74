Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml.Linq

''' <summary>
''' Wireless microphones: the client registers a destination and polls its events; the stand-in's device side
''' (/stub/device/&lt;destination&gt;/...) does what the microphone would: events, and the audio of wireless dictations.
''' </summary>
Public Class WirelessMicrophoneTests
    Private Const User As String = "wirelessuser", Password As String = "Wireless#2024", Spoken As String = "normal chest exam", Dictation As String = "the patient has a cough"

    ''' <summary>What a client raised, in order, as short strings ("forward", "key 0", "text ...", "final", "error ...").</summary>
    Private Class Heard
        Private ReadOnly m_lstItems As New List(Of String)

        Public Sub New(clsClient As clsCommunicationInterface)
            AddHandler clsClient.WirelessMicrophoneKeyEvent, Sub(k) Add("key " & k)
            AddHandler clsClient.WirelessMicrophoneFastforwardButtonPressed, Sub() Add("forward")
            AddHandler clsClient.WirelessMicrophoneRewindButtonPressed, Sub() Add("rewind")
            AddHandler clsClient.WirelessMicrophoneCheckButtonPressed, Sub() Add("check")
            AddHandler clsClient.ShortcutMatchingMatchReceived, Sub(c, s, t, a, w, l) Add("match " & t & " " & s & If(w, " manual", ""))
            AddHandler clsClient.WirelessMicrophoneDictationOnError, Sub(w, e, d) Add("error " & e.Message)
            AddHandler clsClient.RealTimeDictationTranscribedTextReceived, Sub(t, p, f, b, id, s, m)
                                                                               If t <> "" Then Add("text " & t)
                                                                               If f AndAlso p = "" Then Add("final")
                                                                           End Sub
        End Sub

        Private Sub Add(strItem As String)
            SyncLock m_lstItems
                m_lstItems.Add(strItem)
                Monitor.PulseAll(m_lstItems)
            End SyncLock
        End Sub

        ''' <summary>Waits until the item has been heard (the given number of times); returns all heard so far.</summary>
        Public Function WaitFor(strItem As String, Optional intTimes As Integer = 1) As List(Of String)
            Dim datEnd = DateTime.Now.AddSeconds(60)
            SyncLock m_lstItems
                Do Until m_lstItems.LongCount(Function(s) s = strItem) >= intTimes
                    Dim intLeft = CInt((datEnd - DateTime.Now).TotalMilliseconds)
                    Assert.True(intLeft > 0 AndAlso Monitor.Wait(m_lstItems, intLeft), "not heard: " & strItem & " (heard: " & String.Join(", ", m_lstItems) & ")")
                Loop
                Return m_lstItems.ToList()
            End SyncLock
        End Function

        ''' <summary>The dictated text, once the final text has come.</summary>
        Public Function Dictated() As String
            Return String.Concat(WaitFor("final").Where(Function(s) s.StartsWith("text ")).Select(Function(s) s.Substring(5)))
        End Function
    End Class

    ''' <summary>A signed-in client that registered a new destination ("wireless &lt;id&gt;").</summary>
    Private Shared Function Registered(ByRef r_strDest As String, Optional blnWebsockets As Boolean = False, Optional strVersion As String = Nothing) As clsCommunicationInterface
        Dim clsClient = SignIn(User, Password)
        clsClient.EnableWirelessMicrophoneWebsockets = blnWebsockets
        If strVersion IsNot Nothing Then clsClient.UpdateSetting("wMic version", strVersion)
        r_strDest = "wireless-" & Guid.NewGuid().ToString("N")
        Assert.True(clsClient.WirelessMicrophoneRegisterDestination("wireless " & r_strDest, r_strDest))
        Return clsClient
    End Function

    ''' <summary>A request as the microphone (or a look at the service) makes it, with the account's credentials; returns the location it answers with, else the body.</summary>
    Private Shared Function Http(strPath As String, Optional bytBody As Byte() = Nothing, Optional strType As String = "application/x-www-form-urlencoded") As String
        Dim objRequest = CType(WebRequest.Create(BaseUrl & strPath), HttpWebRequest)
        objRequest.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(User & ":" & Password)))
        If bytBody IsNot Nothing Then
            objRequest.Method = "POST"
            objRequest.ContentType = strType
            Using objStream = objRequest.GetRequestStream()
                objStream.Write(bytBody, 0, bytBody.Length)
            End Using
        End If
        Using objResponse = objRequest.GetResponse(), objReader As New StreamReader(objResponse.GetResponseStream())
            Return If(objResponse.Headers("location"), objReader.ReadToEnd())
        End Using
    End Function

    Private Shared Function Device(strDest As String, strAction As String, Optional bytBody As Byte() = Nothing, Optional strType As String = "application/x-www-form-urlencoded") As String
        Return Http("/stub/device/" & strDest & "/" & strAction, If(bytBody, New Byte() {}), strType)
    End Function

    Private Shared Sub Button(strDest As String, strData As String)
        Device(strDest, "button", Encoding.ASCII.GetBytes("data=" & Uri.EscapeDataString(strData)))
    End Sub

    ''' <summary>The phrase spoken by flite (in the voice pocketsphinx hears best for it), as a 16 kHz WAV with a little silence around it.</summary>
    Private Shared Function Speech(strPhrase As String, Optional strVoice As String = "rms") As Byte()
        Dim strRaw = Path.Combine(TestLog.Directory, "wireless_" & Guid.NewGuid().ToString("N") & "_raw.wav")
        Dim strWav = strRaw.Replace("_raw.wav", ".wav")
        For Each strCommand In {"flite -voice " & strVoice & " -t """ & strPhrase & """ -o """ & strRaw & """", "sox """ & strRaw & """ -r 16000 -c 1 -b 16 """ & strWav & """ pad 0.3 1"}
            Using objProcess = Process.Start(New ProcessStartInfo("bash", "-c '" & strCommand & "'") With {.UseShellExecute = False})
                objProcess.WaitForExit()
                Assert.Equal(0, objProcess.ExitCode)
            End Using
        Next
        Return File.ReadAllBytes(strWav)
    End Function

    ''' <summary>Listens on the destination for the length of the action.</summary>
    Private Shared Sub Listening(clsClient As clsCommunicationInterface, strDest As String, actDo As Action)
        Assert.True(clsClient.WirelessMicrophoneStartListeningForEvents(strDest))
        Try
            actDo()
        Finally
            clsClient.WirelessMicrophoneStopListeningForEvents()
        End Try
    End Sub

    <Fact>
    Public Sub RegisterLoadAndDeregister()
        Dim strDest As String = Nothing
        Dim clsClient = Registered(strDest)
        Assert.True(clsClient.WirelessMicrophoneCheckIfDisplayNameExist("wireless " & strDest))
        ' With no id the client makes one (a GUID) and registers under it.
        Assert.True(clsClient.WirelessMicrophoneRegisterDestination("wireless second " & strDest, ""))
        Dim strSecond = clsClient.WirelessMicrophonesGet().Single(Function(m) m.DisplayName = "wireless second " & strDest).UniqueID
        Assert.True(Guid.TryParse(strSecond, Nothing))

        ' Another sign-in loads both from the service, on the thread LoadWirelessMicrophones starts.
        Dim clsOther = SignIn(User, Password)
        Dim evtDone As New ManualResetEvent(False)
        Dim blnOk As Boolean
        AddHandler clsOther.LoadWirelessMicrophonesCompleted, Sub(b, n, e)
                                                                  blnOk = b
                                                                  evtDone.Set()
                                                              End Sub
        Assert.True(clsOther.LoadWirelessMicrophones())
        Assert.True(evtDone.WaitOne(30000), "LoadWirelessMicrophonesCompleted was not raised")
        Assert.True(blnOk)
        Assert.Equal(strSecond, clsOther.WirelessMicrophonesGet().Single(Function(m) m.DisplayName = "wireless second " & strDest).UniqueID)

        Assert.True(clsClient.WirelessMicrophoneDeregisterDestination(strSecond))
        Assert.False(clsClient.WirelessMicrophoneCheckIfDisplayNameExist("wireless second " & strDest))
        Assert.True(clsOther.LoadWirelessMicrophonesThreaded())
        Assert.DoesNotContain(clsOther.WirelessMicrophonesGet(), Function(m) m.UniqueID = strSecond)
        Assert.True(clsOther.WirelessMicrophoneCheckIfDisplayNameExist("wireless " & strDest))
        ' The service no longer has it.
        Assert.False(clsClient.WirelessMicrophoneDeregisterDestination(strSecond))
    End Sub

    ''' <summary>The features the client registers with: WebSockets from microphone version 18, split observer keys from 18.1.</summary>
    <Fact>
    Public Sub FeaturesFollowTheVersionSettings()
        Dim Features = Function(strId As String) XDocument.Parse(Http("/SCDictation/rest/workerN/events/registration")).Descendants("registration").Single(Function(r) r.Element("id").Value = strId).Element("features").Value
        For Each objCase In {Tuple.Create(False, "", True, ""), Tuple.Create(True, "", True, "websocket"), Tuple.Create(True, "18.0.3", True, "websocket"),
                             Tuple.Create(True, "18.1.0", True, "split"), Tuple.Create(True, "18.1.0", False, "websocket"),
                             Tuple.Create(True, "17.9.4", True, ""), Tuple.Create(True, "18", True, "split")}
            Dim clsClient = SignIn(User, Password)
            clsClient.EnableWirelessMicrophoneWebsockets = objCase.Item1
            clsClient.EnableWirelessMicrophoneDoubleEventing = objCase.Item3
            If objCase.Item2 <> "" Then clsClient.UpdateSetting("wMic version", objCase.Item2)
            Dim strDest = "wireless-" & Guid.NewGuid().ToString("N")
            Assert.True(clsClient.WirelessMicrophoneRegisterDestination("wireless " & strDest, strDest))
            Dim strFeatures = Features(strDest)
            Select Case objCase.Item4
                Case "" : Assert.Equal("", strFeatures)
                Case Else
                    Assert.Matches("^clientVendor:\w+\|clientProduct:[^|]*\|clientVersion:\d+\.\d+\.\d+\.\d+\|shortcut_types:insert,page,action,script,application,template,workflow\|shortcut_voice:true\|preferredCommProtocol:websocket\|" &
                                   If(objCase.Item4 = "split", "splitObserverKey:true\|", "") & "returnSubscriptions:HYPOTHESISTEXT,STABLETEXT$", strFeatures)
            End Select
        Next
        ' A microphone app that was used on Android turns WebSockets off for good.
        Dim clsAndroid = SignIn(User, Password)
        clsAndroid.UpdateSetting("android wMic Version Name", "2.1")
        Dim strAndroid = "wireless-android-" & Guid.NewGuid().ToString("N")
        Assert.True(clsAndroid.WirelessMicrophoneRegisterDestination("wireless android", strAndroid))
        Assert.Equal("", Features(strAndroid))
        Assert.False(clsAndroid.EnableWirelessMicrophoneWebsockets)
    End Sub

    <Fact>
    Public Sub ViewAndDeletePendingEvents()
        Dim strDest As String = Nothing
        Dim clsClient = Registered(strDest)
        Assert.Empty(clsClient.WirelessMicrophoneViewAllPendingEvents(strDest))
        Button(strDest, "next-field-action")
        Device(strDest, "dictation/start", {1, 2, 3}, "audio/ogg")
        Device(strDest, "dictation/end")
        Dim lstEvents = clsClient.WirelessMicrophoneViewAllPendingEvents(strDest)
        Assert.Equal({"button pressed next-field-action", "dictation key-pressed", "dictation key-released", "dictation audio-complete"},
                     lstEvents.Select(Function(e) e.strEventClass & " " & e.strEvent & If(e.strReferencedItem.StartsWith("/SCFileserver/audio/"), "", " " & e.strReferencedItem)))
        Assert.True(clsClient.WirelessMicrophoneDeleteSpecificEvent(lstEvents(1).strID))
        Assert.Equal(3, clsClient.WirelessMicrophoneViewAllPendingEvents(strDest).Count)
        Assert.False(clsClient.WirelessMicrophoneDeleteSpecificEvent(lstEvents(1).strID))
        Assert.True(clsClient.WirelessMicrophoneDeleteAllPendingEvents(strDest))
        Assert.Empty(clsClient.WirelessMicrophoneViewAllPendingEvents(strDest))
    End Sub

    ''' <summary>Each event the microphone sends raises its event on the client; shortcuts are matched and their use posted.</summary>
    <Fact>
    Public Sub EventsRaiseTheirEvents()
        Dim strDest As String = Nothing
        Dim clsClient = Registered(strDest)
        ShortcutTests.Load(clsClient)
        If Not clsClient.ShortcutCheckIfPersonalSpokenFormExist(Spoken) Then ShortcutTests.Add(clsClient, Spoken)
        clsClient.m_lstActiveShortcutsForActiveApplication.Add(New clsCommunicationInterface.clsActiveShortcutsForActiveApplication With {.SpokenForm = Spoken})
        Assert.True(clsClient.GenerateGrammarWithSelectAndSayForMatchingService())
        Dim blnIgnoreNext As Boolean
        AddHandler clsClient.WirelessMicrophoneCheckToIgnoreMicrophoneEvents, Sub(ByRef r As Object)
                                                                                  r = blnIgnoreNext
                                                                                  blnIgnoreNext = False
                                                                              End Sub
        Dim objHeard As New Heard(clsClient)
        Listening(clsClient, strDest,
            Sub()
                Device(strDest, "registered")
                Button(strDest, "next-field-action")
                objHeard.WaitFor("forward")
                ' The registered event came first: text for fast shortcuts goes up to the microphone.
                clsClient.UpdateWirelessMicrophoneJobTextFastShortcuts("wireless select and say")
                Assert.Contains("wireless select and say", Http("/stub/device/" & strDest & "/text"))
                Button(strDest, "previous-field-action")
                Button(strDest, "open select and say")
                objHeard.WaitFor("check")

                ' A voiceless shortcut: matched by its spoken form, and its use posted.
                Button(strDest, Spoken)
                objHeard.WaitFor("match 1 " & Spoken & " manual")
                Dim strID = clsClient.GetShortcutIDFromSpokenForm(Spoken)
                For intTry = 1 To 100
                    If Http("/stub/device/" & strDest & "/usage").Contains("""shortcutId"":" & strID) Then Exit For
                    Assert.True(intTry < 100, "no shortcut usage posted")
                    Thread.Sleep(100)
                Next
                Assert.Contains("""spokenForm"":""" & Spoken & """", Http("/stub/device/" & strDest & "/usage"))

                ' A spoken shortcut: key pressed and released, then the audio is matched against the client's grammar.
                Device(strDest, "shortcut", Speech(Spoken), "audio/wav")
                Dim lstHeard = objHeard.WaitFor("match 1 " & Spoken)
                Assert.Equal({"key 2", "key 3"}, lstHeard.Where(Function(s) s.StartsWith("key")))
                ' Recognized on the microphone: the recognition result carries the spoken form and confidence.
                Dim strGrammar = "<grammar xml:lang=""en-us"" version=""1.0"" root=""ROOT"" xmlns=""http://www.w3.org/2001/06/grammar""><rule id=""ROOT""><one-of><item>" & Spoken & "</item><item>insert signature block</item></one-of></rule></grammar>"
                Device(strDest, "recognition?grammar=" & Uri.EscapeDataString(Http("/scgrammar/NUANCE", Encoding.UTF8.GetBytes(strGrammar), "text/xml")), Speech(Spoken), "audio/wav")
                objHeard.WaitFor("match 2 " & Spoken)

                ' Events the program asks to ignore are dropped.
                blnIgnoreNext = True
                Button(strDest, "next-field-action")
                Button(strDest, "previous-field-action")
                Assert.Equal(1, objHeard.WaitFor("rewind", 2).Where(Function(s) s = "forward").Count())
                clsClient.IgnoreWirelessMicrophoneEvents = True
                Button(strDest, "next-field-action")
                Dim datEnd = DateTime.Now.AddSeconds(30)
                Do While clsClient.WirelessMicrophoneViewAllPendingEvents(strDest).Count > 0 AndAlso DateTime.Now < datEnd
                    Thread.Sleep(100)
                Loop
                Thread.Sleep(1000)
                clsClient.IgnoreWirelessMicrophoneEvents = False
                ' While the microphone is disabled for the session, its events wait at the service.
                clsClient.WirelessMicrophoneDisabledForCurrentSession = True
                Thread.Sleep(500)
                Button(strDest, "previous-field-action")
                Thread.Sleep(1000)
                Assert.Single(clsClient.WirelessMicrophoneViewAllPendingEvents(strDest))
                clsClient.WirelessMicrophoneDisabledForCurrentSession = False
                Assert.Equal(1, objHeard.WaitFor("rewind", 3).Where(Function(s) s = "forward").Count())
            End Sub)
    End Sub

    ''' <summary>Events queued before the client signed in (older than the service time at sign-in) are dropped.</summary>
    <Fact>
    Public Sub EventsBeforeSignInAreDropped()
        Dim strDest As String = Nothing
        Registered(strDest)
        Button(strDest, "next-field-action")
        Dim clsClient = SignIn(User, Password)
        Dim objHeard As New Heard(clsClient)
        Listening(clsClient, strDest,
            Sub()
                Button(strDest, "previous-field-action")
                Assert.Equal({"rewind"}, objHeard.WaitFor("rewind"))
                Assert.Empty(clsClient.WirelessMicrophoneViewAllPendingEvents(strDest))
            End Sub)
    End Sub

    ''' <summary>Over HTTP: the dictation key starts a dictation of the microphone's audio; audio-complete ends it.</summary>
    <Fact>
    Public Sub DictationOverHttp()
        Dim strDest As String = Nothing
        Dim clsClient = Registered(strDest)
        clsClient.Topic = "General Medicine"
        Dim objHeard As New Heard(clsClient)
        Listening(clsClient, strDest,
            Sub()
                Dim bytSpeech = Speech(Dictation, "kal16")
                Device(strDest, "dictation/start", bytSpeech.Take(bytSpeech.Length \ 2).ToArray(), "audio/wav")
                objHeard.WaitFor("key 0")
                Device(strDest, "dictation/audio", bytSpeech.Skip(bytSpeech.Length \ 2).ToArray(), "audio/wav")
                Device(strDest, "dictation/end")
                Assert.Contains("cough", objHeard.Dictated())
                Assert.DoesNotContain(objHeard.WaitFor("key 1"), Function(s) s.StartsWith("error"))
            End Sub)
    End Sub

    ''' <summary>
    ''' Over the WebSocket, in double-event mode (microphone 18.1): the dictation key only tells the program, the observer key
    ''' opens wsrouter/&lt;key&gt; and the text comes in frames.
    ''' </summary>
    <Fact>
    Public Sub DictationOverWebSocket()
        Dim strDest As String = Nothing
        Dim clsClient = Registered(strDest, True, "18.1.0")
        Dim objHeard As New Heard(clsClient)
        Listening(clsClient, strDest,
            Sub()
                Device(strDest, "dictation/start", Speech(Dictation, "kal16"), "audio/wav")
                Device(strDest, "dictation/end")
                Assert.Contains("cough", objHeard.Dictated())
                Dim lstHeard = objHeard.WaitFor("key 1")
                Assert.Equal(1, lstHeard.Where(Function(s) s = "key 0").Count())
                Assert.Equal(1, lstHeard.Where(Function(s) s = "final").Count())
                Assert.DoesNotContain(lstHeard, Function(s) s.StartsWith("error"))
            End Sub)
    End Sub

    ''' <summary>Failures reach WirelessMicrophoneDictationOnError: audio the service cannot decode (the next dictation works), and a destination that is gone.</summary>
    <Fact>
    Public Sub FailuresRaiseDictationOnError()
        Dim strDest As String = Nothing
        Dim clsClient = Registered(strDest, True)
        Dim objHeard As New Heard(clsClient)
        Listening(clsClient, strDest,
            Sub()
                Device(strDest, "dictation/start", Encoding.ASCII.GetBytes("not audio"), "audio/ogg")
                Device(strDest, "dictation/end")
                objHeard.WaitFor("error WebSocket unintelligible audio")
                objHeard.WaitFor("key 1")
                ' The next dictation (an observer key alone, without split keys) runs as usual.
                Device(strDest, "dictation/start", Speech(Dictation, "kal16"), "audio/wav")
                Device(strDest, "dictation/end")
                Assert.Contains("cough", String.Concat(objHeard.WaitFor("key 1", 2)))
                ' A WebSocket that cannot open (its proxy refuses the connection) ends in an error too, not in a wait.
                Dim objListener As New Sockets.TcpListener(IPAddress.Loopback, 0)
                objListener.Start()
                Dim intClosedPort = CType(objListener.LocalEndpoint, IPEndPoint).Port
                objListener.Stop()
                clsClient.SetFastDictationProxyServer("localhost", intClosedPort)
                Device(strDest, "dictation/start", Speech(Dictation, "kal16"), "audio/wav")
                Device(strDest, "dictation/end")
                objHeard.WaitFor("key 1", 3)
                Assert.True(SpinWait.SpinUntil(Function() objHeard.WaitFor("key 1", 3).LongCount(Function(s) s.StartsWith("error")) = 2, 10000))
                clsClient.SetFastDictationProxyServer("", 0)
                Assert.True(clsClient.WirelessMicrophoneDeregisterDestination(strDest))
                objHeard.WaitFor("error Wireless Microphone Destination Registration Lost")
                Assert.False(clsClient.IsWirelessMicrophoneListeningForEvents)
            End Sub)
    End Sub
End Class
