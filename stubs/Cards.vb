' Card data checks shared by the stand-ins: the card number in a number or a track, its expiry,
' the Luhn check, and tokens made from the card (the same card gives the same token).
Public Module Cards
    ' The digits that open the card data: a plain number, track 1 (%B...^) or track 2 (;...=).
    Public Function CardNumber(cardData As String) As String
        Dim s As String = If(cardData, "").Trim().TrimStart(";"c, "%"c, "B"c)
        Dim n As Integer = 0
        Do While n < s.Length AndAlso Char.IsDigit(s(n))
            n += 1
        Loop
        Return s.Substring(0, n)
    End Function

    ' The expiry (YYMM) in a track: after "=" in track 2, after the second "^" in track 1; "" when none.
    Public Function Expiry(cardData As String) As String
        Dim parts As String() = If(cardData, "").Split("="c, "^"c)
        Dim s As String = parts(parts.Length - 1)
        If parts.Length = 1 OrElse s.Length < 4 Then Return ""
        Return s.Substring(0, 4)
    End Function

    Public Function Luhn(number As String) As Boolean
        If number.Length < 12 Then Return False
        Dim sum As Integer = 0
        For i As Integer = 0 To number.Length - 1
            Dim d As Integer = AscW(number(number.Length - 1 - i)) - 48
            If i Mod 2 = 1 Then d = If(d > 4, d * 2 - 9, d * 2)
            sum += d
        Next
        Return sum Mod 10 = 0
    End Function

    ' 16 characters: 12 made from the kind of token and the card, then the card's last four digits.
    Public Function MakeToken(kind As String, card As String) As String
        Using sha As SHA256 = SHA256.Create()
            Dim hash As String = BitConverter.ToString(sha.ComputeHash(Encoding.ASCII.GetBytes(kind & "/" & card))).Replace("-", "")
            Dim number As String = CardNumber(card)
            Return hash.Substring(0, 12) & number.Substring(number.Length - 4)
        End Using
    End Function
End Module
