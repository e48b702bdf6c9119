' Stand-in for the PC Charge server that ElriRia's Settle talks to: one XML_FILE request and one reply a
' connection, over TLS (certificate CN=PPCSignedByCA2). COMMAND 31 settles the batch of MERCH_NUM and
' PROCESSOR_ID and answers RESULT Processed with INTRN_SEQ_NUM, rising with each settlement of a merchant.
Public Class PcCharge
    Private ReadOnly Sequence As New Dictionary(Of String, Integer)
    Public Tls As Listener

    Public Sub Start(port As Integer)
        Tls = New Listener(port, "pccharge", AddressOf Serve)
    End Sub

    Private Shared Function Tag(xml As String, name As String) As String
        Dim i As Integer = xml.IndexOf("<" & name & ">")
        If i < 0 Then Return ""
        i += name.Length + 2
        Return xml.Substring(i, xml.IndexOf("</" & name & ">", i) - i)
    End Function

    Private Sub Serve(stream As Stream)
        Dim request As String = Listener.ReadTo(stream, "</XML_FILE>")
        If request Is Nothing Then Return
        Dim merchant As String = Tag(request, "MERCH_NUM")
        Dim result As String
        If Tag(request, "COMMAND") <> "31" Then
            result = "<RESULT>Error</RESULT><AUTH_CODE>Unknown command " & Tag(request, "COMMAND") & "</AUTH_CODE>"
        ElseIf merchant = "" Then
            result = "<RESULT>Error</RESULT><AUTH_CODE>No merchant number</AUTH_CODE>"
        Else
            SyncLock Sequence
                Sequence(merchant) = If(Sequence.ContainsKey(merchant), Sequence(merchant), 0) + 1
                result = "<RESULT>Processed</RESULT><AUTH_CODE>Batch of " & Tag(request, "PROCESSOR_ID") & " settled</AUTH_CODE><INTRN_SEQ_NUM>" & Sequence(merchant) & "</INTRN_SEQ_NUM>"
            End SyncLock
        End If
        Listener.Send(stream, "<XML_FILE><XML_RESPONSE>" & result & "</XML_RESPONSE></XML_FILE>")
    End Sub
End Class
