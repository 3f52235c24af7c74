Option Explicit On
Option Strict On

Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' Initialize must succeed before the file methods are used, because they pass m_bytKey and m_bytIV
''' to RijndaelManaged; the string methods build their own key from PASSWORD on every call and do
''' not depend on Initialize.
''' </summary>
Public Class clsFileEncryptorDecryptor
    Private m_clsMXLogging As MXLOGGING.clsLogging

    Public Enum CryptoAction
        ActionEncrypt = 1
        ActionDecrypt = 2
    End Enum

    ''' <summary>
    ''' Key material for both derivations: SHA-512 for the file key and IV, MD5 for the string key.
    ''' </summary>
    Const PASSWORD As String = "YOUR_ENCRYPTION_PASSWORD"

    ''' <summary>
    ''' Filled by CreateKey with 32 bytes and by CreateIV with 16 bytes; both stay Nothing until
    ''' Initialize runs, and the file methods then fail inside their Try and return their failure
    ''' values.
    ''' </summary>
    Private m_bytKey() As Byte
    Private m_bytIV() As Byte

    Public Sub New(ByRef r_clsMXLogging As MXLOGGING.clsLogging)
        m_clsMXLogging = r_clsMXLogging
    End Sub

    ''' <summary>
    ''' Stops at the first failure, so a False return can leave the key set while the IV is still
    ''' unset.
    ''' </summary>
    Public Function Initialize() As Boolean
        If CreateKey(PASSWORD) = False Then
            Return False
        End If
        If CreateIV(PASSWORD) = False Then
            Return False
        End If
        Return True
    End Function

    Private Function CreateKey(ByVal strPassword As String) As Boolean
        Dim chrData() As Char
        Dim bytDataToHash() As Byte
        Dim bytResult() As Byte
        Dim bytKey() As Byte
        Dim SHA512Hash As SHA512Managed

        Try
            m_clsMXLogging.UpdateActivityLog(921164, "Enter", 3, 4)

            chrData = strPassword.ToCharArray

            ' ReDim takes an upper bound, so the array gets exactly one byte per character.
            ReDim bytDataToHash(chrData.GetUpperBound(0))

            For i = 0 To chrData.GetUpperBound(0)
                ' Asc returns the ANSI code; a character whose code does not fit in a byte makes
                ' CByte throw, and the Catch turns that into a False return.
                bytDataToHash(i) = CByte(Asc(chrData(i)))
            Next

            SHA512Hash = New SHA512Managed()

            bytResult = SHA512Hash.ComputeHash(bytDataToHash)

            ' SHA-512 yields 64 bytes; the first 32 become the 256-bit key, while CreateIV hashes
            ' the same input and takes bytes 32 to 47, so key and IV never share bytes.
            ReDim bytKey(31)

            For i = 0 To 31
                bytKey(i) = bytResult(i)
            Next

            m_bytKey = bytKey

            m_clsMXLogging.UpdateActivityLog(921165, "Exit", 3, 4)

            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(921166, "Error occurred while creating encryption/decryption key. " & ex.Message.ToString, 1, ex, 4)
            m_clsMXLogging.UpdateActivityLog(921167, "Exit", 3, 4)
            Return False
        End Try
    End Function

    Private Function CreateIV(ByVal strPassword As String) As Boolean
        Dim chrData() As Char
        Dim bytDataToHash() As Byte
        Dim bytResult() As Byte
        Dim bytIV() As Byte
        Dim SHA512Hash As SHA512Managed

        Try
            m_clsMXLogging.UpdateActivityLog(921168, "Enter", 3, 4)

            chrData = strPassword.ToCharArray

            ReDim bytDataToHash(chrData.GetUpperBound(0))

            For i = 0 To chrData.GetUpperBound(0)
                bytDataToHash(i) = CByte(Asc(chrData(i)))
            Next

            SHA512Hash = New SHA512Managed()

            bytResult = SHA512Hash.ComputeHash(bytDataToHash)

            ReDim bytIV(15)

            ' i - 32 maps hash bytes 32..47 onto IV positions 0..15.
            For i = 32 To 47
                bytIV(i - 32) = bytResult(i)
            Next

            m_bytIV = bytIV

            m_clsMXLogging.UpdateActivityLog(921169, "Exit", 3, 4)

            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(921170, "Error occurred while creating encryption/decryption initialization vector. " & ex.Message.ToString, 1, ex, 4)
            m_clsMXLogging.UpdateActivityLog(921171, "Exit", 3, 4)
            Return False
        End Try
    End Function

    Public Function EncryptOrDecryptFile(ByVal v_strInputFile As String, ByVal cpaDirection As CryptoAction) As Boolean
        Dim frmInput As FileStream = Nothing
        Dim frmOutput As FileStream = Nothing
        Try
            m_clsMXLogging.UpdateActivityLog(921172, "Enter", 3, 4)

            Dim strOutputFile As String
            Dim strExtension As String

            strExtension = ""

            strOutputFile = ""

            strExtension = IO.Path.GetExtension(v_strInputFile)

            ' Example: report.wav encrypts to report.wav.encrypted, and decrypting that strips the
            ' 10-character suffix back to report.wav; without the suffix the output path equals
            ' the input path.
            If cpaDirection = CryptoAction.ActionEncrypt Then
                strOutputFile = v_strInputFile & ".encrypted"
            Else
                strOutputFile = v_strInputFile
                If v_strInputFile.EndsWith(".encrypted") Then
                    strOutputFile = v_strInputFile.Substring(0, v_strInputFile.Length - ".encrypted".Length)
                End If
            End If

            frmInput = New FileStream(v_strInputFile, FileMode.Open, FileAccess.Read)

            ' OpenOrCreate keeps any existing content, so SetLength(0) truncates it; otherwise a
            ' shorter result would leave old trailing bytes in the file.
            frmOutput = New FileStream(strOutputFile, FileMode.OpenOrCreate, FileAccess.Write)
            frmOutput.SetLength(0)

            Dim bytBuffer(4096) As Byte

            Dim lngBytesProcessed As Long = 0
            Dim lngFileLength As Long = frmInput.Length
            Dim intBytesInCurrentBlock As Integer

            ' The default 128-bit block size matches the 16-byte IV, and the default CBC mode with
            ' PKCS7 padding applies to both directions.
            Dim objCSP As RijndaelManaged = New RijndaelManaged()

            Dim csCryptoStream As CryptoStream = Nothing

            Select Case cpaDirection
                Case CryptoAction.ActionEncrypt
                    csCryptoStream = New CryptoStream(frmOutput, objCSP.CreateEncryptor(m_bytKey, m_bytIV), CryptoStreamMode.Write)

                Case CryptoAction.ActionDecrypt
                    csCryptoStream = New CryptoStream(frmOutput, objCSP.CreateDecryptor(m_bytKey, m_bytIV), CryptoStreamMode.Write)

            End Select

            ' Each pass pushes up to 4096 bytes through the transform; the loop ends once the
            ' running total reaches the length read when the input was opened.
            While lngBytesProcessed < lngFileLength
                intBytesInCurrentBlock = frmInput.Read(bytBuffer, 0, 4096)
                csCryptoStream.Write(bytBuffer, 0, intBytesInCurrentBlock)
                lngBytesProcessed = lngBytesProcessed + CLng(intBytesInCurrentBlock)
            End While

            ' When encrypting this writes the padded last block; when decrypting it checks and
            ' removes the padding, so a wrong key or damaged file throws here, before the input is
            ' deleted.
            csCryptoStream.FlushFinalBlock()

            ' Closing the CryptoStream also closes frmOutput, which it wraps.
            csCryptoStream.Close()

            frmInput.Close()
            frmOutput.Close()

            ' The input is deleted only after the transform finished and both streams are closed,
            ' so on success the source is replaced by its counterpart.
            Dim FInfo As FileInfo = New FileInfo(v_strInputFile)
            FInfo.Delete()

            m_clsMXLogging.UpdateActivityLog(921173, "Exit", 3, 4)

            Return True
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(921174, "Error occurred while encrypting/decryption file:=" & v_strInputFile & " " & ex.Message.ToString, 1, ex, 4)
            m_clsMXLogging.UpdateActivityLog(921175, "Exit", 3, 4)
            Return False
        Finally
            ' Releases the streams when an exception skipped the closes above.
            If frmInput IsNot Nothing Then frmInput.Close()
            If frmOutput IsNot Nothing Then frmOutput.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same decryption as EncryptOrDecryptFile but into memory; on failure it returns a one-element
    ''' array holding 0 rather than Nothing.
    ''' </summary>
    Public Function DecryptToByteArray(ByVal v_strInputFile As String, ByVal v_blnDeleteFile As Boolean) As Byte()
        Dim frmInput As FileStream = Nothing
        Try
            m_clsMXLogging.UpdateActivityLog(921176, "Enter", 3, 4)

            Dim bytBuffer(4096) As Byte
            Dim intBytesInCurrentBlock As Integer
            Dim lngBytesProcessed As Long = 0
            Dim lngFileLength As Long = 0

            Dim objMemoryStream As MemoryStream = New MemoryStream()
            frmInput = New FileStream(v_strInputFile, FileMode.Open, FileAccess.Read)

            lngFileLength = frmInput.Length

            Dim objCSP As RijndaelManaged = New RijndaelManaged()

            Dim csCryptoStream As CryptoStream = New CryptoStream(objMemoryStream, objCSP.CreateDecryptor(m_bytKey, m_bytIV), CryptoStreamMode.Write)

            While lngBytesProcessed < lngFileLength
                intBytesInCurrentBlock = frmInput.Read(bytBuffer, 0, 4096)
                csCryptoStream.Write(bytBuffer, 0, intBytesInCurrentBlock)
                lngBytesProcessed = lngBytesProcessed + CLng(intBytesInCurrentBlock)
            End While

            csCryptoStream.FlushFinalBlock()

            frmInput.Close()

            ' Deletion happens only after FlushFinalBlock succeeded, so a failed decryption keeps
            ' the file.
            If v_blnDeleteFile = True Then
                Dim FInfo As FileInfo = New FileInfo(v_strInputFile)
                FInfo.Delete()
            End If

            objMemoryStream.Seek(0, SeekOrigin.Begin)

            Dim bytValueToReturn() As Byte
            ' ToArray copies the whole buffer regardless of the stream position.
            bytValueToReturn = objMemoryStream.ToArray()

            csCryptoStream.Close()
            objMemoryStream.Close()

            m_clsMXLogging.UpdateActivityLog(921177, "Exit", 3, 4)

            Return bytValueToReturn
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(921178, "Error occurred while encrypting/decryption file to byte array:=" & v_strInputFile & " " & ex.Message.ToString, 1, ex, 4)
            m_clsMXLogging.UpdateActivityLog(921179, "Exit", 3, 4)
            Return New Byte() {0}
        Finally
            If frmInput IsNot Nothing Then frmInput.Close()
        End Try
    End Function

    ''' <summary>
    ''' ECB mode means no IV is used; the result is Base64 of the encrypted UTF-8 bytes, and ""
    ''' signals failure.
    ''' </summary>
    Public Function EncryptString(ByVal strInput As String) As String
        Dim objRijndael As RijndaelManaged
        Dim objMD5 As MD5CryptoServiceProvider
        Dim arrbKey() As Byte
        Dim arrbHash() As Byte
        Dim objICrypto As ICryptoTransform
        Dim arrbInp() As Byte
        Dim arrbOutp() As Byte
        Dim strOutput As String

        Const strKEY_MATERIAL As String = PASSWORD

        m_clsMXLogging.UpdateActivityLog(921184, "Enter", 3, 4)

        objRijndael = New RijndaelManaged
        objMD5 = New MD5CryptoServiceProvider
        strOutput = ""

        Try
            ReDim arrbKey(31)

            arrbHash = objMD5.ComputeHash(System.Text.Encoding.ASCII.GetBytes(strKEY_MATERIAL))

            ' The 16-byte MD5 hash fills positions 0..15, then the second copy starts at 15, so
            ' position 15 holds hash byte 0, positions 16..30 hold hash bytes 1..15, and position
            ' 31 stays 0 from the ReDim.
            Array.Copy(arrbHash, 0, arrbKey, 0, 16)
            Array.Copy(arrbHash, 0, arrbKey, 15, 16)
            objRijndael.Key = arrbKey
            objRijndael.Mode = Security.Cryptography.CipherMode.ECB

            objICrypto = objRijndael.CreateEncryptor()

            arrbInp = System.Text.Encoding.UTF8.GetBytes(strInput)

            ' The whole input is transformed at once and PKCS7-padded to a multiple of 16; e.g. 5
            ' input bytes give 16 output bytes and 24 Base64 characters, while 16 input bytes give
            ' 32.
            arrbOutp = objICrypto.TransformFinalBlock(arrbInp, 0, arrbInp.Length)

            strOutput = System.Convert.ToBase64String(arrbOutp)

            m_clsMXLogging.UpdateActivityLog(921185, "Exit", 3, 4)

            Return strOutput
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(921186, "Error occurred while encrypting string" & ex.Message.ToString, 1, ex, 4)
            m_clsMXLogging.UpdateActivityLog(921187, "Exit", 3, 4)
            Return ""
        Finally
            objRijndael = Nothing
            objMD5 = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the key exactly as EncryptString does, which is required for it to reverse that
    ''' method's output.
    ''' </summary>
    Public Function DecryptString(ByVal strInput As String) As String
        Dim objRijndael As RijndaelManaged
        Dim objMD5 As MD5CryptoServiceProvider
        Dim arrbKey() As Byte
        Dim arrbHash() As Byte
        Dim objICrypto As ICryptoTransform
        Dim arrbInp() As Byte
        Dim arrbOutp() As Byte
        Dim strOutput As String

        Const strKEY_MATERIAL As String = PASSWORD

        m_clsMXLogging.UpdateActivityLog(921188, "Enter", 3, 4)

        objRijndael = New RijndaelManaged
        objMD5 = New MD5CryptoServiceProvider
        strOutput = ""

        Try
            ReDim arrbKey(31)

            arrbHash = objMD5.ComputeHash(System.Text.Encoding.ASCII.GetBytes(strKEY_MATERIAL))

            Array.Copy(arrbHash, 0, arrbKey, 0, 16)
            Array.Copy(arrbHash, 0, arrbKey, 15, 16)
            objRijndael.Key = arrbKey
            objRijndael.Mode = Security.Cryptography.CipherMode.ECB

            objICrypto = objRijndael.CreateDecryptor()

            ' Input that is not valid Base64, whose decoded length is not a multiple of 16, or
            ' whose padding is wrong throws, and the Catch returns "".
            arrbInp = System.Convert.FromBase64String(strInput)

            arrbOutp = objICrypto.TransformFinalBlock(arrbInp, 0, arrbInp.Length)

            strOutput = System.Text.Encoding.UTF8.GetString(arrbOutp)

            m_clsMXLogging.UpdateActivityLog(921189, "Exit", 3, 4)

            Return strOutput
        Catch ex As Exception
            m_clsMXLogging.UpdateActivityLog(921190, "Error occurred while decrypting string" & ex.Message.ToString, 1, ex, 4)
            m_clsMXLogging.UpdateActivityLog(921191, "Exit", 3, 4)
            Return ""
        Finally
            objRijndael = Nothing
            objMD5 = Nothing
        End Try
    End Function
End Class
