Namespace Global.Resources

    ''' <summary>
    ''' Password-based encryption of text. A key is derived from the password and a random salt,
    ''' the text is encrypted with AES and an authentication code covers the result, so a wrong
    ''' password or altered text ends in a CryptographicException. The result is Base64 text.
    ''' </summary>
    Public Class StringCipher

        ''' <summary>
        ''' Salt length in bytes; the salt fills the first 16 bytes of the decoded data, where
        ''' decryption reads it back to derive the same keys.
        ''' </summary>
        Private Const SaltSize As Integer = 16
        ''' <summary>
        ''' AES block size, which is also the IV length; the minimum length check counts two blocks:
        ''' the IV and at least one padded cipher block.
        ''' </summary>
        Private Const BlockSize As Integer = 16
        ''' <summary>
        ''' Length of an HMAC-SHA256 code; the code fills the last 32 bytes of the decoded data.
        ''' </summary>
        Private Const MacSize As Integer = 32
        ''' <summary>
        ''' PBKDF2 iteration count; text encrypted under one count fails the MAC check when
        ''' decrypted under another, because the keys differ.
        ''' </summary>
        Private Const Iterations As Integer = 10000

        ''' <summary>
        ''' Kept for the life of the object, because DeriveKeys needs it on every call with that
        ''' call's salt.
        ''' </summary>
        Private ReadOnly password As String

        Public Sub New(password As String)
            Me.password = password
        End Sub

        ''' <summary>
        ''' Layout before Base64 is salt (16) | IV (16) | AES ciphertext | HMAC (32); with the
        ''' default PKCS7 padding, 32 bytes of UTF-8 text become 48 cipher bytes, so the total is
        ''' 112 bytes and 152 Base64 characters.
        ''' </summary>
        Public Function EncryptStringToString(plainText As String) As String
            Dim salt(SaltSize - 1) As Byte
            Using random As RandomNumberGenerator = RandomNumberGenerator.Create()
                random.GetBytes(salt)
            End Using
            Dim cipherKey As Byte() = Nothing
            Dim macKey As Byte() = Nothing
            ' A fresh salt on each call gives fresh keys, so the same text and password encrypt to
            ' different output each time.
            DeriveKeys(salt, cipherKey, macKey)
            Using aes As Aes = Aes.Create()
                aes.Key = cipherKey
                aes.GenerateIV()
                Dim plain As Byte() = Encoding.UTF8.GetBytes(plainText)
                Dim cipher As Byte() = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)
                ' Salt and IV go into the MAC input along with the ciphertext, so changing any of
                ' the three makes decryption fail.
                Dim body As Byte() = salt.Concat(aes.IV).Concat(cipher).ToArray()
                Using hmac As New HMACSHA256(macKey)
                    Return Convert.ToBase64String(body.Concat(hmac.ComputeHash(body)).ToArray())
                End Using
            End Using
        End Function

        Public Function DecryptStringFromString(cipherText As String) As String
            Dim data As Byte()
            Try
                data = Convert.FromBase64String(cipherText)
            Catch ex As FormatException
                Throw New CryptographicException("The text is not encrypted text.", ex)
            End Try
            ' The smallest valid input is 16 + 32 + 32 = 80 bytes; an empty string decodes to zero
            ' bytes and stops here.
            If data.Length < SaltSize + BlockSize * 2 + MacSize Then
                Throw New CryptographicException("The encrypted text is too short.")
            End If
            ' Body is everything except the trailing MAC, the same bytes the MAC was computed
            ' over.
            Dim body As Byte() = data.Take(data.Length - MacSize).ToArray()
            Dim cipherKey As Byte() = Nothing
            Dim macKey As Byte() = Nothing
            DeriveKeys(body.Take(SaltSize).ToArray(), cipherKey, macKey)
            Dim mac As Byte()
            Using hmac As New HMACSHA256(macKey)
                mac = hmac.ComputeHash(body)
            End Using
            ' ORs the XOR of every byte pair into one value instead of stopping at the first
            ' mismatch; the result is nonzero if any of the 32 bytes differ.
            Dim difference As Integer = 0
            For i As Integer = 0 To MacSize - 1
                difference = difference Or (mac(i) Xor data(body.Length + i))
            Next
            ' The MAC is checked before any decryption, so a wrong password ends here rather than
            ' in a padding error from AES.
            If difference <> 0 Then
                Throw New CryptographicException("Wrong password or altered text.")
            End If
            Using aes As Aes = Aes.Create()
                aes.Key = cipherKey
                ' The IV sits at bytes 16 to 31, right after the salt.
                aes.IV = body.Skip(SaltSize).Take(BlockSize).ToArray()
                Dim cipher As Byte() = body.Skip(SaltSize + BlockSize).ToArray()
                Return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(cipher, 0, cipher.Length))
            End Using
        End Function

        ''' <summary>
        ''' Another name for DecryptStringFromString, with the same checks and exceptions.
        ''' </summary>
        Public Function Decrypt(cipherText As String) As String
            Return DecryptStringFromString(cipherText)
        End Function

        ''' <summary>
        ''' Both keys come from one PBKDF2 stream: the first GetBytes(32) gives the AES-256 key, and
        ''' the next call continues the stream to give a different 32-byte HMAC key.
        ''' </summary>
        Private Sub DeriveKeys(salt As Byte(), ByRef cipherKey As Byte(), ByRef macKey As Byte())
            Using derive As New Rfc2898DeriveBytes(password, salt, Iterations, HashAlgorithmName.SHA256)
                cipherKey = derive.GetBytes(32)
                macKey = derive.GetBytes(32)
            End Using
        End Sub

    End Class

End Namespace
