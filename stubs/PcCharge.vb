' Stand-in for the PC Charge server that ElriRia's Settle talks to: XML_FILE requests, each answered,
' on a connection, over TLS (certificate CN=PPCSignedByCA2). COMMAND 31 settles the batch of MERCH_NUM and
' PROCESSOR_ID and answers RESULT Processed with INTRN_SEQ_NUM, rising with each settlement of a merchant.
' A USER_ID in use (left open by another session) is declined with "User in Use"; X1 and X2 are answered, and
' X2 frees the user.
Public Class PcCharge
    Private ReadOnly Sequence As New Dictionary(Of String, Integer)
    Public ReadOnly InUse As New HashSet(Of String)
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
        Do While request IsNot Nothing
            Dim merchant As String = Tag(request, "MERCH_NUM")
            Dim command As String = Tag(request, "COMMAND")
            Dim result As String
            SyncLock Sequence
                If command = "X1" Or command = "X2" Then
                    If command = "X2" Then InUse.Remove(Tag(request, "USER_ID"))
                    result = "<RESULT>Accepted</RESULT>"
                ElseIf InUse.Contains(Tag(request, "USER_ID")) Then
                    result = "<RESULT>Declined</RESULT><AUTH_CODE>User in Use</AUTH_CODE>"
                ElseIf command <> "31" Then
                    result = "<RESULT>Error</RESULT><AUTH_CODE>Unknown command " & command & "</AUTH_CODE>"
                ElseIf merchant = "" Then
                    result = "<RESULT>Error</RESULT><AUTH_CODE>No merchant number</AUTH_CODE>"
                Else
                    Sequence(merchant) = If(Sequence.ContainsKey(merchant), Sequence(merchant), 0) + 1
                    result = "<RESULT>Processed</RESULT><AUTH_CODE>Batch of " & Tag(request, "PROCESSOR_ID") & " settled</AUTH_CODE><INTRN_SEQ_NUM>" & Sequence(merchant) & "</INTRN_SEQ_NUM>"
                End If
            End SyncLock
            Listener.Send(stream, "<XML_FILE><XML_RESPONSE>" & result & "</XML_RESPONSE></XML_FILE>")
            request = Listener.ReadTo(stream, "</XML_FILE>")
        Loop
    End Sub
End Class
