Imports Newtonsoft.Json

Public Class WebSocketMessageTests
    <Fact>
    Public Sub FieldNamesAreTheWireFormat()
        Dim objMessage = JsonConvert.DeserializeObject(Of clsWebSocketMessage)("{""method"":""TEXT"",""data"":{""kind"":""STABLETEXT"",""text"":""hello"",""markers"":[{""audioStart"":1.5}]}}")
        Assert.Equal(clsWebSocketMessage.methodEnum.TEXT, objMessage.method)
        Assert.Equal("hello", objMessage.data.text)
        Assert.Equal(1.5D, objMessage.data.markers(0).audioStart)
        Assert.Contains("""method"":""TEXT""", JsonConvert.SerializeObject(objMessage))
    End Sub
End Class
