' Example host program: creates ElriRia as a COM host does, exchanges an auth token for an access token, then
' tokenizes the card track given on the command line through the Shift4 gateway ("Shift4P2PE/..."), and prints
' what comes back. Usage: Example.exe HOST PORT TRACK
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.WriteLine("Usage: Example.exe HOST PORT TRACK")
            Return 2
        End If
        Dim host As String = args(0)
        Dim port As Integer = CInt(args(1))
        Dim card As Object = CreateObject("ElriRia.ElriRia")

        Dim response, errorCode, shortResponse, longResponse, accessToken As String
        Dim ok As Boolean = card.GetAccessToken("Shift4P2PE/Shift4", host, port, "EXAMPLE-CLIENT-GUID", "EXAMPLE-AUTH-TOKEN", "1", "1", response, errorCode, shortResponse, longResponse, accessToken)
        Console.WriteLine("GetAccessToken: " & ok)
        Console.WriteLine("  access token: " & accessToken)
        Console.WriteLine("  response: " & shortResponse & " " & errorCode)

        Dim track As String = args(2)
        Dim cardNumber, expiry, uniqueID As String
        response = "" : errorCode = "" : shortResponse = "" : longResponse = ""
        ok = card.GetToken("Shift4P2PE/Shift4", host, port, "", "", "", "", cardNumber, track, expiry, "", "1", "1", "Y", "1", "", "", "", response, errorCode, shortResponse, longResponse, uniqueID, "", "", "", False, 1, accessToken)
        Console.WriteLine("GetToken: " & ok)
        Console.WriteLine("  token: " & uniqueID)
        Console.WriteLine("  expiry (MMYY): " & expiry)
        Console.WriteLine("  short response: " & shortResponse)
        Console.WriteLine("  long response: " & longResponse)
        Console.WriteLine("  error code: " & errorCode)
        Return If(ok, 0, 1)
    End Function
End Module
