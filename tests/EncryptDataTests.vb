Public Class EncryptDataTests

    <Fact>
    Public Sub DecryptGivesTheTextBackOnlyWithTheRightPassword()
        Dim cipher As String = EncryptData.EncryptText("licence report", "first password")
        Assert.NotEqual("licence report", cipher)
        Assert.Equal("licence report", EncryptData.DecryptText(cipher, "first password"))
        Assert.NotEqual("licence report", EncryptData.DecryptText(cipher, "other password"))
    End Sub

End Class
