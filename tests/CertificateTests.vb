Public Class CertificateTests
    ' Puts the stand-ins' CN=localhost, O=Elavon certificate into the CurrentUser My store.
    Shared Sub New()
        ' The PFX is read from a certs folder beside the test assembly, so it must be copied to
        ' the build output.
        Dim certificate As New X509Certificate2(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "certs", "elavon.pfx"), "")
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadWrite)
        store.Add(certificate)
        store.Close()
    End Sub

    <Fact>
    Public Sub FindCertificate_FindsByCommonName()
        Assert.Contains("CN=localhost", New ElriRia().FindCertificate(StoreLocation.CurrentUser, StoreName.My, "localhost").Subject)
        ' A common name that matches no certificate gives Nothing rather than an exception.
        Assert.Null(New ElriRia().FindCertificate(StoreLocation.CurrentUser, StoreName.My, "nobody"))
    End Sub

    <Fact>
    Public Sub FindCertificate_WithMerchantID_MatchesOrganization()
        Assert.Contains("O=Elavon", New ElriRia().FindCertificate(StoreLocation.CurrentUser, StoreName.My, "localhost", "Elavon").Subject)
        ' The CN still matches here, so Nothing shows that the fourth argument is also checked
        ' against the O= part of the subject.
        Assert.Null(New ElriRia().FindCertificate(StoreLocation.CurrentUser, StoreName.My, "localhost", "Other"))
    End Sub

    <Fact>
    Public Sub EmptyProcessor_AnswersNoProcessor()
        Dim c As New TokenCall()
        Assert.False(c.GetToken("", "127.0.0.1", 1, "", ""))
        Assert.Equal("No Processor", c.ShortResponse)
        ' Cleared between calls so each assertion sees what the call just set, not the previous
        ' call's value.
        c.ShortResponse = ""
        Assert.False(c.DeleteToken("", "", ""))
        Assert.Equal("No Processor", c.ShortResponse)

        Dim response, errorCode, shortResponse, longResponse, token, track1, track2, track3 As String
        Assert.False(New ElriRia().GetAccessToken("", "127.0.0.1", 1, "", "", "T1", "1", response, errorCode, shortResponse, longResponse, token))
        Assert.Equal("No Processor", shortResponse)
        shortResponse = ""
        Assert.False(New ElriRia().GetMetaToken("", "127.0.0.1", 1, "", "", "", "", "", "T1", "1", "Y", "1", response, errorCode, shortResponse, longResponse, token, "", "", "", 1))
        Assert.Equal("No Processor", shortResponse)
        shortResponse = ""
        Assert.False(New ElriRia().Cancel("", "127.0.0.1", 1, "", "", 1, response, errorCode, shortResponse, longResponse, token))
        Assert.Equal("No Processor", shortResponse)
        shortResponse = ""
        Assert.False(New ElriRia().CardRead("", "127.0.0.1", 1, "", "", 1, "TERM1", "1", "", "", response, shortResponse, track1, track2, track3, token))
        Assert.Equal("No Processor", shortResponse)
    End Sub
End Class
