Imports Xunit

Public Class EncryptionTests
    <Fact>
    Public Sub QueryStringEncryptionRoundTripsWithUrlSafeText()
        Dim cipher As New EncryptDecryptQueryString
        Dim plain As String = "ReportId=42&Name=Ann Lee/+?"
        Dim encrypted As String = cipher.Encrypt(plain)
        Assert.NotEqual(plain, encrypted)
        Assert.DoesNotContain("/", encrypted)
        Assert.DoesNotContain("+", encrypted)
        Assert.DoesNotContain("=", encrypted)
        Assert.Equal(plain, New EncryptDecryptQueryString().Decrypt(encrypted))
        ' Text that is not a cipher gives the error's message, not an exception.
        Assert.NotEqual("", cipher.Decrypt("not a cipher"))
    End Sub

    <Fact>
    Public Sub Base64AndShiftCipherRoundTrip()
        Assert.Equal("R3LDvMOfZQ==", Base64.Base64Encode("Grüße"))
        Assert.Equal("Grüße", Base64.Base64Decode("R3LDvMOfZQ=="))
        Assert.Equal("123", Base64.Decrypt("z{|"))
        Assert.Equal("z{|", Base64.Encrypt("123"))
        Assert.Equal("secret", Base64.Decrypt(Base64.Encrypt("secret")))
    End Sub
End Class
