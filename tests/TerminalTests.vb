Public Class TerminalTests
    Private Shared ReadOnly Device As New Terminal()

    Shared Sub New()
        Device.Start(0)
    End Sub

    Private Shared Function CardRead(deviceID As Integer, terminalID As String, ByRef response As String, ByRef track1 As String, ByRef track2 As String) As Boolean
        Dim shortResponse, track3, token As String
        Return New ElriRia().CardRead("ElavonEMV/Elavon", "localhost", Device.Tls.Port, "", "", deviceID, terminalID, "CLERK1", "LOC1", "CHAIN1", response, shortResponse, track1, track2, track3, token)
    End Function

    <Fact>
    Public Sub CardRead_ReturnsTracksOfPresentedCard()
        Dim response, track1, track2 As String
        ' The card is queued before the read, so the read takes it at once; the text before the
        ' bar becomes track 1 and the text after it becomes track 2.
        Device.Present("%B4111111111111111^DOE/JOHN^2512101?|;4111111111111111=2512101?")
        Assert.True(CardRead(1, "TERM1", response, track1, track2))
        Assert.Equal("%B4111111111111111^DOE/JOHN^2512101?", track1)
        Assert.Equal(";4111111111111111=2512101?", track2)
    End Sub

    <Fact>
    Public Sub CardRead_WithoutTerminalID_GivesTerminalsReason()
        Dim response, track1, track2 As String
        Assert.False(CardRead(2, "", response, track1, track2))
        Assert.Equal("No terminal ID (0109)", response)
    End Sub

    <Fact>
    Public Sub Cancel_EndsPendingCardRead()
        Dim result As Boolean = True
        Dim response, track1, track2 As String
        Dim reading As New Thread(Sub() result = CardRead(3, "TERM1", response, track1, track2)) With {.IsBackground = True}
        reading.Start()
        ' A cancel wakes only reads that are already waiting, so the test waits up to 20 seconds
        ' for the read to be counted before it cancels.
        Assert.True(SpinWait.SpinUntil(Function() Device.Waiting > 0, 20000))
        Dim cancelResponse, errorCode, shortResponse, longResponse, token As String
        Assert.True(New ElriRia().Cancel("ElavonEMV/Elavon", "localhost", Device.Tls.Port, "", "", 3, cancelResponse, errorCode, shortResponse, longResponse, token))
        Assert.True(reading.Join(10000))
        Assert.False(result)
        Assert.Equal("Cancelled", response)
    End Sub
End Class
