Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Symmetric encryption of settings, passwords and event files: Rijndael in CBC mode with a key
''' derived from the pass phrase, the text carried as Base64.
''' </summary>
Module Encrpytion

    ''' <summary>
    ''' The plain text is UTF-8 encoded and returned as Base64, so iDecrypt with the same six
    ''' parameters gives back the original string.
    ''' </summary>
    Public Function iEncrypt(ByVal plainText As String, ByVal passPhrase As String, ByVal saltValue As String, ByVal hashAlgorithm As String, ByVal passwordIterations As Integer, ByVal initVector As String, ByVal keySize As Integer) As String
        Using cipher As RijndaelManaged = NewCipher(passPhrase, saltValue, hashAlgorithm, passwordIterations, initVector, keySize), ms As New MemoryStream()
            ' Closing the CryptoStream at End Using writes the final padded block into ms, which
            ' is why ms.ToArray is read only after this block ends.
            Using cs As New CryptoStream(ms, cipher.CreateEncryptor(), CryptoStreamMode.Write)
                Dim data As Byte() = Encoding.UTF8.GetBytes(plainText)
                cs.Write(data, 0, data.Length)
            End Using
            Return Convert.ToBase64String(ms.ToArray())
        End Using
    End Function

    Public Function iDecrypt(ByVal cipherText As String, ByVal passPhrase As String, ByVal saltValue As String, ByVal hashAlgorithm As String, ByVal passwordIterations As Integer, ByVal initVector As String, ByVal keySize As Integer) As String
        Using cipher As RijndaelManaged = NewCipher(passPhrase, saltValue, hashAlgorithm, passwordIterations, initVector, keySize), ms As New MemoryStream()
            ' The final block is unpadded only when this CryptoStream closes, so ms is read after
            ' the inner Using ends.
            Using cs As New CryptoStream(ms, cipher.CreateDecryptor(), CryptoStreamMode.Write)
                ' Text that is not valid Base64 makes FromBase64String throw before anything is
                ' decrypted.
                Dim data As Byte() = Convert.FromBase64String(cipherText)
                cs.Write(data, 0, data.Length)
            End Using
            Return Encoding.UTF8.GetString(ms.ToArray())
        End Using
    End Function

    ' The short forms use the parameters of xKeyHide/xKeyShow, so both forms read each other's text.
    Public Function iEncrypt(ByVal plainText As String, ByVal passPhrase As String) As String
        ' keySize is given in bits; NewCipher turns 256 into a 32-byte key.
        Return iEncrypt(plainText, passPhrase, "", "SHA1", 2, "@1B2c3D4e5F6g7H8", 256)
    End Function

    Public Function iDecrypt(ByVal cipherText As String, ByVal passPhrase As String) As String
        Return iDecrypt(cipherText, passPhrase, "", "SHA1", 2, "@1B2c3D4e5F6g7H8", 256)
    End Function

    Private Function NewCipher(ByVal passPhrase As String, ByVal saltValue As String, ByVal hashAlgorithm As String, ByVal passwordIterations As Integer, ByVal initVector As String, ByVal keySize As Integer) As RijndaelManaged
        ' The same pass phrase, salt, hash name and iteration count derive the same key bytes,
        ' which lets iDecrypt rebuild the cipher that iEncrypt used.
        Dim password As New PasswordDeriveBytes(passPhrase, Encoding.ASCII.GetBytes(saltValue), hashAlgorithm, passwordIterations)
        Dim cipher As New RijndaelManaged()
        cipher.Mode = CipherMode.CBC
        ' Integer division turns bits into bytes: 256 \ 8 = 32, and the cipher accepts only 16, 24
        ' or 32 bytes.
        cipher.Key = password.GetBytes(keySize \ 8)
        ' One ASCII byte per character, so initVector must have 16 characters to match the
        ' cipher's default 128-bit block size.
        cipher.IV = Encoding.ASCII.GetBytes(initVector)
        Return cipher
    End Function

End Module
