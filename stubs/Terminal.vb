' Stand-in for the Elavon EMV card terminal that ElriRia's CardRead and Cancel talk to: field lines
' ("0001,24" CR LF ... EOT) over TLS (certificate CN=localhost, O=Elavon). A card read (0001,24) takes the next
' card presented with Present, waiting for one; a cancel (0001,80), on a second connection, ends it.
Public Class Terminal
    Private ReadOnly Presented As New Queue(Of String)
    Private Cancels As Integer
    Public Waiting As Integer   ' card reads waiting for a card
    Public Tls As Listener

    Public Sub Start(port As Integer)
        Tls = New Listener(port, "elavon", AddressOf Serve)
    End Sub

    ' card: "track 1|track 2", as typed on the console or given on the command line.
    Public Sub Present(card As String)
        Dim tracks As String() = (card & "|").Split("|"c)
        SyncLock Presented
            Presented.Enqueue(tracks(0) & ChrW(12) & tracks(1) & ChrW(12))
            Monitor.PulseAll(Presented)
        End SyncLock
    End Sub

    Private Sub Serve(stream As Stream)
        Dim request As String = Listener.ReadTo(stream, ChrW(4))
        If request Is Nothing Then Return
        Dim fields As New Dictionary(Of String, String)
        For Each line As String In request.TrimEnd(ChrW(4)).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            fields(line.Split(","c)(0)) = Mid(line, 6)
        Next
        Dim reply As String
        SyncLock Presented
            If fields("0001") = "80" Then
                Cancels += 1
                Monitor.PulseAll(Presented)
                Return
            End If
            If fields("0001") <> "24" Then
                reply = "0001," & fields("0001") & vbCrLf & "1003,208" & vbCrLf & "1010,Command not recognised" & vbCrLf
            ElseIf Not fields.ContainsKey("0109") OrElse fields("0109") = "" Then
                reply = "0001,24" & vbCrLf & "1003,208" & vbCrLf & "1010,No terminal ID (0109)" & vbCrLf
            Else
                Dim cancelsBefore As Integer = Cancels
                Waiting += 1
                Do While Presented.Count = 0 And cancelsBefore = Cancels
                    Monitor.Wait(Presented)
                Loop
                Waiting -= 1
                If cancelsBefore <> Cancels Then
                    reply = "0001,80" & vbCrLf & "1010,Cancelled" & vbCrLf
                Else
                    reply = "0001,24" & vbCrLf & "1003,47" & vbCrLf & "0003," & Presented.Dequeue() & vbCrLf
                End If
            End If
        End SyncLock
        Listener.Send(stream, reply)
    End Sub
End Class
