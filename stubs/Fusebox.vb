' Stand-in for the Elavon Fusebox server that ElriRia's GetToken ("Elavon/...") posts to through HttpPost:
' HTTPS on 127.0.0.1 (certificate CN=localhost, O=Elavon, signed by the CA that make-certs.sh trusts),
' an HTTP/1.0 POST of XMLDOC=<ProtoBase_Transaction_Batch>, answered with a list of API_Field.
Public Class Fusebox
    Private AuthCodes As Integer
    Public Tls As Listener

    Public Sub Start(port As Integer)
        Tls = New Listener(port, "elavon", AddressOf Serve)
    End Sub

    Private Shared Function CardType(number As String) As String
        If number.StartsWith("4") Then Return "VISA"
        If number.StartsWith("34") Or number.StartsWith("37") Then Return "AMEX"
        If number.StartsWith("5") Or number.StartsWith("2") Then Return "MASTERCARD"
        If number.StartsWith("6") Then Return "DISCOVER"
        Return "OTHER"
    End Function

    Private Sub Serve(stream As Stream)
        Dim head As String = Listener.ReadTo(stream, vbCrLf & vbCrLf)
        If head Is Nothing Then Return
        Dim length As Integer = CInt(Regex.Match(head, "Content-Length:\s*(\d+)", RegexOptions.IgnoreCase).Groups(1).Value)
        Dim body(length - 1) As Byte
        Dim read As Integer = 0
        Do While read < length
            read += stream.Read(body, read, length - read)
        Loop
        Dim posted As String = Encoding.ASCII.GetString(body)
        Dim fields As New Dictionary(Of String, String)
        For Each f As XElement In XElement.Parse(posted.Substring(posted.IndexOf("XMLDOC=") + 7)).Descendants("API_Field")
            fields(f.Element("Field_Number").Value) = f.Element("Field_Value").Value
        Next
        Dim number As String = CardNumber(If(fields.ContainsKey("0003"), fields("0003"), ""))
        Dim answer As New List(Of String())
        If Not Luhn(number) Then
            answer.Add({"1003", "0014"})
            answer.Add({"1004", If(number = "", "NO CARD NUMBER", "INVALID CARD NUMBER")})
        Else
            answer.Add({"1003", "0000"})
            answer.Add({"1004", "APPROVAL"})
            answer.Add({"0006", CardType(number)})
            answer.Add({"0003", MakeToken("Elavon", number)})
            answer.Add({"7007", Interlocked.Increment(AuthCodes).ToString("000000")})
        End If
        Dim reply As String = New XElement("ProtoBase_Transaction_Batch", New XElement("Transaction",
            answer.Select(Function(a) New XElement("API_Field", New XElement("Field_Number", a(0)), New XElement("Field_Value", a(1)))))).ToString()
        Listener.Send(stream, "HTTP/1.0 200 OK" & vbCrLf & "Content-Type: text/xml" & vbCrLf & "Content-Length: " & reply.Length & vbCrLf & vbCrLf & reply)
    End Sub
End Class
