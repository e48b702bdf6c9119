Public Class SettleTests
    Private Shared ReadOnly Server As New PcCharge()

    Shared Sub New()
        Server.Start(0)
    End Sub

    ''' <summary>
    ''' The sequence number comes back in shortResponse, and the result (RESULT) comes back in
    ''' response.
    ''' </summary>
    Private Shared Function Settle(merchant As String, ByRef response As String, ByRef shortResponse As String, Optional clerk As String = "CLERK1") As Boolean
        Dim errorCode, longResponse As String
        Return New ElriRia().Settle("PC Charge/FDC", "localhost", Server.Tls.Port, merchant, "", "", clerk, response, errorCode, shortResponse, longResponse)
    End Function

    <Fact>
    Public Sub Settle_GivesRisingSequenceNumbers()
        Dim response, first, second As String
        Assert.True(Settle("MERCHANT1", response, first))
        Assert.Equal("Processed", response)
        Assert.True(Settle("MERCHANT1", response, second))
        Assert.Equal(CInt(first) + 1, CInt(second))
    End Sub

    <Fact>
    Public Sub Settle_WhenUserInUse_FreesItWithX1AndX2_ThenSettles()
        Dim response, sequence As String
        Server.InUse.Add("CLERK2")
        Assert.True(Settle("MERCHANT2", response, sequence, "CLERK2"), response & sequence)
        Assert.Equal("Processed", response)
        Assert.Equal("1", sequence)
    End Sub

    <Fact>
    Public Sub Settle_WithoutMerchant_IsDeclined()
        Dim response, shortResponse As String
        Assert.False(Settle("", response, shortResponse))
        Assert.Equal("Declined", shortResponse)
        Assert.Contains("No merchant number", response)
    End Sub
End Class
