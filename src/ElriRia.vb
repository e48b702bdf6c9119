Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Net.Sockets
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.Net.Json
Imports System.Web
''' <summary>
''' The class is registered for COM under this ProgId with an AutoDual class interface, so COM
''' clients can call every public method and read or set the public fields. Results reach such
''' callers through the many ByRef String parameters rather than through returned objects.
''' </summary>
<System.Runtime.InteropServices.ProgId("ElriRia.ElriRia")> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public NotInheritable Class ElriRia
    'Functions and Subs:

    Public sLastError As String
    ''' <summary>
    ''' Upper bound in milliseconds for each 100 ms polling wait in the socket methods. Each wait
    ''' loop adds 100 per sleep, so the default 30000 allows about 300 polls before a reply counts
    ''' as missing. It is a public instance field, so a caller can change it on an object before
    ''' calling.
    ''' </summary>
    Public _Timeout As Integer = 30000
    ''' <summary>
    ''' Shared by every instance in the process. It holds device ids, each wrapped in slashes:
    ''' cancels for devices 3 and 7 give "/3//7/". Cancel appends an entry, CardRead removes its
    ''' own, and CardRead's wait loop stops as soon as its entry appears. The field is typed Object,
    ''' so the string operations on it are late-bound.
    ''' </summary>
    Public Shared sCancelDevices As Object = ""
    ''' <summary>
    ''' Held while sCancelDevices is rewritten, so that Cancel and CardRead calls on different
    ''' threads do not lose each other's appended or removed entries.
    ''' </summary>
    Private Shared ReadOnly CancelLock As New Object
    Public sNoVoidCodes As String = "1001/9012/9018/9020/9023/9033/9489/9901/9902/9951/9957/9960/9961/9962/9964/9978/4003" 'responses for approved, duplicate transaction, and all of the invalid card info errors, plus generic error which is always an  unknown
    ''' <summary>
    ''' Sends one framed void message over a new connection and reports whether the reply carries
    ''' the approval marker. The result stays at its default False on timeout, handshake failure or
    ''' exception. Reasons are appended to sShortResponse rather than replacing it, so the caller's
    ''' existing text is kept. sVoidResponse receives the raw reply text.
    ''' </summary>
    Public Function AutoVoid(ByVal sProcessorProgram As String, ByVal sHostIPAddress As String, ByVal iPortNumber As Integer, ByVal sVoidTransaction As String, ByRef sShortResponse As String, ByRef sLongResponse As String, ByRef sVoidResponse As String) As Boolean

        Dim client As New TcpClient
        Dim nwStream As Net.Sockets.NetworkStream
        Dim sslStream As SslStream
        Dim iTime As Integer
        Dim CheckSumOut As Integer
        Dim CheckVoid As Integer

        Dim Authenticated = True


        ' The connection opens before the processor label is examined. An unrecognised
        ' sProcessorProgram therefore still connects, then falls through the Select with nothing
        ' sent. A connect failure is outside any Try, so it throws out of the method.
        client.Connect(sHostIPAddress, iPortNumber)
        nwStream = client.GetStream()

        'build in a checkvoid option
        CheckSumOut = 0
        ' LRC is the XOR of every payload character. Example: for "AB", Asc 65 Xor 66 = 3, so the
        ' frame ends with Chr(3).
        For CheckVoid = 1 To sVoidTransaction.Length
            CheckSumOut = CheckSumOut Xor Asc(Mid(sVoidTransaction, CheckVoid, 1))
        Next
        ' Frame layout is STX (Chr 2), then the payload, then ETX (Chr 3), then the single LRC
        ' character. Both branches below send this same framed string.
        sVoidTransaction = Chr(2) & sVoidTransaction & Chr(3) & Chr(CheckSumOut)

        Select Case sProcessorProgram
            ' TLS branch: the message goes over an SslStream, and the server certificate is
            ' checked by one callback while a second callback supplies the client certificate.
            Case "Shift4"
                Try
                    ' This sets the process-wide default used by later HttpWebRequest connections.
                    ' The SslStream below takes its protocol from the explicit
                    ' AuthenticateAsClient argument instead.
                    System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                    Dim store As New System.Security.Cryptography.X509Certificates.X509Store(StoreName.My, StoreLocation.LocalMachine)

                    ' Set certificate validation.
                    sslStream = New SslStream(nwStream, False, AddressOf ValidateServerCertificateShift4, AddressOf GetLocalCertificateShift4)

                    Try
                        ' A handshake failure is recorded rather than thrown. With Authenticated
                        ' False nothing is sent, and the method returns False without adding any
                        ' text to sShortResponse.
                        sslStream.AuthenticateAsClient(sHostIPAddress, store.Certificates, SslProtocols.Tls12, False)
                    Catch e As Exception
                        Authenticated = False
                    End Try


                    'You are now ready to send and receive transactions
                    If Authenticated Then
                        If sslStream.CanWrite And sslStream.CanRead Then
                            Dim data() As Byte

                            ' The payload must be 7-bit text, because ASCII encoding replaces
                            ' every other character with "?".
                            data = System.Text.Encoding.ASCII.GetBytes(sVoidTransaction)
                            sslStream.Write(data, 0, data.Length)
                            iTime = 0

                            ' VB array bounds are inclusive, so the buffer holds ReceiveBufferSize
                            ' + 1 bytes while each Read asks for at most ReceiveBufferSize. The
                            ' unused tail stays zero.
                            Dim messageData(client.ReceiveBufferSize) As Byte

                            ' Read is called on every pass. The loop ends on the first call that
                            ' returns data, or once the 100 ms sleeps have added up to _Timeout. A
                            ' zero return from Read means the stream has ended, so each such pass
                            ' costs one sleep toward the limit.
                            Do Until sslStream.Read(messageData, 0, client.ReceiveBufferSize) <> 0 Or iTime >= _Timeout
                                Thread.Sleep(100)
                                iTime = iTime + 100
                            Loop

                            ' Only the timeout case writes status text here. Any reply, whatever
                            ' its content, is stored in sVoidResponse and judged by its marker
                            ' character.
                            If iTime = _Timeout Then
                                sShortResponse = sShortResponse & " void - No data stream"
                            Else
                                ' The whole buffer is decoded, so NUL characters follow the reply
                                ' text in sVoidResponse.
                                Dim readBuffer As String = Encoding.ASCII.GetString(messageData)

                                sVoidResponse = readBuffer
                                ' Position 18 of this raw buffer is the same character as position
                                ' 17 of GetToken's STX-stripped Data1. Only an "N" there makes
                                ' AutoVoid return True.
                                AutoVoid = (Mid(readBuffer, 18, 1) = "N")  '17th char after STX is marker for failed/approved
                            End If
                        Else
                            sShortResponse = sShortResponse & " problem with void - "
                            If Not sslStream.CanWrite Then
                                sShortResponse = sShortResponse & "can't write"
                            Else
                                sShortResponse = sShortResponse & "can't read"
                            End If
                        End If
                    End If
                Catch ex As Exception
                    sShortResponse = sShortResponse & " problem with void - " & ex.ToString

                End Try

            ' Plain-socket branch: the same framed message is sent without TLS. Arrival is
            ' detected with DataAvailable instead of a blocking read.
            Case "Shift4P2PE", "Shift4EMV"
                Try
                    If nwStream.CanWrite And nwStream.CanRead Then
                        Dim data() As Byte

                        data = System.Text.Encoding.ASCII.GetBytes(sVoidTransaction)

                        nwStream.Write(data, 0, data.Length)

                        ' iTime has no initializer, so it starts at 0 here. DataAvailable only
                        ' reports bytes already received, so the loop polls every 100 ms until
                        ' something arrives or _Timeout is reached.
                        Do Until nwStream.DataAvailable Or iTime >= _Timeout
                            Thread.Sleep(100)
                            iTime = iTime + 100
                        Loop

                        If iTime = _Timeout Then
                            sShortResponse = sShortResponse & " void - No data stream"
                        Else

                            Dim messageData(client.ReceiveBufferSize) As Byte
                            ' A single Read takes whatever has arrived at that moment, up to
                            ' ReceiveBufferSize bytes.
                            nwStream.Read(messageData, 0, client.ReceiveBufferSize)
                            ' messageData contains the received bytes.

                            Dim readBuffer As String = Encoding.ASCII.GetString(messageData)

                            sVoidResponse = readBuffer
                            AutoVoid = (Mid(readBuffer, 18, 1) = "N")  '17th char after STX is marker for failed/approved
                        End If
                    Else
                        sShortResponse = sShortResponse & " problem with void - "
                        If Not nwStream.CanWrite Then
                            sShortResponse = sShortResponse & "can't write"
                        Else
                            sShortResponse = sShortResponse & "can't read"
                        End If
                    End If

                Catch ex As Exception
                    sShortResponse = sShortResponse & " problem with void - " & ex.ToString

                End Try


        End Select

        ' This cleanup runs on every path that gets past Connect, including after exceptions
        ' caught inside the branches. Closing the NetworkStream and then the TcpClient releases
        ' the socket.
        If Not nwStream Is Nothing Then
            nwStream.Close()
            nwStream = Nothing
        End If

        If Not client Is Nothing Then
            client.Close()
            client = Nothing
        End If

    End Function

    ''' <summary>
    ''' Requests a batch settlement, command 31 in an XML request over TLS, and reports success.
    ''' Only the processor prefix in the Select is handled. Any other prefix, or a value without
    ''' "/", leaves Settle at its default False with no output set. sResponse gets the result text;
    ''' sShortResponse gets a short status, or on success the sequence number from the reply.
    ''' </summary>
    Public Function Settle(ByVal sProcessor As String, ByVal sHostIPAddress As String, ByVal iPortNumber As Integer, ByVal sMerchantID As String, ByVal sAPISerialNumber As String, ByVal sAPIPassword As String, ByRef sClerk As String, ByRef sResponse As String, ByRef sErrorCode As String, ByRef sShortResponse As String, ByRef sLongResponse As String) As Boolean
        Dim sPrimaryProcessor As String = String.Empty
        Dim sProcessorToUse As String = String.Empty
        Dim sStartTime As DateTime = Now
        Dim sSocketInfo As String
        Dim nwStream As Net.Sockets.NetworkStream = Nothing
        Dim sslStream As SslStream = Nothing

        Dim tcpConn As New TcpClient
        Dim Authenticated As Boolean = True

        'Check for special processor
        If sProcessor.Contains("/") Then
            ' The value is split at the first "/". For "ABC/12", IndexOf gives 3, Mid(…, 1, 3) is
            ' "ABC" and Right(…, 6 - 3 - 1) is "12". A trailing slash, as in "ABC/", gives an
            ' empty sProcessorToUse.
            Dim i As Integer = sProcessor.IndexOf("/")
            sPrimaryProcessor = Mid(sProcessor, 1, i)
            If sProcessor.Length > i Then
                sProcessorToUse = Right(sProcessor, sProcessor.Length - i - 1)
            End If
        End If
        Select Case sPrimaryProcessor
            Case "PC Charge"
                Try
                    ' sFinished starts at "NO", becomes "YES" only after a successful in-use
                    ' recovery, and becomes "CHECKED" when no further pass is wanted.
                    Dim sFinished As String = "NO"
                    Dim Tries As Integer = 0

                    'use if require SSL

                    Dim iTime As Integer

                    tcpConn.Connect(sHostIPAddress, iPortNumber)
                    nwStream = tcpConn.GetStream()
                    ' The server certificate is checked by ValidateServerCertificate, which
                    ' accepts only certificates with no policy errors and one of two fixed subject
                    ' fragments. No client certificate is supplied on this connection.
                    sslStream = New SslStream(nwStream, False, New RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate))

                    Try
                        sslStream.AuthenticateAsClient(sHostIPAddress)
                    Catch e As Exception
                        Authenticated = False
                    End Try

                    ' A failed handshake skips the whole exchange and reports "not authenticated"
                    ' in both outputs.
                    If Authenticated Then

                        ' At most two passes run. A second pass happens only through the in-use
                        ' recovery below, which sets sFinished to "YES" after both recovery
                        ' commands are answered. Every other outcome sets "CHECKED" or leaves
                        ' through Exit Select.
                        Do While sFinished <> "CHECKED" And Tries < 2    'try twice
                            Tries = Tries + 1

                            Dim CRLF As String = vbCrLf
                            ' The request is built by string concatenation. Each caller-supplied
                            ' value goes through SecurityElement.Escape, so characters such as <
                            ' and & become XML entities instead of breaking the document.
                            sSocketInfo = "<XML_FILE xmlns=" & Chr(34) & "x-schema:.\dtd\stnd.xdr" & Chr(34) & ">" & CRLF
                            sSocketInfo = sSocketInfo & "    <XML_REQUEST>" & CRLF
                            sSocketInfo = sSocketInfo & "        <USER_ID>" & System.Security.SecurityElement.Escape(sClerk) & "</USER_ID>" & CRLF
                            ' The cashier and password elements are left out entirely when their
                            ' parameters are empty, rather than sent empty.
                            If sAPISerialNumber <> String.Empty Then
                                sSocketInfo = sSocketInfo & "        <CASHIER_NAME>" & System.Security.SecurityElement.Escape(sAPISerialNumber) & "</CASHIER_NAME>" & CRLF
                            End If
                            If sAPIPassword <> String.Empty Then
                                sSocketInfo = sSocketInfo & "        <PASSWORD>" & System.Security.SecurityElement.Escape(sAPIPassword) & "</PASSWORD>" & CRLF
                            End If
                            sSocketInfo = sSocketInfo & "        <COMMAND>31</COMMAND>" & CRLF
                            sSocketInfo = sSocketInfo & "        <PROCESSOR_ID>" & System.Security.SecurityElement.Escape(sProcessorToUse) & "</PROCESSOR_ID>" & CRLF
                            sSocketInfo = sSocketInfo & "        <MERCH_NUM>" & System.Security.SecurityElement.Escape(sMerchantID) & "</MERCH_NUM>" & CRLF
                            sSocketInfo = sSocketInfo & "        <TXN_TIMEOUT>600</TXN_TIMEOUT>" & CRLF
                            sSocketInfo = sSocketInfo & "    </XML_REQUEST>" & CRLF
                            sSocketInfo = sSocketInfo & "</XML_FILE>"

                            If sslStream.CanWrite And sslStream.CanRead Then
                                Dim data() As Byte

                                data = System.Text.Encoding.ASCII.GetBytes(sSocketInfo)
                                sslStream.Write(data, 0, data.Length)

                                iTime = 0
                                ' The wait here is measured in seconds: 6 * 105 = 630. The loops
                                ' compare against iTimeout * 1000 = 630000 ms, far longer than
                                ' _Timeout.
                                Dim iTimeout As Integer = 6 * 105
                                Dim messageData(tcpConn.ReceiveBufferSize) As Byte
                                Dim readBuffer As String = ""

                                ' Same pattern as AutoVoid: Read is retried until it returns a
                                ' nonzero count. Each empty result costs a 100 ms sleep counted
                                ' toward the limit.
                                Do Until sslStream.Read(messageData, 0, tcpConn.ReceiveBufferSize) <> 0 Or iTime >= iTimeout * 1000
                                    Thread.Sleep(100)
                                    iTime = iTime + 100
                                Loop

                                If iTime >= iTimeout * 1000 Then
                                    sShortResponse = "Timeout"
                                    Settle = False
                                    ' Exit Select leaves both the Do loop and the Select, so no
                                    ' second pass happens. Control goes straight to the cleanup
                                    ' that closes the streams.
                                    Exit Select
                                Else

                                    readBuffer = Encoding.ASCII.GetString(messageData)

                                    ' InStr returns 0 for a missing tag. A missing opening tag
                                    ' gives iStart 8, and a missing closing tag makes iLen
                                    ' negative, which falls through to "Bad response". Example: a
                                    ' reply starting "<RESULT>Closed</RESULT>" gives iStart 9, the
                                    ' closing tag at 15, iLen 6 and sResult "Closed".
                                    Dim iStart As Integer = InStr(readBuffer, "<RESULT>") + 8
                                    Dim iLen As Integer = InStr(readBuffer, "</RESULT>") - iStart
                                    If iLen > 0 Then
                                        Dim sResult As String = Mid(readBuffer, iStart, iLen)
                                        ' These three result texts count as success; any other
                                        ' text is handled as a decline.
                                        If sResult <> "Accepted" And sResult <> "Processed" And sResult <> "Closed" Then
                                            ' The AUTH_CODE value is cut from the reply the same
                                            ' way as RESULT; 11 is the length of the opening tag.
                                            Dim iAC As Integer = InStr(readBuffer, "<AUTH_CODE>") + 11
                                            Dim iDC As Integer = InStr(readBuffer, "</AUTH_CODE>") - iAC
                                            Dim doret As Boolean = True

                                            ' iAC equals exactly 11 only when the opening tag was
                                            ' not found (0 + 11). This test therefore requires
                                            ' both the tag and a non-empty value before the code
                                            ' is appended to sResult.
                                            If iAC <> 11 And iDC > 0 Then
                                                Dim sDeclineCode As String = Mid(readBuffer, iAC, iDC)
                                                sResult = sResult & " - " & sDeclineCode

                                                ' Recovery for the "User in Use" decline: command X1
                                                ' is sent for the same user, then X2. If both are
                                                ' answered, doret is cleared so the decline is not
                                                ' reported, and the loop sends the settlement
                                                ' request again.
                                                If sDeclineCode = "User in Use" Then
                                                    'send an X1
                                                    Dim Kill As String
                                                    Kill = "<XML_FILE xmlns=" & Chr(34) & "x-schema:.\dtd\stnd.xdr" & Chr(34) & ">" & CRLF
                                                    Kill = Kill & "    <XML_REQUEST>" & CRLF
                                                    Kill = Kill & "        <USER_ID>" & System.Security.SecurityElement.Escape(sClerk) & "</USER_ID>" & CRLF
                                                    Kill = Kill & "        <COMMAND>X1</COMMAND>" & CRLF
                                                    Kill = Kill & "    </XML_REQUEST>" & CRLF
                                                    Kill = Kill & "</XML_FILE>"

                                                    ' The data array is reused; only the bytes of the
                                                    ' new message are written.
                                                    data = System.Text.Encoding.ASCII.GetBytes(Kill)
                                                    sslStream.Write(data, 0, data.Length)
                                                    sResult = sResult & " - Sent X1"

                                                    iTime = 0
                                                    ' The reply to X1 is read into messageData, but its
                                                    ' content is not examined. Only whether something
                                                    ' arrived within the wait matters.
                                                    Do Until sslStream.Read(messageData, 0, tcpConn.ReceiveBufferSize) <> 0 Or iTime >= iTimeout * 1000
                                                        Thread.Sleep(100)
                                                        iTime = iTime + 100
                                                    Loop

                                                    ' X2 is sent only when the X1 reply arrived within
                                                    ' 20000 ms, although the loop above may wait up to
                                                    ' 630000 ms. Example: a reply after 25 seconds ends
                                                    ' that loop at iTime 25000, fails this test and
                                                    ' reports "No reply to X1".
                                                    If iTime < 20000 Then
                                                        Dim Kill2 As String
                                                        Kill2 = "<XML_FILE xmlns=" & Chr(34) & "x-schema:.\dtd\stnd.xdr" & Chr(34) & ">" & CRLF
                                                        Kill2 = Kill2 & "    <XML_REQUEST>" & CRLF
                                                        Kill2 = Kill2 & "        <USER_ID>" & System.Security.SecurityElement.Escape(sClerk) & "</USER_ID>" & CRLF
                                                        Kill2 = Kill2 & "        <COMMAND>X2</COMMAND>" & CRLF
                                                        Kill2 = Kill2 & "    </XML_REQUEST>" & CRLF
                                                        Kill2 = Kill2 & "</XML_FILE>"

                                                        data = System.Text.Encoding.ASCII.GetBytes(Kill2)
                                                        sslStream.Write(data, 0, data.Length)
                                                        iTime = 0
                                                        sResult = sResult & " - Sent X2"

                                                        ' The X2 wait has its own fixed limit of 10000 ms
                                                        ' instead of iTimeout.
                                                        Do Until sslStream.Read(messageData, 0, tcpConn.ReceiveBufferSize) <> 0 Or iTime >= 10000
                                                            Thread.Sleep(100)
                                                            iTime = iTime + 100
                                                        Loop

                                                        ' Reaching this point leaves doret False, which
                                                        ' skips the decline report. With sFinished "YES",
                                                        ' the Do condition allows another pass only while
                                                        ' Tries is still 1. If the second pass hits the same
                                                        ' recovery, the loop ends with Settle never
                                                        ' assigned, so it returns False with sResponse
                                                        ' unchanged.
                                                        If iTime < 10000 Then
                                                            sResult = sResult & " - YES"
                                                            doret = False ' continue to resend
                                                            sFinished = "YES"
                                                        Else
                                                            sFinished = "CHECKED"
                                                            sResult = sResult & " - No reply to X2"
                                                        End If
                                                    Else
                                                        sResult = sResult & " - No reply to X1"
                                                        sFinished = "CHECKED"
                                                    End If
                                                Else
                                                    sResult = sResult & " - Not UiU"
                                                End If
                                            End If
                                            ' Every decline outcome other than a successful X1/X2
                                            ' recovery is reported here and leaves the Select.
                                            If doret Then 'in all cases
                                                sResponse = sResult
                                                sShortResponse = "Declined"
                                                sFinished = "CHECKED"
                                                Settle = False
                                                Exit Select
                                            End If
                                        Else
                                            ' On success the sequence number is cut from between
                                            ' the INTRN_SEQ_NUM tags the same way as RESULT, with
                                            ' 15 as the length of the opening tag. A missing
                                            ' closing tag makes the length negative, Mid then
                                            ' throws, and the Catch below overrides the success
                                            ' with "Error" and Settle False.
                                            sResponse = sResult
                                            Settle = True
                                            sFinished = "CHECKED"

                                            Dim iSeq As Integer = InStr(readBuffer, "<INTRN_SEQ_NUM>") + 15
                                            Dim iSeqLen As Integer = InStr(readBuffer, "</INTRN_SEQ_NUM>") - iSeq
                                            sShortResponse = Mid(readBuffer, iSeq, iSeqLen)
                                        End If
                                    Else
                                        sShortResponse = "Bad response"
                                        Settle = False
                                        Exit Select
                                    End If
                                End If
                                'Handle Decline!
                            Else
                                ' Setting "CHECKED" ends the loop after the stream-state message
                                ' below.
                                sFinished = "CHECKED"
                                If Not sslStream.CanRead Then
                                    sResponse = "Unable to write to connection."
                                    sShortResponse = "Unable to write"
                                    Settle = False
                                ElseIf Not sslStream.CanWrite Then
                                    sResponse = "Unable to read from connection."
                                    sShortResponse = "Unable to read"
                                    Settle = False
                                End If
                            End If
                        Loop
                    Else
                        sResponse = "Secure stream not authenicated."
                        sShortResponse = "Stream not authenticated."
                        Settle = False
                    End If
                Catch ex As Exception
                    ' Exceptions from connect, write or parsing all end up here. ex.Message, not
                    ' the full exception text, goes to sResponse.
                    sResponse = ex.Message
                    sShortResponse = "Error"
                    Settle = False
                End Try
            Case Else
                'No processor

        End Select

        ' The SslStream is closed first, then the NetworkStream and the TcpClient beneath it. Each
        ' is checked for Nothing because the branch may have failed before creating it.
        If Not sslStream Is Nothing Then
            sslStream.Close()
            sslStream = Nothing
        End If
        If Not nwStream Is Nothing Then
            nwStream.Close()
            nwStream = Nothing
        End If
        If Not tcpConn Is Nothing Then
            tcpConn.Close()
            tcpConn = Nothing
        End If

    End Function

    ''' <summary>
    ''' Obtains a reusable card token from the processor named before the "/" in sProcessor. Each
    ''' case builds its own request: an XML field list posted over HTTP, a framed fixed-layout
    ''' message over TLS or a plain socket, or a web-service call. On success the token usually
    ''' lands in sUniqueID and the function returns True. Several ByRef inputs, such as
    ''' sTrackInformation and sCardPresent, are rewritten in place, so the caller sees the
    ''' normalised values.
    ''' </summary>
    Public Function GetToken(ByVal sProcessor As String, ByVal sHostIPAddress As String, ByVal iPortNumber As Integer, ByVal sMerchantID As String, ByVal sAPISerialNumber As String, ByVal sAPIPassword As String, ByVal sZIPCode As String, ByRef sCardNumber As String, ByRef sTrackInformation As String, ByRef sExpirationDate As String, ByRef sName As String, ByRef sTicket As String, ByRef sInvoice As String, ByRef sCardPresent As String, ByRef sClerk As String, ByVal sCustomerZIP As String, ByRef sCVV2 As String, ByRef sAddress As String, ByRef sResponse As String, ByRef sErrorCode As String, ByRef sShortResponse As String, ByRef sLongResponse As String, ByRef sUniqueID As String, ByVal sTerminalId As String, ByVal sLocationCode As String, ByVal sChainCode As String, ByVal bIsTestTransaction As Boolean, ByVal iDeviceID As Integer, Optional ByVal sShift4AccessToken As String = "", Optional ByVal sCertificateLocation As String = "LocalMachine") As Boolean
        Dim sPrimaryProcessor As String = String.Empty
        Dim sProcessorToUse As String = String.Empty
        ' Command code placed in the header of the framed socket requests.
        Dim sCommand As String = "E0"

        Dim s As String
        Dim sString1 As String
        Dim sString2 As String
        Dim sString3 As String
        Dim sString4 As String
        Dim sString5 As String
        Dim sString6 As String
        Dim sString7 As String
        Dim sAdditionalFields As String = ""
        Dim sStartTime As DateTime = Now
        Dim sEchoCardPresent As String = "B"
        Dim sProcessType As String = "C"
        Dim sDate As String
        Dim sTime As String
        Dim sStAX_SerialNumber As String
        Dim nwStream As Net.Sockets.NetworkStream = Nothing
        Dim sslStream As SslStream = Nothing
        Dim iTime As Integer = 0
        Dim iTimeTotal As Integer = 0

        Dim tcpConn As New TcpClient
        Dim iPos As Integer
        Dim Authenticated As Boolean = True

        'Check for special processor
        If sProcessor.Contains("/") Then
            iPos = sProcessor.IndexOf("/")
            sPrimaryProcessor = Mid(sProcessor, 1, iPos)
            If sProcessor.Length > iPos Then
                sProcessorToUse = Right(sProcessor, sProcessor.Length - iPos - 1)
            End If
        End If
        ' An sProcessor without "/" leaves sPrimaryProcessor empty and lands in this first case. A
        ' prefix not listed below reaches Case Else and returns False with no message.
        Select Case sPrimaryProcessor
            Case String.Empty
                sShortResponse = "No Processor"
                GetToken = False
            ' XML-over-HTTP case: the request is a list of numbered API_Field elements posted to
            ' sHostIPAddress, which here must hold the URL that HttpPost passes to
            ' HttpWebRequest.Create. iPortNumber is not used by this case.
            Case "Elavon"
                Try

                    ' The caller's sCardPresent is remapped in place: "K" becomes "M" and every
                    ' other value becomes "B".
                    Select Case sCardPresent
                        Case "K"
                            sCardPresent = "M"
                        Case Else
                            sCardPresent = "B"
                    End Select
                    ' A track starting with "M" is a manual-entry marker: it is cleared and the
                    ' echo value becomes "K". A non-empty real track gives "M", and an empty track
                    ' gives "K".
                    If sTrackInformation <> String.Empty Then
                        If Mid(sTrackInformation, 1, 1) = "M" Then
                            sEchoCardPresent = "K"
                            sTrackInformation = ""
                        Else
                            sEchoCardPresent = "M"
                        End If
                    Else
                        sEchoCardPresent = "K"
                    End If

                    Dim CRLF As String = vbCrLf
                    Dim qu As String = Chr(34)
                    ' Real track data is wrapped in ";" and "?" sentinels when they are missing,
                    ' so "1234=56" becomes ";1234=56?". Data that already carries both is left
                    ' unchanged.
                    If Not String.IsNullOrEmpty(sTrackInformation) Then
                        If Left(sTrackInformation, 1) <> ";" Then
                            sTrackInformation = ";" & sTrackInformation
                        End If
                    End If
                    If Not String.IsNullOrEmpty(sTrackInformation) Then
                        If Right(sTrackInformation, 1) <> "?" Then
                            sTrackInformation = sTrackInformation & "?"
                        End If
                    End If
                    Dim sISODate = sStartTime.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffZ")

                    sDate = sStartTime.ToString("MMddyy")
                    sTime = sStartTime.ToString("HHmmss")
                    ' The body is form-style: the XML text is the single value XMLDOC, and it is
                    ' not URL-encoded here.
                    Dim sDataString As String = "XMLDOC=<?xml version=" & qu & "1.0" & qu
                    sDataString = sDataString & " encoding=" & qu & "UTF-8" & qu & "?>" & CRLF
                    sDataString = sDataString & "<ProtoBase_Transaction_Batch xmlns:xsi=" & qu & "http://www.w3.org/2001/XMLSchema-instance" & qu
                    sDataString = sDataString & " xsi:noNamespaceSchemaLocation=" & qu & "http://www.protobase.com/XML/PBAPI1.xsd" & qu & ">" & CRLF
                    sDataString = sDataString & "<Settlement_Batch>false</Settlement_Batch>" & CRLF
                    sDataString = sDataString & "<Transaction>" & CRLF

                    ' Only these field numbers are emitted, in this order. Each number is padded
                    ' to four digits, so 7 becomes "0007".
                    Dim fieldsArray As Integer() = {1, 2, 3, 4, 7, 109, 110, 115, 1008, 8002, 8006}
                    Dim results As List(Of XElement) = Nothing
                    Dim sUniqueID2 As String = String.Empty
                    Dim sVoidCode As String = String.Empty
                    Dim sMessage As String

                    For Each fieldNumber As Integer In fieldsArray
                        Dim sFieldNumber As String = fieldNumber.ToString().PadLeft(4, "0")
                        Dim sFieldValue As String = ""
                        Select Case fieldNumber
                            Case 1
                                sFieldValue = "37"
                            Case 2
                                '**** This needs to be modified if we want to allow a different amount
                                Dim sPrice As Decimal = 0.00
                                ' The custom format uses "#" for the integer digits, so zero
                                ' prints with no leading digit: 0.00 formats as ".00".
                                sFieldValue = sPrice.ToString("######.00")
                            Case 3
                                '*** BAR EXPECTED
                                If sTrackInformation.Length < 3 Then
                                    sFieldValue = sCardNumber
                                Else
                                    sFieldValue = sTrackInformation
                                End If
                            Case 4
                                If sTrackInformation.Length < 3 Then
                                    sFieldValue = sExpirationDate
                                End If
                            Case 7
                                '*** Running log code
                                sFieldValue = sInvoice
                            Case 25
                                '** BAR EXPECTED IN FORMAT MMDDYY **********
                                sFieldValue = sDate
                            Case 109
                                sFieldValue = sTerminalId
                            Case 110
                                sFieldValue = sClerk
                            Case 115
                                sFieldValue = "010"
                            Case 1008
                                sFieldValue = "ID:"
                            Case 8002
                                sFieldValue = sLocationCode
                            Case 8006
                                sFieldValue = sChainCode
                            Case Else
                                '***  DEFAULT TO BLANK
                        End Select

                        ' PadLeft on a number's text never yields an empty string, so every listed
                        ' field is written, including those whose value is empty.
                        If Not String.IsNullOrEmpty(sFieldNumber) Then
                            sDataString = sDataString & "<API_Field>" & CRLF

                            sDataString = sDataString & "<Field_Number>" & sFieldNumber & "</Field_Number>" & CRLF
                            sDataString = sDataString & "<Field_Value>" & System.Security.SecurityElement.Escape(sFieldValue) & "</Field_Value>" & CRLF

                            sDataString = sDataString & "</API_Field>" & CRLF
                        End If
                    Next

                    ' close
                    sDataString = sDataString & "</Transaction>" & CRLF
                    sDataString = sDataString & "</ProtoBase_Transaction_Batch>"

                    ' No certificate name is passed, so HttpPost attaches no client certificate,
                    ' and sCertificateLocation plays no part. HttpPost returns an empty string
                    ' when its server-certificate check fails and text beginning "Error - " when
                    ' the request throws. Both are reported here as "Timeout".
                    Dim txnRespStr As String = HttpPost(sPrimaryProcessor, sHostIPAddress, sDataString, "", sMerchantID, sCertificateLocation)
                    If String.IsNullOrEmpty(txnRespStr) Or txnRespStr.Contains("Error - ") Then
                        sShortResponse = "Timeout"
                        GetToken = False
                        Exit Select
                    End If

                    ' ParseXMLResponse throws on text that is not well-formed XML. That exception
                    ' reaches the empty Catch below, so the function returns False with none of
                    ' the result outputs set.
                    results = ParseXMLResponse(txnRespStr)
                    If results IsNot Nothing Then
                        sVoidCode = SearchFieldCode(results, "1003") 'code
                        sMessage = SearchFieldCode(results, "1004") 'message
                    End If

                    ' When results is Nothing, both codes stay empty and the reply is reported as
                    ' a bad response. On approval three more fields are looked up. SearchFieldCode
                    ' returns Nothing for any that are absent, and the ByRef strings then carry
                    ' Nothing.
                    If Not String.IsNullOrEmpty(sVoidCode) AndAlso sVoidCode.ToUpper() = "0000" Then 'Approved
                        sShortResponse = SearchFieldCode(results, "0006") 'card type
                        sUniqueID = SearchFieldCode(results, "0003") ' retrieval ref num
                        sResponse = SearchFieldCode(results, "7007") 'auth code in real time, tran id with batch
                        GetToken = True
                    Else
                        sResponse = "Bad response"
                        sUniqueID = ""
                        GetToken = False
                    End If

                Catch ex As Exception

                End Try


            ' TLS socket case: builds a fixed-layout message of FS-separated fields, each being
            ' Chr(28) and a three-digit field number followed by its value. The message is framed
            ' with STX, ETX and an LRC and sent over a client-authenticated TLS connection.
            Case "Shift4"
                Try
                    sEchoCardPresent = "S"

                    ' A track of "M" alone marks manual entry and is cleared. A longer value
                    ' starting with "M" still switches the process type, but it is kept and sent
                    ' in field 001.
                    If Mid(sTrackInformation, 1, 1) = "M" Then
                        sProcessType = "M"
                        If sTrackInformation = "M" Then
                            sTrackInformation = ""
                        End If
                    Else
                        sProcessType = "2"
                    End If
                    sStAX_SerialNumber = "00000000000000"
                    ' When the track starts with the same character as the card number, it is
                    ' taken to be unframed, and the ";" and "?" sentinels are added. An empty
                    ' track never matches a non-empty card number.
                    If Left(sTrackInformation, 1) = Left(sCardNumber, 1) Then
                        sTrackInformation = ";" & sTrackInformation & "?"
                    End If

                    Dim iSpace As Integer

                    ' Six-digit date in MMddyy form from the request start time: two-digit month
                    ' and day, then characters 3–4 of the four-digit year. The time is HHmmss on
                    ' the 24-hour clock.
                    sDate = Month(sStartTime).ToString("00") & sStartTime.Day.ToString("00") & Mid(Year(sStartTime).ToString("0000"), 3, 2)
                    sTime = Hour(sStartTime).ToString("00") & Minute(sStartTime).ToString("00") & Second(sStartTime).ToString("00")

                    ' Header layout: "$0", the command, the ticket padded with spaces to 12, fixed
                    ' filler, the merchant id, more filler, the invoice left-padded with zeros to
                    ' 10, then the card number. Example: invoice "123" becomes "0000000123".
                    ' Values longer than their widths are not cut.
                    sString1 = "$0" & sCommand & sTicket.PadRight(12, " ") & "N" & "000000000" & sMerchantID & "0000000000" & sInvoice.PadLeft(10, "0") & sCardNumber

                    sString2 = Chr(28) & "000" & "BRAMEVEX 5.1:TcpIp"
                    ' Field 001 joins its parts without separators, so each part must already have
                    ' its fixed width. The expiration date and clerk are used as given.
                    sString3 = Chr(28) & "001" & "CC" & sProcessType & sCardPresent & sExpirationDate & sClerk & sDate & sTime & sEchoCardPresent & sStAX_SerialNumber & "00000000000000           " & sTrackInformation   'pad temp

                    ' The name/address/ZIP field and the CVV field are sent only for manual entry
                    ' when there is no existing token in sUniqueID.
                    If sProcessType = "M" And String.IsNullOrEmpty(sUniqueID) Then
                        ' The name is padded to 35. The address is cut to its first 30 characters,
                        ' trimmed, then padded back to 30, so the ZIP starts at a fixed offset for
                        ' names up to 35 characters.
                        sString4 = Chr(28) & "002" & sName.PadRight(35, " ") & Trim(Mid(sAddress, 1, 30)).PadRight(30, " ") & sCustomerZIP   'input zipcode
                        sString7 = Chr(28) & "022"
                        ' A CVV of exactly four spaces means none was given: the field then
                        ' carries "0" and six spaces. Otherwise it carries "1", the CVV and two
                        ' spaces, so a four-character CVV also fills seven characters.
                        If sCVV2 = Space(4) Then
                            sString7 = sString7 & "0      "
                        Else
                            sString7 = sString7 & "1" & sCVV2 & "  "
                        End If
                    Else
                        sString4 = ""
                        sString7 = ""
                    End If
                    ' Field 019 is the password padded to 32 characters, followed by the serial
                    ' number.
                    sString5 = Chr(28) & "019" & sAPIPassword.PadRight(32, " ") & sAPISerialNumber
                    sString6 = Chr(28) & "023" & "ALLDATA"
                    s = sString1 & sString2 & sString3 & sString4 & sString5 & sString7 & sString6

                    ' Calculate LRC
                    Dim is4checkvalue As Integer = 0
                    ' Same XOR LRC as AutoVoid, computed over the payload without STX and ETX.
                    For iSpace = 1 To s.Length
                        is4checkvalue = is4checkvalue Xor Asc(Mid(s, iSpace, 1))
                    Next
                    s = Chr(2) & s & Chr(3) & Chr(is4checkvalue)

                    System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                    Dim store As New System.Security.Cryptography.X509Certificates.X509Store(StoreName.My, StoreLocation.LocalMachine)

                    tcpConn.Connect(sHostIPAddress, iPortNumber)
                    nwStream = tcpConn.GetStream()

                    ' Set certificate validation.
                    sslStream = New SslStream(nwStream, False, AddressOf ValidateServerCertificateShift4, AddressOf GetLocalCertificateShift4)

                    Try
                        ' A handshake failure is caught here and leads to the "SSL Error" outputs
                        ' below rather than an exception.
                        sslStream.AuthenticateAsClient(sHostIPAddress, store.Certificates, SslProtocols.Tls12, False)
                    Catch e As Exception
                        Authenticated = False
                    End Try


                    'You are now ready to send and receive transactions
                    If Authenticated Then
                        If sslStream.CanWrite And sslStream.CanRead Then
                            Dim loctries As Integer = 1
                            Dim GetGoing As Boolean = False

                            ' One receive buffer serves all retries; a later Read overwrites the
                            ' start of it.
                            Dim messageData(tcpConn.ReceiveBufferSize) As Byte
                            ' Up to three sends are made, each followed by a wait of up to
                            ' _Timeout for a nonzero Read. iTimeTotal stops a new attempt once
                            ' 85000 ms have passed. With the default 30000 the third attempt
                            ' starts at 60000 ms, so three sends fit.
                            Do While loctries <= 3 And Not GetGoing And iTimeTotal < 85000
                                Dim data() As Byte

                                data = System.Text.Encoding.ASCII.GetBytes(s)
                                sslStream.Write(data, 0, data.Length)

                                iTime = 0
                                Do Until sslStream.Read(messageData, 0, tcpConn.ReceiveBufferSize) <> 0 Or iTime >= _Timeout
                                    Thread.Sleep(100)
                                    iTime = iTime + 100
                                    iTimeTotal = iTimeTotal + 100
                                Loop

                                If iTime < _Timeout Then
                                    GetGoing = True
                                Else
                                    loctries = loctries + 1
                                End If
                            Loop

                            If Not GetGoing Then
                                sShortResponse = "Timeout"
                                GetToken = False
                            Else

                                ' The reply is cut at the first ETX plus one character, which is
                                ' the reply's LRC, so NUL padding after it is dropped. Data1 then
                                ' skips the leading STX and drops ETX and LRC. Example: for STX
                                ' "AB" ETX L, Result has length 5 and Data1 is Mid(Result, 2, 2) =
                                ' "AB".
                                Dim readBuffer As String = Encoding.ASCII.GetString(messageData)
                                Dim ETXPos As Integer = InStr(readBuffer, Chr(3))
                                Dim Result As String = Mid(readBuffer, 1, ETXPos + 1)
                                Dim LRC1 As String = Right(Result, 1)
                                Dim Data1 As String = Mid(Result, 2, Result.Length - 3)  'starts at 2   no CTL SOT or ETX
                                Dim CheckSum As Integer = 0

                                For i = 1 To Data1.Length
                                    CheckSum = CheckSum Xor Asc(Mid(Data1, i, 1))
                                Next
                                ' The reply's LRC covers the payload and the ETX byte, so ETX (3)
                                ' is folded in. Example: payload "AB" gives 65 Xor 66 = 3, then 3
                                ' Xor 3 = 0, so the expected LRC is Chr(0).
                                CheckSum = CheckSum Xor 3  'ETX
                                If LRC1 <> Chr(CheckSum) Then
                                    sShortResponse = "Bad LRC in response (" & LRC1 & ") (" & Chr(CheckSum) & ")"
                                    GetToken = False
                                Else
                                    ' Failure layout: the six-character error code sits 17
                                    ' characters after the start of "$01". In the FS "999" message
                                    ' field, the 16 characters after the four-character tag go to
                                    ' sShortResponse and everything after them to sLongResponse.
                                    ' Example: tag at 50 in a 100-character payload gives
                                    ' characters 54–69 as short text and the last 31 characters as
                                    ' long text.
                                    If Mid(Data1, 17, 1) <> "N" Then  '17th char is marker for failed/approved
                                        Dim ErrPos As Integer = InStr(Data1, "$01")
                                        sErrorCode = Mid(Data1, ErrPos + 17, 6)
                                        Dim MsgPos As Integer = InStr(Data1, Chr(28) & "999")
                                        sShortResponse = Mid(Data1, MsgPos + 4, 16)
                                        sLongResponse = Right(Data1, Data1.Length - MsgPos - 19)
                                        GetToken = False
                                    Else
                                        ' Success layout: the token is the 16 characters after the
                                        ' FS "039" tag. When an FS "001" field is present, the two
                                        ' characters after its tag are copied to sLongResponse,
                                        ' but only if the payload extends beyond them.
                                        Dim TokenPos As Integer = InStr(Data1, Chr(28) & "039")
                                        If TokenPos <> 0 Then    'got something
                                            'successful token will come back here
                                            Dim Token As String
                                            Token = Mid(Data1, TokenPos + 4, 16)
                                            GetToken = True
                                            Dim AVSPos As Integer = InStr(Data1, Chr(28) & "001") 'can be optional
                                            sUniqueID = Token
                                            If AVSPos > 0 Then
                                                If AVSPos + 5 < Data1.Length Then
                                                    sLongResponse = Mid(Data1, AVSPos + 4, 2)  'just grab the avs info if available
                                                End If
                                            End If
                                        Else
                                            GetToken = False
                                            sUniqueID = ""
                                            sShortResponse = "No token returned."
                                        End If
                                    End If
                                End If

                            End If

                        Else
                            If Not sslStream.CanRead Then
                                sShortResponse = "Unable to write"
                                GetToken = False
                            ElseIf Not sslStream.CanWrite Then
                                sShortResponse = "Unable to read"
                                GetToken = False
                            End If
                        End If
                    Else
                        sResponse = "Unable to authenticate SSL stream"
                        sShortResponse = "SSL Error"
                        GetToken = False
                    End If
                Catch ex As Exception
                    sResponse = ex.ToString
                    sShortResponse = "Program Error"
                    GetToken = False
                End Try

            ' Plain-socket case: same framing and LRC as the TLS case, but without TLS. The header
            ' carries no merchant id or card number, field 094 carries the access token, and the
            ' track moves to field 076 when sCardPresent has a second character.
            Case "Shift4P2PE", "Shift4EMV"
                Try
                    sEchoCardPresent = " "   'yes it is a space, not TAB here

                    If Mid(sTrackInformation, 1, 1) = "M" Then
                        sProcessType = "M"
                        If sTrackInformation = "M" Then
                            sTrackInformation = ""
                        End If
                    Else
                        sProcessType = " "
                    End If
                    sStAX_SerialNumber = "00000000000000"

                    sDate = Month(sStartTime).ToString("00") & sStartTime.Day.ToString("00") & Mid(Year(sStartTime).ToString("0000"), 3, 2)
                    sTime = Hour(sStartTime).ToString("00") & Minute(sStartTime).ToString("00") & Second(sStartTime).ToString("00")

                    sString1 = "$0" & sCommand & sTicket.PadRight(12, " ") & "N00000000000000000000000000000" & sInvoice.PadLeft(10, "0")

                    sString2 = Chr(28) & "000" & "BRAMEVEX:Net:2.0.1"
                    ' A one-character sCardPresent keeps the track inside field 001. With two or
                    ' more characters the track is left out of 001 and sent in field 076 instead,
                    ' so it is never sent twice.
                    If sCardPresent.Length = 1 Then
                        sString3 = Chr(28) & "001" & "CC" & sProcessType & Left(sCardPresent, 1) & sExpirationDate & sClerk & sDate & sTime & sEchoCardPresent & sStAX_SerialNumber & "00000000000000           " & sTrackInformation   'pad temp
                    Else
                        sString3 = Chr(28) & "001" & "CC" & sProcessType & Left(sCardPresent, 1) & sExpirationDate & sClerk & sDate & sTime & sEchoCardPresent & sStAX_SerialNumber & "00000000000000           "   'pad temp
                    End If
                    If sProcessType = "M" And String.IsNullOrEmpty(sUniqueID) Then
                        sString4 = Chr(28) & "002" & sName.PadRight(35, " ") & Trim(Mid(sAddress, 1, 30)).PadRight(30, " ") & sCustomerZIP   'input zipcode
                        sString7 = Chr(28) & "022"
                        If sCVV2 = Space(4) Then
                            sString7 = sString7 & "0      "
                        Else
                            sString7 = sString7 & "1" & sCVV2 & "  "
                        End If
                    Else
                        sString4 = ""
                        sString7 = ""
                    End If
                    ' Field 018, the terminal id, is added only for the label tested here; the
                    ' other label of this case sends no 018 field.
                    If sPrimaryProcessor = "Shift4EMV" Then
                        sString5 = Chr(28) & "018" & sTerminalId
                    Else
                        sString5 = ""
                    End If
                    sString6 = Chr(28) & "023" & "ALLDATA"
                    Dim sAdditionalInfo As String = ""
                    If sCardPresent.Length > 1 Then
                        ' Field 076 layout: "0", the second character of sCardPresent, the track
                        ' length padded to four digits, then the track. Example: a 37-character
                        ' track is preceded by "0037"; an empty track gives "0000".
                        sAdditionalInfo = Chr(28) & "076" & "0" & Mid(sCardPresent, 2, 1) & sTrackInformation.Length.ToString().PadLeft(4, "0") & sTrackInformation
                    End If
                    Dim sAccessToken As String = ""
                    ' Field 094 is always sent. When the access-token parameter is empty, it is
                    ' the bare tag.
                    sAccessToken = Chr(28) & "094" & sShift4AccessToken
                    s = sString1 & sString2 & sString3 & sString4 & sString7 & sString5 & sString6 & sAdditionalInfo & sAccessToken

                    ' Calculate LRC
                    Dim is4checkvalue As Integer = 0
                    For iSpace = 1 To s.Length
                        is4checkvalue = is4checkvalue Xor Asc(Mid(s, iSpace, 1))
                    Next
                    s = Chr(2) & s & Chr(3) & Chr(is4checkvalue)

                    tcpConn.Connect(sHostIPAddress, iPortNumber)
                    nwStream = tcpConn.GetStream()

                    If nwStream.CanWrite And nwStream.CanRead Then
                        Dim loctries As Integer = 1
                        Dim GetGoing As Boolean = False

                        ' Up to three attempts share a 65000 ms budget, and a resend happens only
                        ' while the total is under 59000 ms. With the default 30000: send at 0,
                        ' send again at 30000, then at 60000 the third pass only waits. The total
                        ' can reach 90000 before giving up.
                        Do While loctries <= 3 And Not GetGoing And iTimeTotal < 65000
                            iTime = 0
                            If iTimeTotal < 59000 Then
                                Dim data() As Byte

                                data = System.Text.Encoding.ASCII.GetBytes(s)
                                nwStream.Write(data, 0, data.Length)
                            End If
                            Do Until nwStream.DataAvailable Or iTime >= _Timeout
                                Thread.Sleep(100)
                                iTime = iTime + 100
                                iTimeTotal = iTimeTotal + 100
                            Loop

                            If iTime < _Timeout Then
                                GetGoing = True
                            Else
                                loctries = loctries + 1
                            End If
                        Loop
                        If Not GetGoing Then
                            sShortResponse = "Timeout"
                            GetToken = False
                        Else

                            Dim messageData(tcpConn.ReceiveBufferSize) As Byte
                            ' One Read after DataAvailable takes whatever has arrived so far, and
                            ' the cutting and LRC check below work on that text.
                            nwStream.Read(messageData, 0, tcpConn.ReceiveBufferSize)
                            ' messageData contains the received bytes.

                            Dim readBuffer As String = Encoding.ASCII.GetString(messageData)
                            ' Same cutting, LRC check and reply layout as the TLS case above.
                            Dim ETXPos As Integer = InStr(readBuffer, Chr(3))
                            Dim Result As String = Mid(readBuffer, 1, ETXPos + 1)
                            Dim LRC1 As String = Right(Result, 1)
                            Dim Data1 As String = Mid(Result, 2, Result.Length - 3)  'starts at 2   no CTL SOT or ETX
                            Dim CheckSum As Integer = 0

                            For i = 1 To Data1.Length
                                CheckSum = CheckSum Xor Asc(Mid(Data1, i, 1))
                            Next
                            CheckSum = CheckSum Xor 3  'ETX
                            If LRC1 <> Chr(CheckSum) Then
                                sShortResponse = "Bad LRC in response (" & LRC1 & ") (" & Chr(CheckSum) & ")"
                                GetToken = False
                            Else
                                If Mid(Data1, 17, 1) <> "N" Then  '17th char is marker for failed/approved
                                    Dim ErrPos As Integer = InStr(Data1, "$01")
                                    sErrorCode = Mid(Data1, ErrPos + 17, 6)
                                    Dim MsgPos As Integer = InStr(Data1, Chr(28) & "999")
                                    sShortResponse = Mid(Data1, MsgPos + 4, 16)
                                    sLongResponse = Right(Data1, Data1.Length - MsgPos - 19)
                                    GetToken = False
                                Else
                                    Dim TokenPos As Integer = InStr(Data1, Chr(28) & "039")
                                    If TokenPos <> 0 Then    'got something
                                        'successful token will come back here
                                        Dim Token As String
                                        Token = Mid(Data1, TokenPos + 4, 16)
                                        GetToken = True
                                        Dim AVSPos As Integer = InStr(Data1, Chr(28) & "001") 'can be optional
                                        sUniqueID = Token
                                        If AVSPos > 0 Then
                                            If AVSPos + 5 < Data1.Length Then
                                                sLongResponse = Mid(Data1, AVSPos + 4, 2)  'just grab the avs info if available
                                            End If
                                            ' Four more characters, starting 8 after the FS "001"
                                            ' tag, are copied back into sExpirationDate when the
                                            ' payload is long enough.
                                            If AVSPos + 11 < Data1.Length Then
                                                sExpirationDate = Mid(Data1, AVSPos + 8, 4)
                                            End If
                                        End If
                                    Else
                                        GetToken = False
                                        sUniqueID = ""
                                        sShortResponse = "No token returned."
                                    End If
                                End If
                            End If
                        End If

                    Else
                        If Not nwStream.CanRead Then
                            sShortResponse = "Unable to write"
                            GetToken = False
                        ElseIf Not nwStream.CanWrite Then
                            sShortResponse = "Unable to read"
                            GetToken = False
                        End If
                    End If
                Catch ex As Exception
                    sResponse = ex.ToString
                    sShortResponse = "Program Error"
                    GetToken = False
                End Try

            ' Web-service case: calls the live or the test token service proxy, chosen by
            ' bIsTestTransaction. If the call throws, the method waits until 35 seconds after the
            ' request started, then looks up the result by the reference number sent with the
            ' first call.
            Case "Six Card"
                Dim DoIt As Boolean = False
                Dim sRequestTime As DateTime = Now
                Dim SIXCard As New com._3cint.web2pay.Token.Token
                Dim Result As New com._3cint.web2pay.Token.Web2PayResultToken
                Dim SIXCard2 As New com._3cint.web2payuat.Token.Token
                Dim Result2 As New com._3cint.web2payuat.Token.Web2PayResultToken
                Dim sReferenceNumber As String = ""
                Dim bManualEntry As Boolean = False
                If Not String.IsNullOrEmpty(sCardPresent) AndAlso Trim(sCardPresent).Length > 1 Then
                    If "KIM".Contains(Mid(Trim(sCardPresent), 2, 1)) Then
                        bManualEntry = True
                    End If
                End If
                Try
                    'This is where we create the tokens from our service, we will year and second our transaction value which can then be retrieved from our service.
                    ' Give value to unique ID on return
                    If Not String.IsNullOrEmpty(sTrackInformation) AndAlso Left(sTrackInformation, 1) = "M" Then
                        sTrackInformation = ""
                    End If
                    If (Not String.IsNullOrEmpty(sTrackInformation) AndAlso Left(sTrackInformation, 1) <> ";") And Not bManualEntry Then
                        sTrackInformation = ";" & sTrackInformation & "?"
                    End If

                    ' The service receives a 40-character track. Reader data is trimmed and padded
                    ' with spaces to 40, an empty value becomes 40 spaces, and manual data is only
                    ' trimmed.
                    sTrackInformation = Trim(sTrackInformation)
                    If Not String.IsNullOrEmpty(sTrackInformation) Then
                        If Not bManualEntry Then
                            sTrackInformation = sTrackInformation.PadRight(40, " ")
                        End If
                    Else
                        sTrackInformation = Space(40)
                    End If
                    ' For manual entry, the options text is "E[EHandler=" plus the entry-mode
                    ' character, then "HUCB" when sCardPresent starts with "K" and "ASHC" in every
                    ' other case. Example: "KI" gives "E[EHandler=I]HUCB".
                    If bManualEntry Then
                        '  E[EHandler=B]HUCB (secure pad/Ingenico N5) E[EHandler=I]ASHC (secure pad/Ingenico N3)
                        sAdditionalFields = "E[EHandler=" & Mid(Trim(sCardPresent), 2, 1) & "]"
                        If Mid(sCardPresent, 1, 1) = "K" Then
                            sAdditionalFields = sAdditionalFields & "HUCB"
                        ElseIf Mid(sCardPresent, 2, 1) = "I" Then
                            sAdditionalFields = sAdditionalFields & "ASHC"
                        Else
                            sAdditionalFields = sAdditionalFields & "ASHC"
                        End If

                    Else
                        ' Without manual entry, real track data selects "AMSHC" and a blank track
                        ' selects "AKSHTC". A leading "K" in sCardPresent overrides both with
                        ' "HUMCB".
                        If sTrackInformation <> Space(40) Then
                            sAdditionalFields = "AMSHC"
                        Else
                            sAdditionalFields = "AKSHTC"
                        End If
                        If Not String.IsNullOrEmpty(sCardPresent) AndAlso Mid(sCardPresent, 1, 1) = "K" Then
                            sAdditionalFields = "HUMCB"
                        End If
                    End If
                    ' The reference number is the merchant id, the current time as yyyyMMddHHmmss,
                    ' and the ticket. Two calls for the same merchant and ticket within the same
                    ' second therefore share a reference. It is also the key for the recovery
                    ' lookup below.
                    sReferenceNumber = sMerchantID & Now().ToString("yyyyMMddHHmmss") & sTicket
                    SIXCard.Timeout = 40000
                    SIXCard2.Timeout = 40000  'for uat testing
                    ' The keyed CreateToken call is used when the options text contains "KRP" or
                    ' "AKSHTC". Of the values built above, only the blank-track one matches, so
                    ' every other path goes through CreateTokenCardRead with the track.
                    If Not sAdditionalFields.Contains("KRP") And Not sAdditionalFields.Contains("AKSHTC") Then
                        If Not bIsTestTransaction Then
                            Result = SIXCard.CreateTokenCardRead(sMerchantID, sAPIPassword, "", "", sTrackInformation, "", "", "", "", "", "", sReferenceNumber, sTicket, iDeviceID.ToString(), True, sAdditionalFields)
                        Else
                            Result2 = SIXCard2.CreateTokenCardRead(sMerchantID, sAPIPassword, "", "", sTrackInformation, "", "", "", "", "", "", sReferenceNumber, sTicket, iDeviceID.ToString(), True, sAdditionalFields)
                        End If
                    Else
                        If Not bIsTestTransaction Then
                            ' The expiration date's two halves are swapped: "1225" becomes "2512".
                            Result = SIXCard.CreateToken(sMerchantID, sAPIPassword, "", "", sCardNumber, Right(sExpirationDate, 2) & Left(sExpirationDate, 2), "", "", "", "", "", "", "", "", sReferenceNumber, sTicket, iDeviceID.ToString(), True, sAdditionalFields)

                        Else
                            Result2 = SIXCard2.CreateToken(sMerchantID, sAPIPassword, "", "", sCardNumber, Right(sExpirationDate, 2) & Left(sExpirationDate, 2), "", "", "", "", "", "", "", "", sReferenceNumber, sTicket, iDeviceID.ToString(), True, sAdditionalFields)
                        End If
                    End If


                    ' Return code 0 means success, and the token goes to sUniqueID. Any other code
                    ' puts the service's text into both sShortResponse and sResponse.
                    If Not bIsTestTransaction Then
                        If Result.ReturnCode = 0 Then
                            sShortResponse = Result.ReturnText
                            sUniqueID = Result.TokenNo
                            GetToken = True
                        Else
                            sShortResponse = Result.ReturnText
                            sResponse = Result.ReturnText
                            GetToken = False
                        End If
                    Else
                        If Result2.ReturnCode = 0 Then
                            sShortResponse = Result2.ReturnText
                            sUniqueID = Result2.TokenNo
                            GetToken = True
                        Else
                            sShortResponse = Result2.ReturnText
                            sResponse = Result2.ReturnText
                            GetToken = False
                        End If
                    End If


                Catch ex As Exception
                    ' DoIt marks that the outcome is unknown, which triggers the lookup below. A
                    ' normal non-zero return code does not set it.
                    DoIt = True
                    sResponse = ex.ToString
                    sShortResponse = "Communication error"
                    GetToken = False
                End Try

                If DoIt Then
                    ' The thread sleeps in 10 ms steps until 35 seconds after sRequestTime. A call
                    ' that failed quickly therefore waits out the rest of that period before the
                    ' lookup.
                    Do While sRequestTime.AddSeconds(35) > Now
                        Thread.Sleep(10)
                    Loop
                    'Retrieve the result again

                    Dim Result_GetToken As New com._3cint.web2pay.Token.Web2PayResultToken
                    Dim Result_GetToken2 As New com._3cint.web2payuat.Token.Web2PayResultToken
                    Try
                        SIXCard.Timeout = 45000
                        SIXCard2.Timeout = 45000
                        If Not bIsTestTransaction Then
                            ' The lookup sends the same merchant, password, reference number and
                            ' options text as the first call, with a longer 45000 ms timeout.
                            Result_GetToken = SIXCard.GetToken(sMerchantID, sAPIPassword, "", sReferenceNumber, sAdditionalFields)
                        Else
                            Result_GetToken2 = SIXCard2.GetToken(sMerchantID, sAPIPassword, "", sReferenceNumber, sAdditionalFields)
                        End If

                        ' On this recovery path a found token is returned in sResponse, not
                        ' sUniqueID.
                        If Not bIsTestTransaction Then
                            If Result_GetToken.ReturnCode = 0 Then
                                sShortResponse = Result_GetToken.ReturnText
                                sResponse = Result_GetToken.TokenNo
                                GetToken = True
                            Else
                                sShortResponse = Result_GetToken.ReturnText
                                sResponse = Result_GetToken.ReturnText
                                GetToken = False
                            End If
                        Else
                            If Result_GetToken2.ReturnCode = 0 Then
                                sShortResponse = Result_GetToken2.ReturnText
                                sResponse = Result_GetToken2.TokenNo
                                GetToken = True
                            Else
                                sShortResponse = Result_GetToken2.ReturnText
                                sResponse = Result_GetToken2.ReturnText
                                GetToken = False
                            End If
                        End If

                    Catch ex As Exception
                        sResponse = ex.ToString
                        sShortResponse = "Communication error"
                        GetToken = False
                    End Try
                End If

            Case Else
                GetToken = False
                'No processor

        End Select

        ' Only the cases that connected have a NetworkStream to close. tcpConn is closed whether
        ' or not it was ever connected.
        If Not nwStream Is Nothing Then
            nwStream.Close()
            nwStream = Nothing
        End If
        If Not tcpConn Is Nothing Then
            tcpConn.Close()
            tcpConn = Nothing
        End If

    End Function

    ''' <summary>
    ''' Manages a stored token through the live or test web-service proxy, chosen by
    ''' bIsTestTransaction; only the web-service prefix is handled. On return code 0, sUniqueID
    ''' receives the TokenNo from the reply. Any other code, or an exception, returns False with the
    ''' text in sShortResponse and sResponse.
    ''' </summary>
    Public Function DeleteToken(ByVal sProcessor As String, ByVal sHostIPAddress As String, ByVal iPortNumber As Integer, ByVal sMerchantID As String, ByVal sAPISerialNumber As String, ByVal sAPIPassword As String, ByVal sZIPCode As String, ByRef sCardNumber As String, ByRef sTrackInformation As String, ByRef sExpirationDate As String, ByRef sName As String, ByRef sTicket As String, ByRef sInvoice As String, ByRef sCardPresent As String, ByRef sClerk As String, ByVal sCustomerZIP As String, ByRef sCVV2 As String, ByRef sAddress As String, ByRef sResponse As String, ByRef sErrorCode As String, ByRef sShortResponse As String, ByRef sLongResponse As String, ByRef sUniqueID As String, ByVal sTerminalId As String, ByVal sLocationCode As String, ByVal sChainCode As String, ByVal bIsTestTransaction As Boolean, ByVal iDeviceID As Integer) As Boolean
        Dim sPrimaryProcessor As String = String.Empty
        Dim sProcessorToUse As String = String.Empty
        Dim sStartTime As DateTime = Now
        Dim nwStream As Net.Sockets.NetworkStream = Nothing
        Dim tcpConn As New TcpClient
        Dim iPos As Integer

        'Check for special processor
        If sProcessor.Contains("/") Then
            iPos = sProcessor.IndexOf("/")
            sPrimaryProcessor = Mid(sProcessor, 1, iPos)
            If sProcessor.Length > iPos Then
                sProcessorToUse = Right(sProcessor, sProcessor.Length - iPos - 1)
            End If
        End If
        Select Case sPrimaryProcessor
            Case String.Empty
                sShortResponse = "No Processor"
                DeleteToken = False
            Case "Six Card"
                Dim DoIt As Boolean = False
                Dim sRequestTime As DateTime = Now

                Dim SIXCard As New com._3cint.web2pay.Token.Token
                Dim Result As New com._3cint.web2pay.Token.Web2PayResultToken

                Dim SIXCard2 As New com._3cint.web2payuat.Token.Token
                Dim Result2 As New com._3cint.web2payuat.Token.Web2PayResultToken

                Dim sReferenceNumber As String = ""
                Dim bManualEntry As Boolean = False
                If Not String.IsNullOrEmpty(sCardPresent) AndAlso Trim(sCardPresent).Length > 1 Then
                    If "IM".Contains(Mid(Trim(sCardPresent), 2, 1)) Then
                        bManualEntry = True
                    End If
                End If
                Try
                    ' ManageToken receives the card number and expiration date exactly as given,
                    ' without the half-swap GetToken applies, plus an empty reference number and a
                    ' False flag.
                    If Not bIsTestTransaction Then
                        Result = SIXCard.ManageToken(sMerchantID, sAPIPassword, sCardNumber, sExpirationDate, "", "", "", "", "", "", "", "", "", "", sReferenceNumber, sTicket, iDeviceID.ToString(), False, "")

                    Else
                        Result2 = SIXCard2.ManageToken(sMerchantID, sAPIPassword, sCardNumber, sExpirationDate, "", "", "", "", "", "", "", "", "", "", sReferenceNumber, sTicket, iDeviceID.ToString(), False, "")

                    End If

                    If Not bIsTestTransaction Then
                        If Result.ReturnCode = 0 Then
                            sShortResponse = Result.ReturnText
                            sUniqueID = Result.TokenNo
                            DeleteToken = True
                        Else
                            sShortResponse = Result.ReturnText
                            sResponse = Result.ReturnText
                            DeleteToken = False
                        End If
                    Else
                        If Result2.ReturnCode = 0 Then
                            sShortResponse = Result2.ReturnText
                            sUniqueID = Result2.TokenNo
                            DeleteToken = True
                        Else
                            sShortResponse = Result2.ReturnText
                            sResponse = Result2.ReturnText
                            DeleteToken = False
                        End If
                    End If

                Catch ex As Exception
                    ' Exceptions are reported as a communication error; no delayed lookup follows
                    ' here.
                    DoIt = True
                    sResponse = ex.ToString
                    sShortResponse = "Communication error"
                    DeleteToken = False
                End Try


            Case Else
                DeleteToken = False
                'No processor
        End Select

        If Not nwStream Is Nothing Then
            nwStream.Close()
            nwStream = Nothing
        End If
        If Not tcpConn Is Nothing Then
            tcpConn.Close()
            tcpConn = Nothing
        End If

    End Function

    ''' <summary>
    ''' Exchanges an authorisation token and a client GUID for an access token using command "CE"
    ''' over a plain socket. Framing, the retry loop and the reply checks match GetToken's
    ''' plain-socket case. The access token comes back in sAccessToken.
    ''' </summary>
    Public Function GetAccessToken(ByVal sProcessor As String, ByVal sHostIPAddress As String, ByVal iPortNumber As Integer, ByVal sClientGUID As String, ByVal sAuthToken As String, ByRef sTicket As String, ByRef sInvoice As String, ByRef sResponse As String, ByRef sErrorCode As String, ByRef sShortResponse As String, ByRef sLongResponse As String, ByRef sAccessToken As String) As Boolean
        Dim sPrimaryProcessor As String = String.Empty
        Dim sProcessorToUse As String = String.Empty
        Dim sCommand As String = "CE"
        Dim s As String
        Dim sString2 As String
        Dim sString3 As String
        Dim nwStream As Net.Sockets.NetworkStream = Nothing
        Dim iTime As Integer = 0
        Dim iTimeTotal As Integer = 0

        Dim tcpConn As New TcpClient
        Dim iPos As Integer

        'Check for special processor
        If sProcessor.Contains("/") Then
            iPos = sProcessor.IndexOf("/")
            sPrimaryProcessor = Mid(sProcessor, 1, iPos)
            If sProcessor.Length > iPos Then
                sProcessorToUse = Right(sProcessor, sProcessor.Length - iPos - 1)
            End If
        End If
        Select Case sPrimaryProcessor
            Case String.Empty
                sResponse = "No Processor"
                sShortResponse = "No Processor"
                GetAccessToken = False
            Case "Shift4P2PE", "Shift4EMV"
                Try

                    ' The header matches GetToken's plain-socket header: "$0", the command, the
                    ' ticket padded to 12, fixed filler, and the invoice zero-padded to 10.
                    s = "$0" & sCommand & sTicket.PadRight(12, " ") & "N00000000000000000000000000000" & sInvoice.PadLeft(10, "0")

                    sString2 = Chr(28) & "000" & "BRAMEVEX:Net:2.0.1"
                    ' Field 095 is the auth token padded with spaces to 51 characters, followed
                    ' directly by the client GUID. The GUID therefore starts at offset 51 of the
                    ' value for tokens up to 51 characters.
                    sString3 = Chr(28) & "095" & sAuthToken.PadRight(51, " ") & sClientGUID
                    s = s & sString2 & sString3

                    ' Calculate LRC
                    Dim is4checkvalue As Integer = 0
                    For iSpace = 1 To s.Length
                        is4checkvalue = is4checkvalue Xor Asc(Mid(s, iSpace, 1))
                    Next
                    s = Chr(2) & s & Chr(3) & Chr(is4checkvalue)

                    tcpConn.Connect(sHostIPAddress, iPortNumber)
                    nwStream = tcpConn.GetStream()

                    If nwStream.CanWrite And nwStream.CanRead Then
                        Dim loctries As Integer = 1
                        Dim GetGoing As Boolean = False

                        ' Same three-attempt loop as GetToken's plain-socket case: a 65000 ms
                        ' shared budget, with resends only while the total is under 59000 ms.
                        Do While loctries <= 3 And Not GetGoing And iTimeTotal < 65000
                            iTime = 0
                            If iTimeTotal < 59000 Then
                                Dim data() As Byte

                                data = System.Text.Encoding.ASCII.GetBytes(s)
                                nwStream.Write(data, 0, data.Length)
                            End If
                            Do Until nwStream.DataAvailable Or iTime >= _Timeout
                                Thread.Sleep(100)
                                iTime = iTime + 100
                                iTimeTotal = iTimeTotal + 100
                            Loop

                            If iTime < _Timeout Then
                                GetGoing = True
                            Else
                                loctries = loctries + 1
                            End If
                        Loop
                        If Not GetGoing Then
                            sResponse = "Timeout in token exchange"
                            sShortResponse = "Timeout"
                            GetAccessToken = False
                        Else

                            Dim messageData(tcpConn.ReceiveBufferSize) As Byte
                            nwStream.Read(messageData, 0, tcpConn.ReceiveBufferSize)

                            Dim readBuffer As String = Encoding.ASCII.GetString(messageData)
                            ' Same cutting and LRC check as GetToken: STX stripped, ETX folded
                            ' into the checksum.
                            Dim ETXPos As Integer = InStr(readBuffer, Chr(3))
                            Dim Result As String = Mid(readBuffer, 1, ETXPos + 1)
                            Dim LRC1 As String = Right(Result, 1)
                            Dim Data1 As String = Mid(Result, 2, Result.Length - 3)  'starts at 2   no CTL SOT or ETX
                            Dim CheckSum As Integer = 0

                            For i = 1 To Data1.Length
                                CheckSum = CheckSum Xor Asc(Mid(Data1, i, 1))
                            Next
                            CheckSum = CheckSum Xor 3  'ETX
                            If LRC1 <> Chr(CheckSum) Then
                                sShortResponse = "Bad LRC in response (" & LRC1 & ") (" & Chr(CheckSum) & ")"
                                GetAccessToken = False
                            Else
                                If Mid(Data1, 17, 1) <> "N" Then  '17th char is marker for failed/approved
                                    Dim ErrPos As Integer = InStr(Data1, "$01")
                                    sErrorCode = Mid(Data1, ErrPos + 17, 6)
                                    Dim MsgPos As Integer = InStr(Data1, Chr(28) & "999")
                                    sShortResponse = Mid(Data1, MsgPos + 4, 16)
                                    sLongResponse = Right(Data1, Data1.Length - MsgPos - 19)
                                    ' On failure the short message is copied into sResponse as
                                    ' well.
                                    sResponse = sShortResponse
                                    GetAccessToken = False
                                Else
                                    Dim TokenPos As Integer = InStr(Data1, Chr(28) & "094")
                                    ' The access token is everything after the FS "094" tag up to
                                    ' the end of the payload, and the length test requires at
                                    ' least two characters there. Example: a payload of length 20
                                    ' with the tag at 15 passes (20 > 19), and Right(Data1, 2)
                                    ' gives characters 19–20.
                                    If TokenPos <> 0 AndAlso Data1.Length > TokenPos + 4 Then    'got something
                                        GetAccessToken = True
                                        sAccessToken = Right(Data1, Data1.Length - TokenPos - 3)
                                    Else
                                        GetAccessToken = False
                                        sAccessToken = ""
                                        sShortResponse = "No access token returned."
                                        sResponse = "No error, but no access token returned."
                                    End If
                                End If
                            End If
                        End If

                    Else
                        If Not nwStream.CanRead Then
                            sShortResponse = "Unable to write"
                            sResponse = "Unable to write"
                            GetAccessToken = False
                        ElseIf Not nwStream.CanWrite Then
                            sResponse = "Unable to read"
                            sShortResponse = "Unable to read"
                            GetAccessToken = False
                        End If
                    End If
                Catch ex As Exception
                    sResponse = ex.ToString
                    sShortResponse = "Program Error"
                    GetAccessToken = False
                End Try


            Case Else
                GetAccessToken = False
                'No processor
        End Select

        If Not nwStream Is Nothing Then
            nwStream.Close()
            nwStream = Nothing
        End If
        If Not tcpConn Is Nothing Then
            tcpConn.Close()
            tcpConn = Nothing
        End If

    End Function

    ''' <summary>
    ''' Requests a token with command "CD" over a plain socket. It uses GetToken's plain-socket
    ''' layout, but the expiration date is replaced by four spaces and field 023 lists an extra
    ''' option. The token is read from field 086 at a different offset and returned in sUniqueID.
    ''' Only the first label of the plain-socket pair is accepted here.
    ''' </summary>
    Public Function GetMetaToken(ByVal sProcessor As String, ByVal sHostIPAddress As String, ByVal iPortNumber As Integer, ByVal sMerchantID As String, ByVal sPassword As String, ByVal sZIPCode As String, ByRef sTrackInformation As String, ByRef sName As String, ByRef sTicket As String, ByRef sInvoice As String, ByRef sCardPresent As String, ByRef sClerk As String, ByRef sResponse As String, ByRef sErrorCode As String, ByRef sShortResponse As String, ByRef sLongResponse As String, ByRef sUniqueID As String, ByVal sTerminalId As String, ByVal sLocationCode As String, ByVal sChainCode As String, ByVal iDeviceID As Integer, Optional ByVal sShift4AccessToken As String = "", Optional ByVal sCertificateLocation As String = "LocalMachine") As Boolean
        Dim sPrimaryProcessor As String = String.Empty
        Dim sProcessorToUse As String = String.Empty
        Dim sCommand As String = "CD"
        Dim s As String
        Dim sString1 As String
        Dim sString2 As String
        Dim sString3 As String
        Dim sString4 As String
        Dim sString5 As String
        Dim sString6 As String = ""
        Dim sString7 As String
        Dim sStartTime As DateTime = Now
        Dim sEchoCardPresent As String = "B"
        Dim sProcessType As String = "C"
        Dim sDate As String
        Dim sTime As String
        Dim sStAX_SerialNumber As String
        Dim nwStream As Net.Sockets.NetworkStream = Nothing
        Dim iTime As Integer = 0
        Dim iTimeTotal As Integer = 0

        Dim tcpConn As New TcpClient
        Dim iPos As Integer

        'Check for special processor
        If sProcessor.Contains("/") Then
            iPos = sProcessor.IndexOf("/")
            sPrimaryProcessor = Mid(sProcessor, 1, iPos)
            If sProcessor.Length > iPos Then
                sProcessorToUse = Right(sProcessor, sProcessor.Length - iPos - 1)
            End If
        End If
        Select Case sPrimaryProcessor
            Case String.Empty
                sShortResponse = "No Processor"
                GetMetaToken = False

            Case "Shift4P2PE"
                Try
                    sEchoCardPresent = " "   'yes it is a space, not TAB here

                    If Mid(sTrackInformation, 1, 1) = "M" Then
                        sProcessType = "M"
                        If sTrackInformation = "M" Then
                            sTrackInformation = ""
                        End If
                    Else
                        sProcessType = " "
                    End If
                    sStAX_SerialNumber = "00000000000000"

                    sDate = Month(sStartTime).ToString("00") & sStartTime.Day.ToString("00") & Mid(Year(sStartTime).ToString("0000"), 3, 2)
                    sTime = Hour(sStartTime).ToString("00") & Minute(sStartTime).ToString("00") & Second(sStartTime).ToString("00")

                    sString1 = "$0" & sCommand & sTicket.PadRight(12, " ") & "N00000000000000000000000000000" & sInvoice.PadLeft(10, "0")

                    sString2 = Chr(28) & "000" & "BRAMEVEX:Net:2.0.1"
                    If sCardPresent.Length = 1 Then
                        ' Four spaces stand in for the expiration date so that the later parts of
                        ' field 001 keep their offsets.
                        sString3 = Chr(28) & "001" & "CC" & sProcessType & Left(sCardPresent, 1) & "    " & sClerk & sDate & sTime & sEchoCardPresent & sStAX_SerialNumber & "00000000000000           " & sTrackInformation  'pad temp
                    Else
                        sString3 = Chr(28) & "001" & "CC" & sProcessType & Left(sCardPresent, 1) & "    " & sClerk & sDate & sTime & sEchoCardPresent & sStAX_SerialNumber & "00000000000000           "   'pad temp
                    End If
                    sString4 = ""
                    sString7 = ""

                    If sPrimaryProcessor = "Shift4EMV" Then
                        sString5 = Chr(28) & "018" & sTerminalId
                    Else
                        sString5 = ""
                    End If
                    ' Field 023 lists two options, separated by a comma.
                    sString6 = Chr(28) & "023" & "ALLDATA,ENHANCEDRECEIPTS"
                    Dim sAdditionalInfo As String = ""
                    'CardPresent base code plus number of entry mode, then 4-digit track length, 0000 if empty
                    If sCardPresent.Length > 1 Then
                        sAdditionalInfo = Chr(28) & "076" & "0" & Mid(sCardPresent, 2, 1) & sTrackInformation.Length.ToString().PadLeft(4, "0") & sTrackInformation
                    End If
                    Dim sAccessToken As String = ""
                    sAccessToken = Chr(28) & "094" & sShift4AccessToken
                    s = sString1 & sString2 & sString3 & sString4 & sString7 & sString5 & sString6 & sAdditionalInfo & sAccessToken

                    ' Calculate LRC
                    Dim is4checkvalue As Integer = 0
                    For iSpace = 1 To s.Length
                        is4checkvalue = is4checkvalue Xor Asc(Mid(s, iSpace, 1))
                    Next
                    s = Chr(2) & s & Chr(3) & Chr(is4checkvalue)

                    tcpConn.Connect(sHostIPAddress, iPortNumber)
                    nwStream = tcpConn.GetStream()

                    If nwStream.CanWrite And nwStream.CanRead Then
                        Dim loctries As Integer = 1
                        Dim GetGoing As Boolean = False

                        ' Same three-attempt loop and timing budget as GetToken's plain-socket
                        ' case.
                        Do While loctries <= 3 And Not GetGoing And iTimeTotal < 65000
                            iTime = 0
                            If iTimeTotal < 59000 Then
                                Dim data() As Byte

                                data = System.Text.Encoding.ASCII.GetBytes(s)
                                nwStream.Write(data, 0, data.Length)
                            End If
                            Do Until nwStream.DataAvailable Or iTime >= _Timeout
                                Thread.Sleep(100)
                                iTime = iTime + 100
                                iTimeTotal = iTimeTotal + 100
                            Loop

                            If iTime < _Timeout Then
                                GetGoing = True
                            Else
                                loctries = loctries + 1
                            End If
                        Loop
                        If Not GetGoing Then
                            sShortResponse = "Timeout"
                            GetMetaToken = False
                        Else

                            Dim messageData(tcpConn.ReceiveBufferSize) As Byte
                            nwStream.Read(messageData, 0, tcpConn.ReceiveBufferSize)
                            ' messageData contains the received bytes.

                            Dim readBuffer As String = Encoding.ASCII.GetString(messageData)
                            ' Same cutting and LRC check as the other framed replies.
                            Dim ETXPos As Integer = InStr(readBuffer, Chr(3))
                            Dim Result As String = Mid(readBuffer, 1, ETXPos + 1)
                            Dim LRC1 As String = Right(Result, 1)
                            Dim Data1 As String = Mid(Result, 2, Result.Length - 3)  'starts at 2   no CTL SOT or ETX
                            Dim CheckSum As Integer = 0

                            For i = 1 To Data1.Length
                                CheckSum = CheckSum Xor Asc(Mid(Data1, i, 1))
                            Next
                            CheckSum = CheckSum Xor 3  'ETX
                            If LRC1 <> Chr(CheckSum) Then
                                sShortResponse = "Bad LRC in response (" & LRC1 & ") (" & Chr(CheckSum) & ")"
                                GetMetaToken = False
                            Else
                                If Mid(Data1, 17, 1) <> "N" Then  '17th char is marker for failed/approved
                                    Dim ErrPos As Integer = InStr(Data1, "$01")
                                    sErrorCode = Mid(Data1, ErrPos + 17, 6)
                                    Dim MsgPos As Integer = InStr(Data1, Chr(28) & "999")
                                    sShortResponse = Mid(Data1, MsgPos + 4, 16)
                                    sLongResponse = Right(Data1, Data1.Length - MsgPos - 19)
                                    GetMetaToken = False
                                Else
                                    ' The token is the 16 characters starting six after the start
                                    ' of the FS "086" tag, so two characters after the
                                    ' four-character tag are skipped.
                                    Dim TokenPos As Integer = InStr(Data1, Chr(28) & "086")  '(072 for cardholder)
                                    If TokenPos <> 0 Then    'got something
                                        'successful token will come back here
                                        Dim Token As String
                                        Token = Mid(Data1, TokenPos + 6, 16)
                                        GetMetaToken = True
                                        Dim AVSPos As Integer = InStr(Data1, Chr(28) & "001") 'can be optional
                                        sUniqueID = Token
                                        If AVSPos > 0 Then
                                            If AVSPos + 5 < Data1.Length Then
                                                sLongResponse = Mid(Data1, AVSPos + 4, 2)  'just grab the avs info if available
                                            End If
                                        End If
                                    Else
                                        GetMetaToken = False
                                        sUniqueID = ""
                                        sShortResponse = "No token returned."
                                    End If
                                End If
                            End If
                        End If

                    Else
                        If Not nwStream.CanRead Then
                            sShortResponse = "Unable to write"
                            GetMetaToken = False
                        ElseIf Not nwStream.CanWrite Then
                            sShortResponse = "Unable to read"
                            GetMetaToken = False
                        End If
                    End If
                Catch ex As Exception
                    sResponse = ex.ToString
                    sShortResponse = "Program Error"
                    GetMetaToken = False
                End Try

            Case Else
                GetMetaToken = False
                'No processor

        End Select

        If Not nwStream Is Nothing Then
            nwStream.Close()
            nwStream = Nothing
        End If
        If Not tcpConn Is Nothing Then
            tcpConn.Close()
            tcpConn = Nothing
        End If

    End Function

    ''' <summary>
    ''' Asks a terminal to cancel by sending a short field message over client-authenticated TLS. It
    ''' then registers the device id in the shared sCancelDevices, so that a CardRead waiting on the
    ''' same device stops. The prefix is upper-cased before matching, so any casing of the label
    ''' works. Cancel returns True once the message is written; no reply is read.
    ''' </summary>
    Public Function Cancel(ByVal sProcessor As String, ByVal sHostIPAddress As String, ByVal iPortNumber As Integer, ByVal sClientGUID As String, ByVal sAuthToken As String, ByVal iDeviceID As Integer, ByRef sResponse As String, ByRef sErrorCode As String, ByRef sShortResponse As String, ByRef sLongResponse As String, ByRef sAccessToken As String) As Boolean
        Dim sPrimaryProcessor As String = String.Empty
        Dim sProcessorToUse As String = String.Empty
        Dim sStartTime As DateTime = Now
        Dim nwStream As Net.Sockets.NetworkStream = Nothing
        Dim sslStream As SslStream = Nothing
        Dim tcpConn As New TcpClient
        Dim Authenticated As Boolean = True
        Dim iPos As Integer

        'Check for special processor
        If sProcessor.Contains("/") Then
            iPos = sProcessor.IndexOf("/")
            sPrimaryProcessor = Mid(sProcessor, 1, iPos).ToUpper()
            If sProcessor.Length > iPos Then
                sProcessorToUse = Right(sProcessor, sProcessor.Length - iPos - 1)
            End If
        End If
        Select Case sPrimaryProcessor
            Case String.Empty
                sResponse = "No Processor"
                sShortResponse = "No Processor"
                Cancel = False
            Case "ELAVONEMV"
                Try
                    ' Sets the process-wide default for later HttpWebRequest connections; the
                    ' SslStream protocol comes from the AuthenticateAsClient argument.
                    System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                    Dim store As X509Store = New System.Security.Cryptography.X509Certificates.X509Store(StoreName.My, StoreLocation.LocalMachine)

                    tcpConn.Connect(sHostIPAddress, iPortNumber)
                    Dim elavonQueryField As String
                    nwStream = tcpConn.GetStream()
                    ' The server certificate must have no policy errors, a subject containing a
                    ' fixed word, and an expiry after now. The selection callback supplies the
                    ' client certificate, found by subject name in the LocalMachine My store.
                    sslStream = New SslStream(nwStream, False, New RemoteCertificateValidationCallback(AddressOf ValidateServerCertificateElavon), New LocalCertificateSelectionCallback(AddressOf GetLocalCertificateIngenico))

                    Try
                        sslStream.AuthenticateAsClient(sHostIPAddress, store.Certificates, SslProtocols.Tls12, False)
                    Catch e As Exception
                        Authenticated = False
                    End Try

                    ' A failed handshake or an unusable stream skips the send without setting any
                    ' output, so Cancel returns False with no message.
                    If Authenticated AndAlso sslStream.CanRead And sslStream.CanWrite Then
                        Dim CRLF As String = vbCrLf
                        Dim Quit As String
                        Quit = Chr(4)
                        ' Message format: one "number,value" pair per line, each ending in CRLF,
                        ' with EOT (Chr(4)) closing the message. Here field 0001 is 80, and the
                        ' date and time fields carry MMddyy and HHmmss.
                        elavonQueryField = "0001,80" & CRLF
                        elavonQueryField = elavonQueryField & "0007,9999" & CRLF
                        elavonQueryField = elavonQueryField & "0013," & sStartTime.ToString("MMddyy") & CRLF
                        elavonQueryField = elavonQueryField & "0014," & sStartTime.ToString("HHmmss") & CRLF
                        elavonQueryField = elavonQueryField & Quit
                        Dim data() As Byte

                        data = System.Text.Encoding.ASCII.GetBytes(elavonQueryField)
                        sslStream.Write(data, 0, data.Length)
                        Cancel = True
                        ' The entry is added after the write, under the lock. Cancelling the same
                        ' device twice leaves two entries, and a single Replace in CardRead
                        ' removes both.
                        SyncLock CancelLock
                            sCancelDevices = sCancelDevices & "/" & iDeviceID.ToString() & "/"
                        End SyncLock
                    End If
                Catch ex As Exception
                    sResponse = ex.Message
                    sShortResponse = "Error"
                    Cancel = False
                End Try

            Case Else
                Cancel = False
                'No processor
        End Select

        If Not sslStream Is Nothing Then
            sslStream.Close()
            sslStream = Nothing
        End If
        If Not nwStream Is Nothing Then
            nwStream.Close()
            nwStream = Nothing
        End If
        If Not tcpConn Is Nothing Then
            tcpConn.Close()
            tcpConn = Nothing
        End If

    End Function

    ''' <summary>
    ''' Asks a terminal to read a card over client-authenticated TLS and returns the tracks it
    ''' reports in sTrack1 and sTrack2. It polls for up to 120000 ms of counted passes. It stops
    ''' early when Cancel registers this device id in sCancelDevices.
    ''' </summary>
    Public Function CardRead(ByVal sProcessor As String, ByVal sHostIPAddress As String, ByVal iPortNumber As Integer, ByVal sClientGUID As String, ByVal sAuthToken As String, ByVal iDeviceID As Integer, ByVal sTerminalID As String, ByVal sClerk As String, ByRef sLocationCode As String, ByVal sChainCode As String, ByRef sResponse As String, ByRef sShortResponse As String, ByRef sTrack1 As String, ByRef sTrack2 As String, ByRef sTrack3 As String, ByRef sAccessToken As String) As Boolean
        Dim sPrimaryProcessor As String = String.Empty
        Dim sProcessorToUse As String = String.Empty
        Dim sStartTime As DateTime = Now
        Dim nwStream As Net.Sockets.NetworkStream = Nothing
        Dim sslStream As SslStream = Nothing
        Dim tcpConn As New TcpClient
        Dim Authenticated As Boolean = True
        Dim iPos As Integer

        'Check for special processor
        If sProcessor.Contains("/") Then
            iPos = sProcessor.IndexOf("/")
            sPrimaryProcessor = Mid(sProcessor, 1, iPos).ToUpper()
            If sProcessor.Length > iPos Then
                sProcessorToUse = Right(sProcessor, sProcessor.Length - iPos - 1)
            End If
        End If
        Select Case sPrimaryProcessor
            Case String.Empty
                sResponse = "No Processor"
                sShortResponse = "No Processor"
                CardRead = False
            Case "ELAVONEMV"
                Try
                    SyncLock CancelLock 'a cancel sent while no card read was pending is stale
                        ' Replace removes every occurrence of "/id/". Wrapping ids in slashes
                        ' keeps device 1 from matching inside "/12/".
                        sCancelDevices = sCancelDevices.Replace("/" & iDeviceID.ToString() & "/", "")
                    End SyncLock
                    System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                    Dim store As X509Store = New System.Security.Cryptography.X509Certificates.X509Store(StoreName.My, StoreLocation.LocalMachine)

                    tcpConn.Connect(sHostIPAddress, iPortNumber)
                    Dim elavonQueryField As String
                    nwStream = tcpConn.GetStream()
                    sslStream = New SslStream(nwStream, False, New RemoteCertificateValidationCallback(AddressOf ValidateServerCertificateElavon), New LocalCertificateSelectionCallback(AddressOf GetLocalCertificateIngenico))

                    Try
                        sslStream.AuthenticateAsClient(sHostIPAddress, store.Certificates, SslProtocols.Tls12, False)
                    Catch e As Exception
                        Authenticated = False
                    End Try

                    If Authenticated AndAlso sslStream.CanRead And sslStream.CanWrite Then
                        Dim CRLF As String = vbCrLf
                        Dim Quit As String
                        Quit = Chr(4)
                        ' Same line format as Cancel. Field 0001 is 24 and the amount is 0.00.
                        ' Field 0007 carries date and time together as MMddyyHHmmss, followed by
                        ' the terminal, clerk, location and chain values.
                        elavonQueryField = "0001,24" & CRLF
                        elavonQueryField = elavonQueryField & "0002,0.00" & CRLF
                        elavonQueryField = elavonQueryField & "0007," & sStartTime.ToString("MMddyy") & sStartTime.ToString("HHmmss") & CRLF
                        elavonQueryField = elavonQueryField & "0011,35" & CRLF
                        elavonQueryField = elavonQueryField & "0013," & sStartTime.ToString("MMddyy") & CRLF
                        elavonQueryField = elavonQueryField & "0014," & sStartTime.ToString("HHmmss") & CRLF
                        elavonQueryField = elavonQueryField & "0109," & sTerminalID & CRLF
                        elavonQueryField = elavonQueryField & "0110," & sClerk & CRLF
                        elavonQueryField = elavonQueryField & "0115,050" & CRLF
                        elavonQueryField = elavonQueryField & "1008,ID:" & CRLF
                        elavonQueryField = elavonQueryField & "8002," & sLocationCode & CRLF
                        elavonQueryField = elavonQueryField & "8006," & sChainCode & CRLF
                        elavonQueryField = elavonQueryField & Quit
                        Dim data() As Byte
                        Dim readBuffer As String
                        data = System.Text.Encoding.ASCII.GetBytes(elavonQueryField)
                        sslStream.Write(data, 0, data.Length)
                        Dim counter As Integer = 0
                        Dim GoodData As Boolean = False
                        Dim messageData(tcpConn.ReceiveBufferSize) As Byte
                        ' The loop runs while the counter is under 120000, no final reply has been
                        ' seen, and no cancel for this device is registered. Each pass adds 100 to
                        ' the counter and makes one Read. Read blocks until data or end of stream,
                        ' so time spent inside Read is not counted.
                        While counter < 2 * 60 * 1000 And Not GoodData And Not sCancelDevices.Contains("/" & iDeviceID.ToString() & "/")
                            If sslStream.Read(messageData, 0, tcpConn.ReceiveBufferSize) <> 0 Then
                                ' Trim removes only spaces; values are found by searching, so the
                                ' NUL padding after the reply does not affect them.
                                readBuffer = Trim(System.Text.Encoding.ASCII.GetString(messageData))
                                ' Only replies echoing field 0001 as 24 are considered; any other
                                ' reply is ignored and reading continues. Field 1003 then decides
                                ' the outcome: 47 parses tracks, 208 reports the terminal's field
                                ' 1010 text, and any other value gives "Invalid Card". All three
                                ' end the loop.
                                If ParseElavonTerminalResponse(readBuffer, "0001") = "24" Then
                                    If ParseElavonTerminalResponse(readBuffer, "1003") = "47" Then 'good read
                                        GoodData = True
                                        Dim sInfo As String = ParseElavonTerminalResponse(readBuffer, "0003")
                                        Dim iTrack As Integer = 1
                                        ' Field 0003 holds the tracks separated by form feed
                                        ' (Chr(12)). Example "AAA<FF>BBB<FF>CCC": pass one sets
                                        ' sTrack1 to "AAA" and leaves "BBB<FF>CCC"; pass two sets
                                        ' sTrack2 to "BBB" and clears sInfo. With a single
                                        ' separator, as in "AAA<FF>BBB", only sTrack1 is set. With
                                        ' no separator, neither track is set.
                                        Do While sInfo.Contains(Chr(12))
                                            Select Case iTrack
                                                Case 1
                                                    sTrack1 = Split(sInfo, Chr(12))(0)
                                                    sInfo = Split(sInfo, Chr(12), 2)(1)
                                                    iTrack = 2
                                                Case 2
                                                    sTrack2 = Split(sInfo, Chr(12))(0)
                                                    sInfo = String.Empty
                                            End Select
                                        Loop
                                        ' Success requires a non-empty track 1; otherwise the
                                        ' terminal's field 1010 text is reported.
                                        If Not String.IsNullOrEmpty(sTrack1) Then 'or sTrack2 increase check number later
                                            CardRead = True
                                        Else
                                            CardRead = False
                                            sResponse = ParseElavonTerminalResponse(readBuffer, "1010")
                                            sShortResponse = sResponse
                                        End If

                                    ElseIf ParseElavonTerminalResponse(readBuffer, "1003") = "208" Then 'command or data unrecognised
                                        GoodData = True
                                        sResponse = ParseElavonTerminalResponse(readBuffer, "1010")
                                        sShortResponse = sResponse
                                        CardRead = False
                                    Else
                                        GoodData = True
                                        sResponse = "Invalid Card"
                                        sShortResponse = sResponse
                                        CardRead = False
                                    End If
                                End If
                            End If
                            counter = counter + 100
                            System.Threading.Thread.Sleep(100)
                        End While
                        ' A registered cancel for this device takes precedence over how the loop
                        ' ended. Its entry is removed and "Cancelled" is returned, even if a card
                        ' was read on the same pass.
                        If sCancelDevices.Contains("/" & iDeviceID.ToString() & "/") Then
                            SyncLock CancelLock
                                sCancelDevices = Replace(sCancelDevices, "/" & iDeviceID.ToString() & "/", "")
                            End SyncLock
                            sResponse = "Cancelled"
                            CardRead = False
                        Else
                            ' A timeout is reported only in sResponse; sShortResponse keeps its
                            ' earlier value.
                            If Not GoodData Then
                                sResponse = "Timeout"
                                CardRead = False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    sResponse = ex.Message
                    sShortResponse = "Error"
                    CardRead = False
                End Try


            Case Else
                CardRead = False
                'No processor
        End Select

        If Not sslStream Is Nothing Then
            sslStream.Close()
            sslStream = Nothing
        End If
        If Not nwStream Is Nothing Then
            nwStream.Close()
            nwStream = Nothing
        End If
        If Not tcpConn Is Nothing Then
            tcpConn.Close()
            tcpConn = Nothing
        End If

    End Function

    ''' <summary>
    ''' Parses the reply text and returns every API_Field element at any depth, in document order,
    ''' or Nothing when there are none. XElement.Parse throws on text that is not well-formed XML,
    ''' so such input raises an exception rather than returning Nothing.
    ''' </summary>
    Private Function ParseXMLResponse(ByVal sResponse As String) As List(Of XElement)
        Dim customerCode As String = String.Empty
        Dim doc As XElement = XElement.Parse(sResponse)

        Dim results As List(Of XElement) = doc.Descendants("API_Field").ToList()
        If results Is Nothing Or results.Count = 0 Then
            Return Nothing
        Else
            Return results
        End If
    End Function
    ''' <summary>
    ''' Returns the value from a "number,value" line of a terminal reply: the characters after
    ''' "number," up to the next CR. Example: for "0001,24" CR LF and search "0001", InStr finds
    ''' position 1, reading starts at 1 + 4 + 1 = 6, and "24" is collected before the CR at 8. A
    ''' missing number gives "".
    ''' </summary>
    Private Function ParseElavonTerminalResponse(ByVal sResponse As String, ByVal sSearch As String) As String
        Dim sSearchData As String = String.Empty
        Dim iPos As Integer = 0
        Dim bBuildString As Boolean = False
        iPos = InStr(sResponse, sSearch & ",")
        If iPos <> 0 Then
            Dim i As Integer = iPos + sSearch.Length + 1
            While i < sResponse.Length And Not bBuildString
                If Mid(sResponse, i, 1) <> Chr(13) Then
                    sSearchData = sSearchData & Mid(sResponse, i, 1)
                Else
                    bBuildString = True
                End If
                i = i + 1
            End While
        End If

        Return sSearchData

    End Function
    ''' <summary>
    ''' Returns the Field_Value text of the first API_Field whose Field_Number equals the given
    ''' four-digit string, or Nothing when none matches. The Value used here is the VB XML
    ''' extension, which reads the first element of a sequence and gives Nothing for an empty one.
    ''' </summary>
    Private Function SearchFieldCode(ByVal elements As List(Of XElement), ByVal sSearchFieldNumber As String) As String
        Dim results As IEnumerable(Of XElement) = elements.Where(
            Function(element)
                Return (element.Elements("Field_Number").Value = sSearchFieldNumber)
            End Function)
        Return results?.Elements("Field_Value")?.Value
    End Function
    ''' <summary>
    ''' Works like ParseElavonTerminalResponse, but starts right after the search text without
    ''' adding a comma, and stops at either CR or "|". Example: "A=5|B=6|" with search "A=" finds
    ''' position 1, reads from 3, collects "5" and stops at the "|" at 4.
    ''' </summary>
    Private Function ParseLMSResponse(ByVal sResponse As String, ByVal sSearch As String) As String
        Dim sSearchData As String = String.Empty
        Dim iPos As Integer = 0
        Dim bBuildString As Boolean = False
        iPos = InStr(sResponse, sSearch)
        If iPos <> 0 Then
            Dim i As Integer = iPos + sSearch.Length
            While i < sResponse.Length And Not bBuildString
                If Mid(sResponse, i, 1) <> Chr(13) And Mid(sResponse, i, 1) <> Chr(124) Then
                    sSearchData = sSearchData & Mid(sResponse, i, 1)
                Else
                    bBuildString = True
                End If
                i = i + 1
            End While
        End If

        Return sSearchData

    End Function
    ''' <summary>
    ''' Parses XML text and returns its root element. XElement.Parse throws for malformed text
    ''' rather than returning Nothing.
    ''' </summary>
    Private Function ParseFreedomPayResponse(ByVal sResponse As String) As XElement
        Dim customerCode As String = String.Empty
        Dim doc As XElement = XElement.Parse(sResponse)

        Dim results As List(Of XElement) = doc.Elements().ToList()
        If doc Is Nothing Then
            Return Nothing
        Else
            Return doc
        End If
    End Function
    ''' <summary>
    ''' Returns the text of the root's first child with the given name. Elements always returns a
    ''' sequence, so a missing name reaches the Else branch, where the VB Value extension yields
    ''' Nothing. Only an exception, such as a Nothing doc, produces the final "".
    ''' </summary>
    Private Function SearchFreedomPayField(ByVal doc As XElement, ByVal sSearchFieldName As String) As String

        Try
            If doc.Elements(sSearchFieldName) Is Nothing Then
                Return ""
            Else
                Return doc.Elements(sSearchFieldName).Value

            End If
        Catch ex As Exception
        End Try
        Return ""

    End Function


    ''' <summary>
    ''' Returns the first certificate in the given store whose Subject contains "CN=" followed by
    ''' the name, or Nothing. Matching is by substring, so "client3" also matches a subject
    ''' containing "CN=client30". The store is opened read-only, and the Finally closes it even when
    ''' Return leaves the loop early. Errors while opening are swallowed and give Nothing.
    ''' </summary>
    Public Function FindCertificate(ByVal sl As System.Security.Cryptography.X509Certificates.StoreLocation,
                                 ByVal sn As System.Security.Cryptography.X509Certificates.StoreName,
                                 ByVal certificatename As String) As X509Certificate2
        'returns either null or the certificate found
        Dim st As System.Security.Cryptography.X509Certificates.X509Store = New System.Security.Cryptography.X509Certificates.X509Store(sn, sl)
        Dim s As String = String.Empty

        Try
            st.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)
            For Each cert As X509Certificate In st.Certificates
                If cert.Subject.Contains("CN=" & certificatename) Then
                    Return cert
                End If
            Next
        Catch ex As Exception

        Finally
            st.Close()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Server check for the settlement connection. It accepts only when the platform reports no
    ''' policy errors, meaning the chain and host-name checks passed, and the subject contains one
    ''' of two fixed fragments.
    ''' </summary>
    Private Function ValidateServerCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean

        If sslPolicyErrors = System.Net.Security.SslPolicyErrors.None And (certificate.Subject.Contains("PPCSignedByCA2") Or certificate.Subject.Contains("gateway1.payments.example")) Then

            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Check used by HttpPost. The subject must contain a fixed word, and the expiry date, parsed
    ''' from its string form under the current culture, must be later than now. HttpPost catches any
    ''' exception thrown here and treats it as a failed check.
    ''' </summary>
    Private Function ValidateServerCertificateElavon(ByVal certificate As X509Certificate) As Boolean

        Dim s As String = certificate.Subject
        Dim p As String = certificate.GetExpirationDateString()

        Try

            If certificate.Subject.Contains("Elavon") And Date.Compare(Date.Parse(certificate.GetExpirationDateString), Now) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Client-certificate selection callback for the terminal connections. It ignores the
    ''' candidates passed in and offers the LocalMachine My certificate whose subject contains
    ''' "CN=client3". Returning Nothing means no client certificate is offered.
    ''' </summary>
    Private Function GetLocalCertificateIngenico(ByVal sender As Object, ByVal targetHost As String, ByVal localCertificates As X509CertificateCollection, ByVal remoteCertificate As X509Certificate, ByVal acceptableUsers As String()) As X509Certificate
        Dim sl As System.Security.Cryptography.X509Certificates.StoreLocation = System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine
        Dim sn As System.Security.Cryptography.X509Certificates.StoreName = System.Security.Cryptography.X509Certificates.StoreName.My
        Dim xC As X509Certificate = Nothing

        Try
            xC = FindCertificate(sl, sn, "client3")
        Catch exc As Exception
            Return Nothing
        End Try
        Return xC
    End Function
    ''' <summary>
    ''' TLS-callback overload of the check above, which also requires that the platform reported no
    ''' policy errors. The RemoteCertificateValidationCallback delegate binds to this four-parameter
    ''' overload.
    ''' </summary>
    Private Function ValidateServerCertificateElavon(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean

        Dim s As String = certificate.Subject
        Dim p As String = certificate.GetExpirationDateString()

        Try

            If sslPolicyErrors = System.Net.Security.SslPolicyErrors.None And certificate.Subject.Contains("Elavon") And Date.Compare(Date.Parse(certificate.GetExpirationDateString), Now) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Same subject-and-expiry test as the single-argument check above, with a different subject
    ''' word; HttpPost applies it for one processor label.
    ''' </summary>
    Private Function ValidateServerCertificateMerchantLink(ByVal certificate As X509Certificate) As Boolean

        Dim s As String = certificate.Subject
        Dim p As String = certificate.GetExpirationDateString()

        Try

            If certificate.Subject.Contains("merchantlink") And Date.Compare(Date.Parse(certificate.GetExpirationDateString), Now) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Client-certificate selection callback for the TLS socket calls in AutoVoid and GetToken. It
    ''' looks up the LocalMachine My certificate whose subject contains a fixed CN.
    ''' </summary>
    Private Function GetLocalCertificateShift4(ByVal sender As Object, ByVal targetHost As String, ByVal localCertificates As X509CertificateCollection, ByVal remoteCertificate As X509Certificate, ByVal acceptableUsers As String()) As X509Certificate
        Dim sl As System.Security.Cryptography.X509Certificates.StoreLocation = System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine
        Dim sn As System.Security.Cryptography.X509Certificates.StoreName = System.Security.Cryptography.X509Certificates.StoreName.My
        Dim xC As X509Certificate = Nothing

        Try
            xC = FindCertificate(sl, sn, "BRAMEVEX-Shift4")
        Catch exc As Exception
            Return Nothing
        End Try
        Return xC

    End Function
    ''' <summary>
    ''' Server check for those same connections: no policy errors, the same fixed subject name as
    ''' the client certificate, and an expiry later than now.
    ''' </summary>
    Private Function ValidateServerCertificateShift4(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean


        Dim s As String = certificate.Subject
        Dim p As String = certificate.GetExpirationDateString()

        Try

            If sslPolicyErrors = System.Net.Security.SslPolicyErrors.None And certificate.Subject.Contains("BRAMEVEX-Shift4") And Date.Compare(Date.Parse(certificate.GetExpirationDateString), Now) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Posts args as an ASCII body and returns the trimmed response text. Callers must tell four
    ''' outcomes apart. A normal result is the response body. A failed server-certificate check
    ''' gives "", and the body is never written. A missing client certificate or any exception gives
    ''' text starting "Error - ". Nothing is returned if GetResponse yields no response object.
    ''' </summary>
    Private Function HttpPost(ByVal sProcessor As String, ByVal url As String, ByVal args As String, ByVal certificatename As String, ByVal merchantID As String, ByVal certificatelocation As String) As String
        Dim req As HttpWebRequest = HttpWebRequest.Create(url)
        Dim os As IO.Stream = Nothing
        Dim cert As X509Certificate2
        Dim validate As Boolean = True
        Dim resultString As String = ""
        Dim CertLoc As StoreLocation = Nothing
        Dim CertStore As StoreName = Nothing

        Try
            ' Timeout in milliseconds is 180000, 120000 or 30000, depending on the processor
            ' label.
            If sProcessor = "Universal" Then
                req.ContentType = "text/json"
                req.Timeout = 180000
            ElseIf sProcessor = "FreedomPay" Then
                req.ContentType = "text/xml"
                req.Timeout = 120000
            Else
                req.ContentType = "text/xml"
                req.Timeout = 30000
            End If


            req.Method = "POST"
            Select Case sProcessor
                Case "Merchant Link"
                    req.UserAgent = "ML TV2G .NET API"
                Case "Elavon"
                    req.UserAgent = "Fusebox API"
                    ' ContentType is set again here, replacing the "text/xml" chosen above for
                    ' this label.
                    req.ContentType = "xml/text"
                Case Else
                    req.UserAgent = "BRAMEVEX API"
            End Select
            ' HTTP/1.0 with keep-alive off means one connection per request.
            req.ProtocolVersion = HttpVersion.Version10
            req.KeepAlive = False

            ' An empty certificate name skips the client certificate entirely. Otherwise the
            ' chosen store must hold a certificate whose subject contains both the CN name and
            ' "O=" plus merchantID, or the request is abandoned before connecting.
            If Not String.IsNullOrEmpty(certificatename) Then
                If certificatelocation = "CurrentUser" Then
                    CertLoc = StoreLocation.CurrentUser
                Else
                    CertLoc = StoreLocation.LocalMachine
                End If
                CertStore = StoreName.My
                cert = FindCertificate(CertLoc, CertStore, certificatename, merchantID)

                If cert Is Nothing Then
                    resultString = String.Format("Error - Can't find certificate: {0} with merchantID {1}", certificatename, merchantID)
                    Return resultString
                End If

                req.ClientCertificates.Add(cert)
            End If

            Dim byteArgs As Byte() = System.Text.Encoding.ASCII.GetBytes(args)
            req.ContentLength = byteArgs.Length

            ' GetRequestStream opens the connection and completes the TLS handshake. That makes
            ' ServicePoint.Certificate available for the server check before any byte of the body
            ' is sent.
            os = req.GetRequestStream()
            Try
                Select Case sProcessor
                    Case "Merchant Link"
                        ' Only the two labels listed get this check. For any other label validate
                        ' stays True, and the body is sent without it.
                        validate = ValidateServerCertificateMerchantLink(req.ServicePoint.Certificate)
                    Case "Elavon"
                        validate = ValidateServerCertificateElavon(req.ServicePoint.Certificate)
                End Select
            Catch ex As Exception
                validate = False
            End Try

            If validate Then
                os.Write(byteArgs, 0, byteArgs.Length)

                ' GetResponse throws for HTTP error statuses and timeouts, and those end in the
                ' Catch as "Error - " text.
                Dim webResponse As HttpWebResponse = req.GetResponse()

                If (webResponse Is Nothing) Then
                    Return Nothing
                End If

                ' The response stream is read whole and trimmed. The StreamReader uses its default
                ' encoding, not the ASCII used for the request body.
                Dim ip As IO.Stream = webResponse.GetResponseStream()
                Dim Sr As New IO.StreamReader(ip)
                resultString = Sr.ReadToEnd().Trim()
                Sr.Close()
                ip.Close()
                webResponse.Close()

            End If

        Catch ex As Exception
            resultString = String.Format("Error - {0}", ex.ToString())
        Finally
            ' The request stream is closed on every path, including after a failed check when
            ' nothing was written.
            If Not os Is Nothing Then
                os.Close()
                os = Nothing
            End If

            If Not req Is Nothing Then
                req = Nothing
            End If
        End Try

        Return resultString
    End Function
    ''' <summary>
    ''' Like the three-argument FindCertificate, but the subject must also contain "O=" plus the
    ''' merchant id, so certificates sharing a CN are told apart by merchant. Both tests are
    ''' substring matches, so merchant "12" also matches a subject containing "O=123".
    ''' </summary>
    Public Function FindCertificate(ByVal sl As System.Security.Cryptography.X509Certificates.StoreLocation,
                                 ByVal sn As System.Security.Cryptography.X509Certificates.StoreName,
                                 ByVal certificatename As String,
                                 ByVal merchantID As String) As X509Certificate2
        'returns either null or the certificate found
        Dim st As System.Security.Cryptography.X509Certificates.X509Store = New System.Security.Cryptography.X509Certificates.X509Store(sn, sl)

        Dim s As String = String.Empty
        Dim iName As Integer = 0
        Dim Ok As Boolean = True
        Try
            st.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)
            For Each cert As X509Certificate2 In st.Certificates
                s = cert.Subject
                Ok = True
                If s.Contains("CN=" & certificatename) And s.Contains("O=" & merchantID) Then
                    Return cert
                End If
            Next
        Catch ex As Exception
        Finally
            st.Close()
        End Try

        Return Nothing
    End Function
End Class
