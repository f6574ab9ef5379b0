''' <summary>
''' Checks EncryptData in both directions. One test round-trips EncryptText and DecryptText under
''' one password, then tries a wrong one. The other builds a decryptor from the AES field after
''' setting its size, key and IV by hand, and feeds it a cipher made directly with the platform's
''' Aes.
''' </summary>
Public Class EncryptDataTests

    <Fact>
    Public Sub DecryptGivesTheTextBackOnlyWithTheRightPassword()
        Dim cipher As String = EncryptData.EncryptText("licence report", "first password")
        Assert.NotEqual("licence report", cipher)
        Assert.Equal("licence report", EncryptData.DecryptText(cipher, "first password"))
        ' Only inequality is asserted for the wrong password, so this test fixes nothing about
        ' what DecryptText returns in that case.
        Assert.NotEqual("licence report", EncryptData.DecryptText(cipher, "other password"))
    End Sub

    <Fact>
    Public Sub CreateDecryptorOpensATextCipheredUnderA256BitKey()
        Dim key As Byte() = Enumerable.Range(1, 32).Select(Function(n) CByte(n)).ToArray()
        Dim iv As Byte() = Enumerable.Range(40, 16).Select(Function(n) CByte(n)).ToArray()
        Dim cipher As Byte()
        Using aes As Security.Cryptography.Aes = Security.Cryptography.Aes.Create()
            ' 11 is the ASCII byte length of "scan report", and the cipher uses the platform Aes
            ' defaults for mode and padding.
            cipher = aes.CreateEncryptor(key, iv).TransformFinalBlock(Text.Encoding.ASCII.GetBytes("scan report"), 0, 11)
        End Using
        Using data As New EncryptData()
            ' Size is set to 256 before the key, which matches the 32-byte key built above.
            data.AES.Size = 256
            data.AES.key = key
            data.AES.iv = iv
            Dim decryptor As Security.Cryptography.ICryptoTransform = data.AES.CreateDecryptor()
            Assert.Equal("scan report", Text.Encoding.ASCII.GetString(decryptor.TransformFinalBlock(cipher, 0, cipher.Length)))
        End Using
    End Sub

End Class
