Public Class FileEncryptorDecryptorTests
    <Fact>
    Public Sub FileRoundTripRestoresTheBytes()
        Dim clsCrypto As New clsFileEncryptorDecryptor(Logger)
        Assert.True(clsCrypto.Initialize())
        Dim strFile As String = Path.Combine(Directory, Guid.NewGuid().ToString() & ".ogg")
        Dim bytData(10000) As Byte
        Call New Random(7).NextBytes(bytData)
        File.WriteAllBytes(strFile, bytData)

        Assert.True(clsCrypto.EncryptOrDecryptFile(strFile, clsFileEncryptorDecryptor.CryptoAction.ActionEncrypt))
        Assert.False(File.Exists(strFile))
        Assert.NotEqual(bytData, File.ReadAllBytes(strFile & ".encrypted"))
        Assert.Equal(bytData, clsCrypto.DecryptToByteArray(strFile & ".encrypted", False))

        Assert.True(clsCrypto.EncryptOrDecryptFile(strFile & ".encrypted", clsFileEncryptorDecryptor.CryptoAction.ActionDecrypt))
        Assert.Equal(bytData, File.ReadAllBytes(strFile))
    End Sub

    <Fact>
    Public Sub StringRoundTripAndBadInput()
        Dim clsCrypto As New clsFileEncryptorDecryptor(Logger)
        Dim strSecret As String = clsCrypto.EncryptString("password1")
        Assert.NotEqual("password1", strSecret)
        Assert.Equal("password1", clsCrypto.DecryptString(strSecret))
        Assert.Equal(New Byte() {0}, clsCrypto.DecryptToByteArray(Path.Combine(Directory, "missing.encrypted"), False))
    End Sub
End Class
