Imports Resources

Public Class StringCipherTests

    Private Const Password As String = "0A3E4B430488DE8D38"
    ''' <summary>
    ''' Multi-line text, so the round trip must keep the CR LF pairs and every character byte for
    ''' byte through UTF-8.
    ''' </summary>
    Private Const InfoText As String = "ModifyTime_11/2/2026 10:15:00 AM" & vbCrLf & "ObjectName_Pump 1" & vbCrLf

    <Fact>
    Public Sub TextComesBackThroughBothDecryptCalls()
        Dim encrypted As String = New StringCipher(Password).EncryptStringToString(InfoText)
        Assert.Equal(InfoText, New StringCipher(Password).Decrypt(encrypted))
        ' The trailing CR LF still decrypts because Convert.FromBase64String skips whitespace.
        Assert.Equal(InfoText, New StringCipher(Password).DecryptStringFromString(encrypted & vbCrLf))
    End Sub

    <Fact>
    Public Sub WrongPasswordThrows()
        Dim encrypted As String = New StringCipher(Password).EncryptStringToString(InfoText)
        ' A different password derives different keys, so the MAC check throws.
        Assert.Throws(Of CryptographicException)(Function() New StringCipher("0A1B2C3D4E60090909").Decrypt(encrypted))
    End Sub

    <Fact>
    Public Sub EmptyTextThrows()
        Assert.Throws(Of CryptographicException)(Function() New StringCipher(Password).Decrypt(""))
    End Sub

    <Fact>
    Public Sub AlteredTextThrows()
        Dim data As Byte() = Convert.FromBase64String(New StringCipher(Password).EncryptStringToString(InfoText))
        ' The 53-byte text encrypts to 64 cipher bytes starting at offset 32, so byte 40 lies
        ' inside the ciphertext; flipping one bit there breaks the MAC.
        data(40) = data(40) Xor CByte(1)
        Assert.Throws(Of CryptographicException)(Function() New StringCipher(Password).DecryptStringFromString(Convert.ToBase64String(data)))
        ' FromBase64String skips the spaces, and the 16 letters left are valid Base64 decoding to
        ' 12 bytes, so the short-length check throws, not the format catch.
        Assert.Throws(Of CryptographicException)(Function() New StringCipher(Password).DecryptStringFromString("not encrypted text"))
    End Sub

End Class
