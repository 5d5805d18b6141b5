Imports PriroLor.Security

Public Class CoreAesShaEncrypterTests
    Public Sub New()
        Gate.Open()
    End Sub

    <Fact>
    Public Sub TextAndBytesComeBackOnlyWithTheSameKey()
        Dim aes As New AesShaEncrypter("chiave segreta")
        Dim text = "Già pagato: 12,50 €"
        Dim enc = aes.Encrypt(text)
        Assert.NotEqual(text, enc)
        Assert.Equal(text, aes.Decrypt(enc))
        ' Encrypt returns Base64 text, yet Decrypt also takes the decoded bytes, and a fresh
        ' instance built with the same key reads them, so nothing beyond the key text is needed to
        ' decrypt.
        Assert.Equal(text, New AesShaEncrypter("chiave segreta").Decrypt(Convert.FromBase64String(enc)))
        ' A different key does not give back the original text.
        Assert.NotEqual(text, New AesShaEncrypter("altra chiave").Decrypt(enc))
        Dim bin = Enumerable.Range(0, 1000).Select(Function(i) CByte(i Mod 256)).ToArray()
        Dim encBin = aes.EncryptToBin(bin)
        ' 1000 bytes come out as 1008, the next multiple of 16 above 1000, so the binary form adds
        ' 8 bytes and no header of its own.
        Assert.Equal(1008, encBin.Length)
        Assert.Equal(bin, aes.DecryptToBin(encBin))
        ' Encrypt on bytes yields text that DecryptToBin accepts, so the text and binary forms can
        ' be used interchangeably.
        Assert.Equal(bin, aes.DecryptToBin(aes.Encrypt(bin)))
        Assert.NotEqual(bin, New AesShaEncrypter("altra chiave").DecryptToBin(encBin))
    End Sub

    <Fact>
    Public Sub BadInputGivesNothing()
        Dim aes As New AesShaEncrypter("k")
        Assert.Null(aes.Decrypt("not base64!"))
        ' Three bytes are not a valid ciphertext, and the failure comes back as Nothing instead of
        ' an exception.
        Assert.Null(aes.DecryptToBin(New Byte() {1, 2, 3}))
        Assert.Null(aes.Encrypt(CStr(Nothing)))
        ' Without a key, the parameterless instance can still hash but encrypts nothing.
        Assert.Null(New AesShaEncrypter().Encrypt("no key"))
    End Sub

    <Fact>
    Public Sub Sha1HelpersHashAsciiTextAndJoinedArrays()
        Dim aes As New AesShaEncrypter()
        Dim abc = System.Text.Encoding.ASCII.GetBytes("abc")
        Assert.Equal("A9-99-3E-36-47-06-81-6A-BA-3E-25-71-78-50-C2-6C-9C-D0-D8-9D", aes.GetSha1String("abc"))
        ' The string overload hashes the ASCII bytes of its text, so it gives the same digest as
        ' the byte overload.
        Assert.Equal(aes.GetSha1String("abc"), aes.GetSha1String(abc))
        Assert.Equal("qZk+NkcGgWq6PiVxeFDCbJzQ2J0=", aes.GetSha1Base64String("abc"))
        Assert.Equal("qZk+NkcGgWq6PiVxeFDCbJzQ2J0=", aes.GetSha1Base64String(abc))
        ' Several arrays are hashed as one joined sequence, so splitting the input does not change
        ' the digest.
        Assert.Equal("qZk+NkcGgWq6PiVxeFDCbJzQ2J0=", aes.GetSha1Base64String(New Byte() {97}, New Byte() {98, 99}))
        Assert.Equal(Convert.FromBase64String("qZk+NkcGgWq6PiVxeFDCbJzQ2J0="), aes.GetSha1Hash(abc))
        ' Null input gives an empty string or an empty array, not Nothing.
        Assert.Equal("", aes.GetSha1Base64String(CStr(Nothing)))
        Assert.Equal("", aes.GetSha1String(CType(Nothing, Byte())))
        Assert.Empty(aes.GetSha1Hash(Nothing))
    End Sub
End Class
