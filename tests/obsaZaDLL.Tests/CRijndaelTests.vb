Imports obsaZaDLL

Public Class CRijndaelTests

    <Fact>
    Public Sub StoredCredentialDecryptsBackAsTheLoadersReadIt()
        Dim CR As New CRijndael
        Dim PC As String = "0000000000000000"
        Dim stored As String = "Encrypt:" & CR.StringEncrypt(CR.StringEncrypt("usér@example.com", ""), PC)

        Assert.Equal("usér@example.com", CR.StringDecrypt(CR.StringDecrypt(stored.Split(":").GetValue(1), PC), ""))
    End Sub

    <Fact>
    Public Sub DefaultKeyIsAKeyOfItsOwnAndWrongKeyOrDamageGivesEmpty()
        Dim CR As New CRijndael
        Dim cipher As String = CR.StringEncrypt("secret", "")

        Assert.NotEqual("secret", cipher)
        Assert.Equal("secret", CR.StringDecrypt(cipher, ""))
        Assert.Equal("", CR.StringDecrypt(cipher, "another key"))
        Assert.Equal("", CR.StringDecrypt(CR.StringEncrypt("secret", "another key"), ""))
        Assert.Equal("", CR.StringDecrypt("not:base64", ""))
        Assert.Equal("", CR.StringDecrypt(cipher.Substring(0, cipher.Length - 8) & "AAAAAAA=", ""))
    End Sub

End Class
