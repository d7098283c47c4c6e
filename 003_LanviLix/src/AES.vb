Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encrypts and decrypts the passwords kept in Ixletec.INI and ID_ACCESS_USER with AES, keyed from
''' the serial number. The same password and serial number always give the same Base64 text, so a
''' stored cipher text can be compared with a freshly encrypted one. A text that is not such a
''' cipher text passes through decryption unchanged, and one that already is passes through
''' encryption unchanged.
''' </summary>
Public Class AES

    Public Function CheckAndEncryptPassword(ByVal vsPassword As String, ByVal vsSerialNumber As String) As String
        If String.IsNullOrEmpty(vsPassword) OrElse Decrypt(vsPassword, vsSerialNumber) IsNot Nothing Then
            Return vsPassword
        End If
        Using oAes As SymmetricAlgorithm = CreateAes(vsSerialNumber), oEncryptor As ICryptoTransform = oAes.CreateEncryptor()
            Dim bPlain() As Byte = Encoding.UTF8.GetBytes(vsPassword)
            Return Convert.ToBase64String(oEncryptor.TransformFinalBlock(bPlain, 0, bPlain.Length))
        End Using
    End Function

    Public Function CheckAndDecryptPassword(ByVal vsPassword As String, ByVal vsSerialNumber As String) As String
        Dim sPlain As String = Decrypt(vsPassword, vsSerialNumber)
        If sPlain Is Nothing Then
            Return vsPassword
        End If
        Return sPlain
    End Function

    ''' <summary>
    ''' Returns Nothing when the text is not a cipher text made with this serial number.
    ''' </summary>
    Private Function Decrypt(ByVal vsText As String, ByVal vsSerialNumber As String) As String
        Try
            If String.IsNullOrEmpty(vsText) Then Return Nothing
            Dim bCipher() As Byte = Convert.FromBase64String(vsText)
            If bCipher.Length = 0 OrElse bCipher.Length Mod 16 <> 0 Then Return Nothing
            Using oAes As SymmetricAlgorithm = CreateAes(vsSerialNumber), oDecryptor As ICryptoTransform = oAes.CreateDecryptor()
                Dim bPlain() As Byte = oDecryptor.TransformFinalBlock(bCipher, 0, bCipher.Length)
                Return New UTF8Encoding(False, True).GetString(bPlain)
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The key is the SHA-256 hash of the serial number and the IV the MD5 hash, which keeps
    ''' encryption deterministic.
    ''' </summary>
    Private Function CreateAes(ByVal vsSerialNumber As String) As SymmetricAlgorithm
        Dim bSerial() As Byte = Encoding.UTF8.GetBytes(If(vsSerialNumber, ""))
        Dim oAes As SymmetricAlgorithm = System.Security.Cryptography.Aes.Create()
        Using oSha As SHA256 = SHA256.Create(), oMd5 As MD5 = MD5.Create()
            oAes.Key = oSha.ComputeHash(bSerial)
            oAes.IV = oMd5.ComputeHash(bSerial)
        End Using
        oAes.Mode = CipherMode.CBC
        oAes.Padding = PaddingMode.PKCS7
        Return oAes
    End Function

End Class
