''' <summary>
''' Tests clsFileEncryptorDecryptor round trips. Encrypting a file writes it under an ".encrypted"
''' suffix and removes the plain file. The result decrypts back to the same bytes, both in memory
''' and on disk. Encrypted strings decrypt to the original text, including non-ASCII characters.
''' </summary>
Public Class FileEncryptorDecryptorTests
    <Fact>
    Public Sub FileRoundTripRestoresTheBytes()
        Dim clsCrypto As New clsFileEncryptorDecryptor(Logger)
        Assert.True(clsCrypto.Initialize())
        Dim strFile As String = Path.Combine(Directory, Guid.NewGuid().ToString() & ".ogg")
        ' A VB array bound is the upper index, so this holds 10001 bytes.
        Dim bytData(10000) As Byte
        ' The fixed seed makes the test data the same on every run.
        Call New Random(7).NextBytes(bytData)
        File.WriteAllBytes(strFile, bytData)

        Assert.True(clsCrypto.EncryptOrDecryptFile(strFile, clsFileEncryptorDecryptor.CryptoAction.ActionEncrypt))
        Assert.False(File.Exists(strFile))
        Assert.NotEqual(bytData, File.ReadAllBytes(strFile & ".encrypted"))
        Assert.Equal(bytData, clsCrypto.DecryptToByteArray(strFile & ".encrypted", False))

        Assert.True(clsCrypto.EncryptOrDecryptFile(strFile & ".encrypted", clsFileEncryptorDecryptor.CryptoAction.ActionDecrypt))
        Assert.Equal(bytData, File.ReadAllBytes(strFile))

        ' Only the file's own marker goes: a folder whose name holds it stays where it is.
        Dim strFolderFile As String = Path.Combine(Directory, Guid.NewGuid().ToString() & ".encrypted", "audio.ogg")
        System.IO.Directory.CreateDirectory(Path.GetDirectoryName(strFolderFile))
        File.WriteAllBytes(strFolderFile, bytData)
        Assert.True(clsCrypto.EncryptOrDecryptFile(strFolderFile, clsFileEncryptorDecryptor.CryptoAction.ActionEncrypt))
        Assert.True(clsCrypto.EncryptOrDecryptFile(strFolderFile & ".encrypted", clsFileEncryptorDecryptor.CryptoAction.ActionDecrypt))
        Assert.Equal(bytData, File.ReadAllBytes(strFolderFile))
    End Sub

    <Fact>
    Public Sub StringRoundTripAndBadInput()
        Dim clsCrypto As New clsFileEncryptorDecryptor(Logger)
        Dim strSecret As String = clsCrypto.EncryptString("password1")
        Assert.NotEqual("password1", strSecret)
        Assert.Equal("password1", clsCrypto.DecryptString(strSecret))
        Assert.Equal("pässwörd", clsCrypto.DecryptString(clsCrypto.EncryptString("pässwörd")))
        ' A missing file yields a single zero byte instead of an exception.
        Assert.Equal(New Byte() {0}, clsCrypto.DecryptToByteArray(Path.Combine(Directory, "missing.encrypted"), False))
    End Sub
End Class
