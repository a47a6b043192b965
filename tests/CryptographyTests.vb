Imports Xunit

Public Class CryptographyTests

    <Fact>
    Public Sub EncryptStringRoundTripsWithTheDefaultKey()
        Dim crypto As New Cryptography()
        ' The umlaut and ß check that the round trip keeps characters outside ASCII.
        Dim encrypted As String = crypto.EncryptString("Grüße, GalveVik")
        Assert.NotEqual("Grüße, GalveVik", encrypted)
        Assert.Equal("Grüße, GalveVik", crypto.DecryptString(encrypted))
    End Sub

    <Fact>
    Public Sub EncryptStringRoundTripsWithAGivenKeyThatOnlyItOpens()
        Dim crypto As New Cryptography()
        Dim encrypted As String = crypto.EncryptString("account 42", "K3y-8chr")
        ' A given key must give a different ciphertext from the default key. Decrypting with the
        ' default key must not recover the text.
        Assert.NotEqual(crypto.EncryptString("account 42"), encrypted)
        Assert.Equal("account 42", crypto.DecryptString(encrypted, "K3y-8chr"))
        Assert.NotEqual("account 42", crypto.DecryptString(encrypted))
    End Sub

    <Fact>
    Public Sub DecryptStringReturnsAValueThatWasNeverEncryptedUnchanged()
        ' Input that is not valid ciphertext must come back unchanged instead of throwing.
        Assert.Equal("plain text, not base64", New Cryptography().DecryptString("plain text, not base64"))
    End Sub

    <Fact>
    Public Sub UrlEncodeAndUrlDecodeRoundTrip()
        Dim crypto As New Cryptography()
        ' A space becomes "+", and reserved characters and the UTF-8 bytes of "é" become lowercase
        ' %xx escapes.
        Assert.Equal("a+b%26c%3dd%2f%c3%a9", crypto.UrlEncode("a b&c=d/é"))
        Assert.Equal("a b&c=d/é", crypto.UrlDecode("a+b%26c%3dd%2f%c3%a9"))
    End Sub

End Class
