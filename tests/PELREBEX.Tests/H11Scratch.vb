Public Class H11Scratch
    <Fact>
    Public Sub TwoWebSocketDictations()
        Dim strDest As String = Nothing
        Dim clsClient = WirelessMicrophoneTests.RegisteredX(strDest)
        Dim objHeard As New WirelessMicrophoneTests.HeardX(clsClient)
        Assert.True(clsClient.WirelessMicrophoneStartListeningForEvents(strDest))
        Try
            For i = 1 To 2
                WirelessMicrophoneTests.DeviceX(strDest, "dictation/start", WirelessMicrophoneTests.SpeechX("the patient has a cough", "kal16"), "audio/wav")
                WirelessMicrophoneTests.DeviceX(strDest, "dictation/end")
                Dim l = objHeard.WaitFor("key 1", i)
                Console.WriteLine(String.Join(" / ", l))
            Next
        Finally
            clsClient.WirelessMicrophoneStopListeningForEvents()
        End Try
    End Sub
End Class
