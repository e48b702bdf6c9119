Public Class SixCardTests
    Private Shared ReadOnly Service As New SixCard()

    ' On the port that ElriRia's settings name.
    Shared Sub New()
        Service.Start(17080)
    End Sub

    <Fact>
    Public Sub GetToken_SixCard_SwipedManualAndUat()
        Dim swiped As New TokenCall With {.Track = "4111111111111111=2512101", .CardPresent = ""}
        Assert.True(swiped.GetToken("Six Card/Six Card", "", 0, "MERCHANT1", "PASSWORD"), swiped.Response)
        Assert.EndsWith("1111", swiped.UniqueID)
        Dim manual As New TokenCall With {.Track = "M", .CardNumber = "5454545454545454", .Expiry = "1225", .CardPresent = ""}
        Assert.True(manual.GetToken("Six Card/Six Card", "", 0, "MERCHANT1", "PASSWORD"), manual.Response)
        Assert.EndsWith("5454", manual.UniqueID)
        Dim uat As New TokenCall With {.Track = "4111111111111111=2512101", .CardPresent = ""}
        ' test:=True sends the same track down ElriRia's UAT path and still expects a token ending
        ' in the card's last four digits.
        Assert.True(uat.GetToken("Six Card/Six Card", "", 0, "MERCHANT1", "PASSWORD", test:=True), uat.Response)
        Assert.EndsWith("1111", uat.UniqueID)
    End Sub

    <Fact>
    Public Sub DeleteToken_DeletesOnce()
        Dim created As New TokenCall With {.Track = "M", .CardNumber = "6011000990139424", .Expiry = "1226", .CardPresent = ""}
        Assert.True(created.GetToken("Six Card/Six Card", "", 0, "MERCHANT1", "PASSWORD"))
        ' The token to delete goes in CardNumber. The first delete removes it, so the second is
        ' refused with "Unknown token.".
        Dim delete As New TokenCall With {.CardNumber = created.UniqueID}
        Assert.True(delete.DeleteToken("Six Card/Six Card", "MERCHANT1", "PASSWORD"))
        Assert.False(delete.DeleteToken("Six Card/Six Card", "MERCHANT1", "PASSWORD"))
        Assert.Equal("Unknown token.", delete.ShortResponse)
    End Sub

    <Fact>
    Public Sub GetToken_SixCard_WithoutPassword_IsRefused()
        Dim c As New TokenCall With {.Track = "4111111111111111=2512101", .CardPresent = ""}
        Assert.False(c.GetToken("Six Card/Six Card", "", 0, "MERCHANT1", ""))
        Assert.Equal("Merchant ID and password are required.", c.Response)
    End Sub
End Class
