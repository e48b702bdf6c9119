' The ByRef arguments of one GetToken or DeleteToken call, passed as a host program passes them.
Public Class TokenCall
    ''' <summary>
    ''' The defaults give each call a complete argument set, so tests set only the fields their case
    ''' is about.
    ''' </summary>
    Public CardNumber As String = ""
    Public Track As String = ""
    Public Expiry As String = ""
    Public Name As String = "DOE/JOHN"
    Public Ticket As String = "T1"
    Public Invoice As String = "1"
    Public CardPresent As String = "Y"
    Public Clerk As String = "1"
    Public CVV2 As String = Space(4)
    Public Address As String = ""
    Public Response As String = ""
    Public ErrorCode As String = ""
    Public ShortResponse As String = ""
    Public LongResponse As String = ""
    Public UniqueID As String = ""

    ''' <summary>
    ''' Fields are passed ByRef, so whatever ElriRia writes back, such as UniqueID, ShortResponse or
    ''' an Expiry taken from the track, is read from this object after the call.
    ''' </summary>
    Public Function GetToken(processor As String, host As String, port As Integer, merchant As String, password As String, Optional test As Boolean = False, Optional accessToken As String = "") As Boolean
        Return New ElriRia().GetToken(processor, host, port, merchant, "", password, "", CardNumber, Track, Expiry, Name, Ticket, Invoice, CardPresent, Clerk, "", CVV2, Address, Response, ErrorCode, ShortResponse, LongResponse, UniqueID, "TERM1", "LOC1", "CHAIN1", test, 1, accessToken)
    End Function

    Public Function DeleteToken(processor As String, merchant As String, password As String) As Boolean
        ' Host is empty, port zero and the test flag False, and no access token is passed. A token
        ' to delete is carried in CardNumber, as SixCardTests does.
        Return New ElriRia().DeleteToken(processor, "", 0, merchant, "", password, "", CardNumber, Track, Expiry, Name, Ticket, Invoice, CardPresent, Clerk, "", CVV2, Address, Response, ErrorCode, ShortResponse, LongResponse, UniqueID, "TERM1", "LOC1", "CHAIN1", False, 1)
    End Function
End Class
