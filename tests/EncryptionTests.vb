Imports Xunit

Public Class EncryptionTests
    ''' <summary>
    ''' Builds a Web.config holding only the query-string key; HostedCalls.Create writes it at a new
    ''' application root.
    ''' </summary>
    Private Shared Function KeyConfig(ByVal key As String) As String
        Return "<configuration><appSettings><add key=""QueryStringEncryptionKey"" value=""" & key & """/></appSettings></configuration>"
    End Function

    <Fact>
    Public Sub QueryStringEncryptionRoundTripsWithUrlSafeTextUnderTheKeyOfWebConfig()
        Dim site As HostedCalls = HostedCalls.Create(KeyConfig("ChangeMe"))
        ' The plain text holds a space, &, =, /, + and ?, so the three asserts below show that the
        ' cipher can sit in a URL unescaped.
        Dim plain As String = "ReportId=42&Name=Ann Lee/+?"
        Dim encrypted As String = site.Encrypt(plain)
        Assert.NotEqual(plain, encrypted)
        Assert.DoesNotContain("/", encrypted)
        Assert.DoesNotContain("+", encrypted)
        Assert.DoesNotContain("=", encrypted)
        Assert.Equal(plain, site.Decrypt(encrypted))
        ' A second application with another key must give another cipher, which shows that the
        ' configured key is used.
        Assert.NotEqual(encrypted, HostedCalls.Create(KeyConfig("Other123")).Encrypt(plain))
        ' Text that is not a cipher fails instead of giving a value.
        Assert.ThrowsAny(Of Exception)(Function() site.Decrypt("not a cipher"))
    End Sub

    <Fact>
    Public Sub Base64AndShiftCipherRoundTrip()
        ' Fixed outputs pin the exact results; the non-ASCII letters make the first pair depend on
        ' the text encoding that is used.
        Assert.Equal("R3LDvMOfZQ==", Base64.Base64Encode("Grüße"))
        Assert.Equal("Grüße", Base64.Base64Decode("R3LDvMOfZQ=="))
        Assert.Equal("123", Base64.Decrypt("z{|"))
        Assert.Equal("z{|", Base64.Encrypt("123"))
        Assert.Equal("secret", Base64.Decrypt(Base64.Encrypt("secret")))
    End Sub
End Class
