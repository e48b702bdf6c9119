' Stand-in for the SIX Card token web service behind ElriRia's web references (GetToken and DeleteToken,
' "Six Card/..."): SOAP over HTTP on 127.0.0.1 at the addresses that ElriRia's settings name,
' /web2pay/Token.asmx (live) and /web2payuat/Token.asmx (UAT), each with tokens of its own.
Public Class SixCard
    Private Shared ReadOnly Ns As XNamespace = "urn:web2pay:token"
    Private Shared ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private ReadOnly Tokens As New Dictionary(Of String, String)   ' service path & reference number -> token
    Private ReadOnly Http As New HttpListener()

    Public Sub Start(port As Integer)
        Http.Prefixes.Add("http://127.0.0.1:" & port & "/")
        Http.Start()
        Call New Thread(AddressOf ServeAll) With {.IsBackground = True}.Start()
    End Sub

    Private Sub ServeAll()
        Do
            Dim context As HttpListenerContext = Http.GetContext()
            Dim reply As Byte() = Encoding.UTF8.GetBytes(Answer(context.Request.Url.AbsolutePath, XElement.Load(context.Request.InputStream)).ToString())
            context.Response.ContentType = "text/xml; charset=utf-8"
            context.Response.OutputStream.Write(reply, 0, reply.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Answer(service As String, envelope As XElement) As XElement
        Dim request As XElement = envelope.Element(Soap + "Body").Elements().First()
        Dim name As String = request.Name.LocalName
        Dim arg = Function(argument As String) CStr(request.Element(Ns + argument))
        Dim code As Integer = 0
        Dim text As String
        Dim token As String = ""
        If arg("merchantId") = "" Or arg("password") = "" Then
            code = 1
            text = "Merchant ID and password are required."
        ElseIf name = "CreateTokenCardRead" Or name = "CreateToken" Then
            Dim card As String = If(name = "CreateToken", arg("cardNumber"), arg("trackData"))
            Dim expiry As String = If(name = "CreateToken", arg("expiryDate"), Cards.Expiry(card))
            Dim number As String = CardNumber(card)
            If Not Luhn(number) Then
                code = 2
                text = "Invalid card data."
            Else
                token = MakeToken("SIX" & expiry, number)
                SyncLock Tokens
                    Tokens(service & "/" & arg("referenceNumber")) = token
                End SyncLock
                text = "Token created."
            End If
        ElseIf name = "GetToken" Then
            SyncLock Tokens
                If Not Tokens.TryGetValue(service & "/" & arg("referenceNumber"), token) Then code = 3
            End SyncLock
            text = If(code = 0, "Token found.", "Unknown reference number.")
        ElseIf name = "ManageToken" Then
            SyncLock Tokens
                Dim keys As List(Of String) = Tokens.Where(Function(t) t.Key.StartsWith(service & "/") And t.Value = arg("tokenNo")).Select(Function(t) t.Key).ToList()
                keys.ForEach(Sub(k) Tokens.Remove(k))
                code = If(keys.Count = 0, 4, 0)
            End SyncLock
            token = If(code = 0, arg("tokenNo"), "")
            text = If(code = 0, "Token deleted.", "Unknown token.")
        Else
            code = 9
            text = "Unknown operation " & name & "."
        End If
        Return New XElement(Soap + "Envelope", New XElement(Soap + "Body", New XElement(Ns + (name & "Response"),
            New XElement(Ns + (name & "Result"), New XElement(Ns + "ReturnCode", code), New XElement(Ns + "ReturnText", text), New XElement(Ns + "TokenNo", token)))))
    End Function
End Class
