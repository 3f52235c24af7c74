Public Class SignInTests
    <Fact>
    Public Sub AuthenticateWithPassword()
        Dim atrResponse As clsCommunicationInterface.AuthenticationResponse
        SignIn("dictuser", "Dictate#2024", atrResponse)
        Assert.True(atrResponse.blnLoginSuccessful)
        Assert.False(atrResponse.blnIsAdmin)
    End Sub
End Class
