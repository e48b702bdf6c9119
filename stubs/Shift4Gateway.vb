' Stand-in for the Shift4 payment gateway (UTG) that ElriRia's GetToken, GetAccessToken, GetMetaToken and
' AutoVoid talk to: one framed request (STX, data, ETX, LRC) and one framed reply a connection, over plain TCP
' ("Shift4P2PE", "Shift4EMV") and over TLS ("Shift4", certificate CN=BRAMEVEX-Shift4).
' Function codes: E0 token, CD meta token, CE access token, 08 void.
Public Class Shift4Gateway
    Private Const FS As Char = ChrW(28)
    Private ReadOnly AccessTokens As New HashSet(Of String)
    Private ReadOnly Invoices As New HashSet(Of String)   ' invoices of tokenized cards, each voidable once
    Public Plain, Tls As Listener

    Public Sub Start(plainPort As Integer, tlsPort As Integer)
        Plain = New Listener(plainPort, Nothing, Sub(s) Serve(s, False))
        Tls = New Listener(tlsPort, "shift4", Sub(s) Serve(s, True))
    End Sub

    Private Sub Serve(stream As Stream, secure As Boolean)
        Dim request As String = Listener.ReadTo(stream, ChrW(3))
        If request Is Nothing Then Return
        Dim lrc As Integer = stream.ReadByte()
        Dim data As String = request.Substring(request.IndexOf(ChrW(2)) + 1).TrimEnd(ChrW(3))
        Dim reply As String
        SyncLock Me
            reply = If(lrc = Check(data), Answer(data, secure), Refuse(data, "009006", "BAD LRC", "The LRC does not match the data."))
        End SyncLock
        Listener.Send(stream, ChrW(2) & reply & ChrW(3) & ChrW(Check(reply) Xor 3))
    End Sub

    Private Shared Function Check(data As String) As Integer
        Dim x As Integer = 0
        For Each c As Char In data
            x = x Xor AscW(c)
        Next
        Return x
    End Function

    ' The reply's 56-character header: "$01", function code, ticket, "N" (or "Y" on failure), error code, invoice.
    Private Shared Function Header(data As String, failed As Boolean, errorCode As String) As String
        Return "$01" & Mid(data, 3, 2) & Mid(data, 5, 11).PadRight(11) & If(failed, "Y", "N") & errorCode & New String("0"c, 23) & Mid(data, 47, 10).PadLeft(10, "0"c)
    End Function

    Private Shared Function Refuse(data As String, errorCode As String, shortText As String, longText As String) As String
        Return Header(data, True, errorCode) & FS & "999" & shortText.PadRight(16) & longText
    End Function

    ' The text of field code (FS code ...) up to the next FS; Nothing when the request has no such field.
    Private Shared Function Field(data As String, code As String) As String
        Dim i As Integer = data.IndexOf(FS & code)
        If i < 0 Then Return Nothing
        Return data.Substring(i + 4).Split(FS)(0)
    End Function

    Private Function Answer(data As String, secure As Boolean) As String
        Dim invoice As String = Mid(data, 47, 10)
        Dim code As String = Mid(data, 3, 2)
        Select Case code
            Case "CE"
                Dim auth As String = Field(data, "095")
                If auth Is Nothing OrElse auth.Length <= 51 OrElse auth.Substring(0, 51).Trim() = "" Then
                    Return Refuse(data, "009004", "NO AUTH TOKEN", "The auth token and the client GUID are both needed.")
                End If
                Dim token As String = Guid.NewGuid().ToString().ToUpper()
                AccessTokens.Add(token)
                Return Header(data, False, "000000") & FS & "094" & token
            Case "E0", "CD"
                Dim access As String = Field(data, "094")
                If access IsNot Nothing AndAlso Not AccessTokens.Contains(access) Then
                    Return Refuse(data, "009003", "BAD ACCESS TOKEN", "The access token is missing or was not issued here.")
                End If
                Dim card As String = Field(data, "076")
                If secure Then
                    card = data.Substring(56).Split(FS)(0)
                ElseIf card IsNot Nothing Then
                    card = Mid(card, 7)
                Else
                    Dim f001 As String = Field(data, "001")
                    Dim i As Integer = f001.IndexOf(New String("0"c, 28) & Space(11))
                    card = If(i < 0, "", f001.Substring(i + 39))
                End If
                Dim number As String = CardNumber(card)
                If number = "" Then Return Refuse(data, "009001", "NO CARD DATA", "The request holds no card number or track.")
                If Not Luhn(number) Then Return Refuse(data, "009002", "INVALID CARD", "The card number fails the check digit test.")
                Invoices.Add(invoice)
                If code = "CD" Then Return Header(data, False, "000000") & FS & "08616" & MakeToken("CD", number)
                Dim yymm As String = Expiry(card).PadRight(4, "0"c)
                Return Header(data, False, "000000") & FS & "001" & "U " & "  " & yymm.Substring(2) & yymm.Substring(0, 2) & FS & "039" & MakeToken("E0", number)
            Case "08"
                If Not Invoices.Remove(invoice) Then Return Refuse(data, "009005", "UNKNOWN INVOICE", "No transaction to void for invoice " & invoice & ".")
                Return Header(data, False, "000000") & FS & "999" & "VOIDED".PadRight(16) & "Invoice " & invoice & " is void."
            Case Else
                Return Refuse(data, "009007", "UNKNOWN FUNCTION", "Function code " & code & " is not known here.")
        End Select
    End Function
End Class
