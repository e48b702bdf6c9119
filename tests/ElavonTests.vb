Public Class ElavonTests
    Private Shared ReadOnly Server As New Fusebox()

    Shared Sub New()
        Server.Start(0)
    End Sub

    Private Shared Function Tokenize(c As TokenCall) As Boolean
        Return c.GetToken("Elavon/Fusebox", "https://localhost:" & Server.Tls.Port & "/", 0, "Elavon", "")
    End Function

    <Fact>
    Public Sub GetToken_Elavon_TokenizesCards()
        Dim visa As New TokenCall With {.Track = "M", .CardNumber = "4111111111111111", .Expiry = "1225"}
        Dim master As New TokenCall With {.Track = "5454545454545454=2512101"}
        Assert.True(Tokenize(visa), visa.ShortResponse)
        Assert.True(Tokenize(master))
        Assert.Equal("VISA", visa.ShortResponse)
        Assert.Equal("MASTERCARD", master.ShortResponse)
        Assert.NotEqual(visa.UniqueID, master.UniqueID)
        ' Same number and expiry without the "M" track marker must still map to the first call's
        ' token.
        Dim again As New TokenCall With {.CardNumber = "4111111111111111", .Expiry = "1225"}
        Assert.True(Tokenize(again))
        Assert.Equal(visa.UniqueID, again.UniqueID)
    End Sub

    <Fact>
    Public Sub GetToken_Elavon_RefusedCard()
        Dim c As New TokenCall With {.CardNumber = "4111111111111112"}
        Assert.False(Tokenize(c))
        Assert.Equal("Bad response", c.Response)
        Assert.Equal("", c.UniqueID)
    End Sub
End Class
