' Shared part of the stand-ins: listens on 127.0.0.1, plain TCP or TLS with a certificate that
' make-certs.sh made, and hands each connection to its stand-in on a thread of its own.
Public Class Listener
    Private ReadOnly Server As TcpListener
    Private ReadOnly Certificate As X509Certificate2
    Private ReadOnly Handler As Action(Of Stream)

    ' certificateName: a PFX in certs/ beside the program, or Nothing for plain TCP; port 0 takes a free port.
    Public Sub New(port As Integer, certificateName As String, handler As Action(Of Stream))
        If certificateName IsNot Nothing Then
            Certificate = New X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "certs", certificateName & ".pfx"), "")
        End If
        Me.Handler = handler
        Server = New TcpListener(IPAddress.Loopback, port)
        Server.Start()
        Call New Thread(AddressOf AcceptAll) With {.IsBackground = True}.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(Server.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Private Sub AcceptAll()
        Do
            Dim client As TcpClient = Server.AcceptTcpClient()
            Call New Thread(Sub() Serve(client)) With {.IsBackground = True}.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Dim stream As Stream = client.GetStream()
        Try
            If Certificate IsNot Nothing Then
                Dim ssl As New SslStream(stream, False)
                ssl.AuthenticateAsServer(Certificate, False, SslProtocols.Tls12, False)
                stream = ssl
            End If
            Handler(stream)
        Catch ex As Exception
            Console.Error.WriteLine("stand-in: " & ex.Message)
        Finally
            stream.Close()
            client.Close()
        End Try
    End Sub

    ' Reads until the text read ends with ending; Nothing when the peer closes first.
    Public Shared Function ReadTo(stream As Stream, ending As String) As String
        Dim text As New StringBuilder()
        Do
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Return Nothing
            text.Append(ChrW(b))
            If text.Length >= ending.Length AndAlso text.ToString(text.Length - ending.Length, ending.Length) = ending Then Return text.ToString()
        Loop
    End Function

    ' Writes the text in one write, as the callers read it in one read.
    Public Shared Sub Send(stream As Stream, text As String)
        Dim data As Byte() = Encoding.ASCII.GetBytes(text)
        stream.Write(data, 0, data.Length)
        stream.Flush()
    End Sub
End Class
