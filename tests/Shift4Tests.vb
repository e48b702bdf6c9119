Public Class Shift4Tests
    Private Shared ReadOnly Gateway As New Shift4Gateway()
    Private Const Visa As String = ";4111111111111111=2512101?"

    Shared Sub New()
        Gateway.Start(0, 0)
    End Sub

    Private Shared Function AccessToken() As String
        Dim response, errorCode, shortResponse, longResponse, token As String
        Assert.True(New ElriRia().GetAccessToken("Shift4P2PE/Shift4", "127.0.0.1", Gateway.Plain.Port, "CLIENT-GUID", "AUTH-TOKEN", "T1", "1", response, errorCode, shortResponse, longResponse, token))
        Return token
    End Function

    ' The void message that a host program hands to AutoVoid: function 08 and the invoice at characters 47 to 56.
    Private Shared Function Void(program As String, invoice As String, ByRef voidResponse As String) As Boolean
        Dim shortResponse, longResponse As String
        ' The prefix is 4+12+1+29 = 46 characters, so the invoice padded to 10 fills characters 47
        ' to 56; "3001" becomes "0000003001". "Shift4" voids go to the Tls port, and every other
        ' program name goes to Plain.
        Return New ElriRia().AutoVoid(program, "localhost", If(program = "Shift4", Gateway.Tls.Port, Gateway.Plain.Port), "$008" & "T1".PadRight(12) & "N" & New String("0"c, 29) & invoice.PadLeft(10, "0"c), shortResponse, longResponse, voidResponse)
    End Function

    <Fact>
    Public Sub GetAccessToken_ExchangesAuthToken()
        Assert.Equal(36, AccessToken().Length)
    End Sub

    <Fact>
    Public Sub GetToken_P2PE_TokenizesTrack()
        Dim c As New TokenCall With {.Track = Visa}
        ' Merchant and password stay empty, because the P2PE path is given the access token
        ' instead.
        Assert.True(c.GetToken("Shift4P2PE/Shift4", "127.0.0.1", Gateway.Plain.Port, "", "", accessToken:=AccessToken()))
        Assert.Equal(16, c.UniqueID.Length)
        Assert.EndsWith("1111", c.UniqueID)
        ' The track holds 2512 after "=", year first, and ElriRia writes it back month first as
        ' 1225.
        Assert.Equal("1225", c.Expiry)
    End Sub

    <Fact>
    Public Sub GetToken_Shift4_TokenizesCardNumberOverTls()
        Dim c As New TokenCall With {.Track = "M", .CardNumber = "5454545454545454", .Expiry = "1225"}
        Assert.True(c.GetToken("Shift4/Shift4", "localhost", Gateway.Tls.Port, "0000012345", "PASSWORD"), c.Response & c.ShortResponse)
        Assert.Equal(16, c.UniqueID.Length)
        Assert.EndsWith("5454", c.UniqueID)
    End Sub

    <Fact>
    Public Sub GetMetaToken_TokenizesTrack()
        Dim response, errorCode, shortResponse, longResponse, token As String
        Assert.True(New ElriRia().GetMetaToken("Shift4P2PE/Shift4", "127.0.0.1", Gateway.Plain.Port, "", "", "", Visa, "", "T1", "1", "Y", "1", response, errorCode, shortResponse, longResponse, token, "", "", "", 1, AccessToken()))
        Assert.Equal(16, token.Length)
        Assert.EndsWith("1111", token)
    End Sub

    <Fact>
    Public Sub AutoVoid_VoidsAnInvoiceOnce_OverTlsAndPlain()
        Dim secure As New TokenCall With {.Track = "M", .CardNumber = "5454545454545454", .Invoice = "3001"}
        Assert.True(secure.GetToken("Shift4/Shift4", "localhost", Gateway.Tls.Port, "0000012345", "PASSWORD"))
        Dim reply As String
        Assert.True(Void("Shift4", "3001", reply))
        ' Character 18 of the reply is the error flag: "N" here, or "Y" followed by a six-digit
        ' code at 19 to 24 when the void fails.
        Assert.Equal("N", Mid(reply, 18, 1))
        Dim plain As New TokenCall With {.Track = Visa, .Invoice = "3002"}
        Assert.True(plain.GetToken("Shift4P2PE/Shift4", "127.0.0.1", Gateway.Plain.Port, "", "", accessToken:=AccessToken()))
        Assert.True(Void("Shift4P2PE", "3002", reply))
        Assert.Equal("N", Mid(reply, 18, 1))
    End Sub

    <Fact>
    Public Sub Refusals_ComeBackWithTheGatewaysCodeAndTexts()
        Dim refused As New TokenCall With {.Track = ";4111111111111112=2512101?"}
        Assert.False(refused.GetToken("Shift4P2PE/Shift4", "127.0.0.1", Gateway.Plain.Port, "", "", accessToken:=AccessToken()))
        Assert.Equal("009002", refused.ErrorCode)
        ' The short text keeps its padding to 16 characters.
        Assert.Equal("INVALID CARD    ", refused.ShortResponse)
        Assert.Equal("The card number fails the check digit test.", refused.LongResponse)

        ' Both an empty access token and one the gateway never issued come back as 009003.
        For Each access As String In {"", "NOT-ISSUED"}
            Dim c As New TokenCall With {.Track = Visa}
            Assert.False(c.GetToken("Shift4P2PE/Shift4", "127.0.0.1", Gateway.Plain.Port, "", "", accessToken:=access))
            Assert.Equal("009003", c.ErrorCode)
        Next

        Dim reply As String
        ' No call tokenized invoice 9999, so the gateway has nothing to void.
        Assert.False(Void("Shift4P2PE", "9999", reply))
        Assert.Equal("Y", Mid(reply, 18, 1))
        Assert.Equal("009005", Mid(reply, 19, 6))
    End Sub
End Class
