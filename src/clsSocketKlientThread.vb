Imports System.Runtime.InteropServices
Imports System.Management
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq
Imports System.Net.Sockets
Imports System.IO

#Disable Warning IDE1006 ' Naming Styles

''' <summary>
''' Serves one client connection at a time. aafRun wraps the TCP connection in TLS, answers the
''' WebSocket upgrade and collects data frames into text requests or MTOM parts. It hands each
''' finished request to aafRozkaz, which checks the "#tag:payload:digest#" envelope, runs the
''' module/operation that was asked for and builds the XML reply that aafRun sends back. The objSOAP
''' and fProgress handlers drive the progress window while a signed package is being sent.
''' </summary>
Public Class clsSocketKlientThread
    ''' <summary>
    ''' Two-state machine for aafRun. Each connection starts in enuHandshake and moves to enuDane
    ''' only after a Sec-WebSocket-Key line has been answered; it never moves back.
    ''' </summary>
    Public Enum enuStan
        enuHandshake
        enuDane
    End Enum
    ''' <summary>
    ''' Codes written as intId into the reply. aafRozkaz stores the error it would report before
    ''' each stage and overwrites it as stages succeed, so a request that matches no branch leaves
    ''' the last preset code in the reply.
    ''' </summary>
    Public Enum enuStatus
        'Base64 4.2
        Ok = 2
        Anuluj = 1
        errZnacznik = -1
        errStruktura = -2
        errTag = -3
        errDigest = -4
        errBase64 = -5
        'ModulEl 4.2
        errXml = -6
        errXmlModul = -7
        errXmlOperacja = -8
        errXmlDane = -9
        errXmlDaneB64 = -9
        errXmlModulOpracja = -10
        errPodpis = -11
        errLogon = -12
        'ModulMtom 4.3
        errMtomDeserializacja = -13
        errWebserwisWysylka = -14
        'ModulKas 4.5
        errZapis = -14
        errWeryfikacjaBlad = -15
        errWeryfikacjaNiepoprawna = -16
    End Enum
    ''' <summary>
    ''' Holds the request parsed from one incoming frame together with the reply being built for it;
    ''' aafRozkaz fills one instance per request and serializes selected fields of both halves.
    ''' </summary>
    Public Structure typRtpRamka
        Public zapytanie As typZapytanie
        Public odpowiedz As typOdpowiedz
    End Structure
    ''' <summary>
    ''' Request fields read from the info section of the incoming XML. Both protection values are
    ''' parsed as integers and echoed back unchanged in the reply; strDane holds the raw dane
    ''' content.
    ''' </summary>
    Public Structure typZapytanie
        Public strModul As String
        Public strOperacja As String
        Public intOchronaPoziom As Integer
        Public intOchronaKlucz As Integer
        Public strDane As String
    End Structure
    ''' <summary>
    ''' Reply body; strDane goes verbatim into the strDane element of the reply and stays empty
    ''' unless a branch sets it.
    ''' </summary>
    Public Structure typOdpowiedz
        Public status As typOdpowiedzStatus
        Public strDane As String
    End Structure
    ''' <summary>
    ''' intId is set while the request is processed; both description strings are filled afterwards
    ''' from intId by the Select at the end of aafRozkaz.
    ''' </summary>
    Public Structure typOdpowiedzStatus
        Public intId As enuStatus
        Public strOpisSys As String 'opis dla administratora
        Public strOpisPub As String 'opis dla użytkownika
    End Structure
    Private _strWsDaneWe As String = ""
    ''' <summary>
    ''' Created with the object and declared WithEvents so its cancel click reaches
    ''' fProgress_aaeAnulujClick; the SOAP handlers recreate it if it is Nothing, and the error
    ''' handler replaces it with a fresh instance.
    ''' </summary>
    Friend WithEvents fProgress As frmSoapWysylkaProgress = New frmSoapWysylkaProgress()
    ''' <summary>
    ''' Assigned only while a signed package is being sent in the modKas and modKrs branches, and
    ''' set back to Nothing right after; while assigned, its events run the handlers at the bottom
    ''' of the class.
    ''' </summary>
    Private WithEvents objSOAP As clsSOAP = Nothing
    ''' <summary>
    ''' Set True by the cancel click and reset at the start of each send; while True, the progress
    ''' and response-wait handlers leave the window alone.
    ''' </summary>
    Private _aapAnuluj As Boolean = False
    ''' <summary>
    ''' Raised by aafRun when a final frame whose accumulated text starts with "#mtomb" switches the
    ''' connection into MTOM collection.
    ''' </summary>
    Friend Event aaeOdbiorMtomBegin()
    ''' <summary>
    ''' Raised by aafRozkaz right after MTOM deserialization has been attempted, whether or not it
    ''' succeeded.
    ''' </summary>
    Friend Event aaeOdbiorMtomEnd()
    ''' <summary>
    ''' Base64 text of a PKCS#12 bundle, assigned once in the constructor and decoded in aafRun for
    ''' every connection to serve as the TLS server certificate.
    ''' </summary>
    Private ReadOnly aapCertyfikatSerwerPfx As String
    ''' <summary>
    ''' The constructor only stores the server certificate text; nothing else is initialised here.
    ''' </summary>
    Public Sub New()
        aapCertyfikatSerwerPfx = "MIIJoQIBAzCCCWcGCSqGSIb3DQEHAaCCCVgEgglUMIIJUDCCBAcGCSqGSIb3DQEHBqCCA/gwggP0AgEAMIID7QYJKoZIhvcNAQcBMBwGCiqGSIb3DQEMAQMwDgQIOvn2/fPe9zcCAggAgIIDwH6NTOIFj4mDYktC0jaDEDHzwaNkrsJuVIf7fIAstyoZm6bZMguzTUCYLwcSW5BAhm9Ak3loTDkvO4hlYwJA2sululGUTWaGGATxtcW3Tx8++u3Dm1GduWIQipN174yiU1kSKna5LItkYUr1qGqlaef6qPtHXYhs5eBcnYw9xJNYQxTeFSGpxdPcHhOikNzRxZ5foW4TcUASotPlHhvugPqZL9ry408I/MeCvaCKjdFZn+DKh4CqpsfkJatOnvS+Ytq1jxGrO4p8ZxhRTowx78vwXkRD+uVoPuwGOnJtXL9+8jaXflhhYy5emFFYOqZ/5CMLxa9ttQyyjE9jR6O+D+9NNDrWvxbsbO46UGsei1FLuRGknNl43XiVbwKudJJf1fUnxPPdq7/tY723TjjkwTQKj40VScV+fX0T3jmHUzKz+aXH7ltj3lTYNoWm+zCY5nX4snnG4ZTx0BqXvNIJyxO/E16BS8c/CJySQQU/QlULIHJdIRWEwPV+OidT6G6J6AXXPcntUFgESlDZm7gIx40WTERijjeBsIMyAHblYJxJcQ67Ib2Gp6ucHa9Yh0218BjycZaYG6KAk3E0BAWsEkOcbldllPgFriRxKHrWvF5VJczxlRyGx2Neq+2e6OqSEISDCXge9OE9nXb8szygZ6s+Z4MwQkbN6+R0hMUpXSK1YxAn2GIa5J+6hkLUh/luUWOf8OU1odXq7TWzWvasq8e/HD/2qwnPJl+oPyRqmiZIQHo1/Z9WCs2UfPCUJ57eLU0yV5xFKnydJkAaHrIAwwiIG+rXOk8zj8qRswsNcoCPzPso81wYdAYF8K1PGAQd7+pG/7oSDXy5csDRPYECO/oQzWcTt2a7xxt1vx13i33y4C7wM9uM7MSSZzr1mbBAgDbThFERO1+KD2uNCj0oJYO++mwzIrJhp7vhc1GrWz1dQoALJQH+8CrkKeh3yyF6v/SWS1yDRskrE8jAaWk6FF5MNuBsnvOKKa90feJa7eR9McvCvL4TiefhU+4Ye6RESh0gc9Nk+RXgNhumt9KlfX6b564700+gm0C0Xl+VzM5R4lre2a47RXJ3oxTGHSE0Kpnte2e1JzZbGw/zI3rk9V6G77foAVf6CwS6Rl0ZWOo8hsuegCCqtdLTsp2dTxk7onrFx4tlECS9WaghxZ/PL8IP2+Y34Kho9MaV8WSIeuhQccoq4qMPKawKiF7NCFRfwySAIB0pG/L+rimKoh1RSZJWC+dnXfEYR/VbDRhb81CB13OCzt8KHF6OdgRvWbzGQjCCBUEGCSqGSIb3DQEHAaCCBTIEggUuMIIFKjCCBSYGCyqGSIb3DQEMCgECoIIE7jCCBOowHAYKKoZIhvcNAQwBAzAOBAhQKNAH/JJTEgICCAAEggTIPz4jsbaoBkxblIO81Cp44UkQTikvBxQk8BqmKCrxVQ5Yaxk3n2yzBXTGTkVpCMLser2OKQd1IilqrCf/pyRSWlDz9XUF93S/Q/PaHcJhrQ32QYxOGuGmYnjaJ9RrB82kJj4+y7FTWJs69PmUUSjKWLRYeqHv2Fkk4dJR2PG3OVRiU9qp2pJMQ8rWpRgP2kwS4UvddPVj+PF+cOJtj06QusVfpUSyADx/QH5omSKl8u0nWaX8XPggD71eYRYtzYq5GhWUUOvjRX2QxxLw9Px7kmEre3lEUQOpszpRr38DfCc63WMdO2YD9HaAk44sa4hlCem+xWgGQzFmRQlmpqHFKW5RPe9cQlWw8q+yd7znqYaw0zoYvJh3YxohWgWJJWQheEdT/Ls3Y0JUv1mQ6wYKIntpf9j1zC/74Dnj22QiKl2Yn9cm0B9Vm8L5lmwo0ev1kAVu1XSbU+g/JNgDaQPXJQjzHBJIMro+Z57mqxtSXCdz4z4qsERHvjOdA+EdI9PavUUj2Pev3ysS38n3YRii8cW4bNwbh5LPmDANJ20ESrxRD9p2B5049qcbBcRZo07as7VDSLsSWucF//TnAtCYH2ygNN3lySQHHWvYxHB9SKT5U21ndgvv7fn3IvbTXtNTrafw7Y2SEgwOgPuDBYJtRkxzDr4Mes5qG1GqF5qBkdfFj6jHNzSFoj1KPyKJJ4O2MZ7tVicTgY1X09H7v/RNfwe159StBrYTwOQr7gxRLJEgofAFG9eB6bZtCHrsX0D3c9Q2kkPd+YWNJTBNKbU8HupasbkdK6AqHg72KK7vPNBz9I2UnCCCqUa0ogIkAT+U1KOh3TELmMVazDV1vAnoo9m+nol+lO2r1moJYloQQHuUFkFUUxfECD+0ZEYgS9rjyDlfqecGsgibknTg1DxFKmUDzHIorwcdvWdT3AseEAZy7jfuyBAl8Cf03HH5YbLo7wbL5EMKhAtax7IZWNSobIC69ctym7wlDx0BBdhT9TMg7nfMrTPRggCibPOGfu+y/sHRFIMhpE7RkGMwismNbh/R8rVev8CesUrU60qWkxIc8EbCfQCGut0RQHjCOTkzAAUaEr+RqskwjIWLRtGyldl9IsMYJawmz03amMpIgdC9cUKYbbnONYnJQR8gR+smD3cJTZJX6swL4YUT3L+VL5HSLSjI6yEb4Aspm+zHai/82e+G0R96t+yQW7BUgLq6D+k3SfWMFX0obZIqaoqVCLfAumgznVczTOpZHGyWX7Nm4ooby/o3Yx04JrgSxttj5Ell3rfifSAF2xArxVXqacYgEH/w5nZVQ1lNRJWStnvg9LLvObSyO70Iv0nWPGN+K67WMBu7Y00PUiuoGLFhpPYMvGMlkJndI3x2ST+9wiTC5KyJtecA0RExbBl+99zc0i4LNq1pbY5IYf0u6sX69nbGICPuP7/wpTINlVhZXcC6DTqK2u5nBzfaVv+BBNdXsfV/mesFUF+t3XNCLCQ74IHIHDKLV52IxrVEnbG6WEEHSoLmGrI+iOniNIUCYmZa7lPk9+Pslr2At9GL97OXO8L11CffcLwBjteghWQydaiTv9L9zvjurYwDcqddlORIIRbnWpDbpwcj4xsRYpLb67kcvrRAJz4DMSUwIwYJKoZIhvcNAQkVMRYEFH85z9ZAsFfDYlsCsp0Z3Up/0bpeMDEwITAJBgUrDgMCGgUABBRWDpyJl5Sq143AZxJM9urKGZY+WQQIUUBPmgRvlscCAggA"
    End Sub
    ''' <summary>
    ''' Blocking per-connection loop. It runs the TLS server handshake, then reads either the
    ''' WebSocket upgrade request or data frames until the peer closes, sends a close frame, times
    ''' out or causes an exception. A close frame makes it return at once. Failures inside the loop
    ''' end it silently and close the SslStream; failures during TLS setup close the TcpClient
    ''' itself.
    ''' </summary>
    Public Sub aafRun(ByRef objSocketKlient As TcpClient)
        Try
            ' Starts from an empty certificate. If decoding or importing fails, Beep is the only
            ' sign, and this empty object reaches AuthenticateAsServer, which then fails into the
            ' catch below.
            Dim objCertyfikatSerwer As X509Certificate2 = New X509Certificate2
            Try
                Dim cert As Byte() = Convert.FromBase64String(aapCertyfikatSerwerPfx)
                ' The flags import the private key into the machine key store and keep it there,
                ' so the import needs write access to that store; the catch below looks at that
                ' access when the handshake fails.
                objCertyfikatSerwer = New X509Certificate2(cert, "<SERVER_PFX_PASSWORD_PLACEHOLDER>", X509KeyStorageFlags.MachineKeySet Or X509KeyStorageFlags.PersistKeySet)
            Catch ex As Exception
                Beep()
            End Try
            ' leaveInnerStreamOpen is True, so closing this SslStream leaves the socket's
            ' NetworkStream open. ValidateCert is registered as the remote-certificate callback.
            Dim objSslStream As New SslStream(objSocketKlient.GetStream(), True, AddressOf ValidateCert)
            Try
                ' Server side of TLS 1.2 only: no client certificate is requested and no
                ' revocation check is made.
                objSslStream.AuthenticateAsServer(objCertyfikatSerwer, False, Security.Authentication.SslProtocols.Tls12, False)
            Catch ex As Exception
                ' Both branches throw. When aapAplikacja.aafCheckMachinekeysPrzywilej returns
                ' False, frmMachinekeysKomunikat is shown modally on top first. Either exception
                ' reaches the outer catch, which closes the TcpClient without showing its message.
                If aapAplikacja.aafCheckMachinekeysPrzywilej() = False Then
                    Dim objKomunikat As New frmMachinekeysKomunikat(frmMachinekeysKomunikat.enuTryb.Blad)
                    objKomunikat.TopMost = True
                    objKomunikat.BringToFront()
                    objKomunikat.ShowDialog()
                    Throw New Exception("brak praw zapisu w folderze magazynu kluczy prywatnych")
                Else
                    Throw New Exception("Wystąpił błąd podczas nawiązywania bezpiecznego połączenia")
                End If
            End Try
            ' The TLS session is already established, so the certificate object is released here
            ' and is not used again.
            objCertyfikatSerwer.Reset()
            ' A read that waits longer than 3000 ms throws IOException, which the inner catch
            ' turns into the end of the connection, so a client that stays silent for 3 seconds
            ' between frames is dropped.
            objSslStream.ReadTimeout = 3000
            objSslStream.WriteTimeout = 3000
            Dim drReader As BinaryReader = New BinaryReader(objSslStream, Encoding.UTF8)
            ' Writes the raw HTTP 101 reply through the TLS stream; Write with a byte array and a
            ' range adds no length prefix.
            Dim dwWriter As BinaryWriter = New BinaryWriter(objSslStream, Encoding.UTF8)
            ' The same underlying stream as the one given to the SslStream; it is closed directly
            ' when a close frame arrives.
            Dim objNetworkStream As NetworkStream = objSocketKlient.GetStream()
            Try
                ' These locals survive across loop passes and hold connection state: current
                ' protocol stage, whether MTOM collection is active, the MTOM header text, the
                ' collected binary parts, text gathered across fragments, and the test flag.
                Dim enuStan As enuStan = enuStan.enuHandshake
                Dim blnWebsocketMtom As Boolean = False
                Dim strMtomPoczatek As String = ""
                Dim achMtomZmienne As New ArrayList()
                Dim strBuforZnakowy As String = ""
                Dim blnTestTCPStreamBinary As Boolean = False
                ' Each pass handles one read in the handshake stage, or one complete WebSocket
                ' message in the data stage.
                Do
                    'wysyłanie zwrotne ramki MTOM
                    Application.DoEvents()
                    Dim receivedBytesLength As Long = 0
                    Select Case enuStan
                        Case enuStan.enuHandshake
                            Dim strGuid As String
                            Dim matches As String()
                            Dim InfosCount As Integer
                            Dim MaxCount As Integer
                            Dim index As Integer
                            Dim info As String
                            Dim wIv As String
                            Dim strKey As String
                            Dim Bytes As Byte()
                            ' Holds at most 10001 bytes; a larger upgrade request arrives over
                            ' several passes, and each piece is parsed as if it were a whole
                            ' request.
                            Dim achBufor(10000) As Byte
                            receivedBytesLength = objSslStream.Read(achBufor, 0, achBufor.Length)
                            ' A zero-byte read means the peer closed its side, so the connection
                            ' loop ends.
                            If receivedBytesLength = 0 Then
                                Exit Do 'połączenie zamknięte
                            Else
                                ' Shrinks the buffer to the bytes actually read; for example, 300
                                ' bytes received leaves indexes 0 to 299, so no trailing zero
                                ' bytes get decoded.
                                ReDim Preserve achBufor(receivedBytesLength - 1)
                                Dim handshakeMessage As String = Encoding.UTF8.GetString(achBufor)
                                ' Dropping every CR lets the split on LF below yield clean header
                                ' lines from CRLF-terminated HTTP text.
                                handshakeMessage = handshakeMessage.Replace(ChrW(13), "")
                                ' Only a request for path "/" that has no "websocket" anywhere
                                ' (compared in upper case) ends the connection here; text without
                                ' that exact request line still goes through header parsing.
                                If handshakeMessage.Contains("GET / HTTP/1.1") AndAlso Not handshakeMessage.ToUpper.Contains("websocket".ToUpper) Then
                                    'not a web socket header for recieve
                                    Exit Do
                                End If
                                ' One element per header line; the last element is empty because
                                ' the request ends with a blank line.
                                matches = handshakeMessage.Split(ChrW(10))
                                Dim key As String = ""

                                InfosCount = 0
                                MaxCount = matches.Length - 1

                                For index = 0 To MaxCount
                                    info = matches(index).Trim

                                    ' Skips the request line. An "Application" header containing
                                    ' "test" sets blnTestTCPStreamBinary, which later stops the
                                    ' data stage before it reads anything.
                                    If Not info.StartsWith("GET") Then
                                        If info.StartsWith("Application") Then
                                            If info.Contains("test") Then
                                                blnTestTCPStreamBinary = True
                                            End If
                                        ElseIf info.StartsWith("Sec-WebSocket-Key") Then
                                            ' The key is accepted only when the line splits into
                                            ' exactly two parts on ':'; base64 keys contain no
                                            ' colon, and any other shape skips the line.
                                            Dim strAccept As String() = info.Split(":"c)

                                            If strAccept.Length = 2 Then
                                                key = strAccept(1).Trim()

                                                ' append a guid, encoding as UTF8, compute a SHA1 of it and then base 64 it
                                                Bytes = Encoding.UTF8.GetBytes("HTTP/1.1 101 Switching Protocols" + Environment.NewLine +
                                                                               "Upgrade: websocket" & Environment.NewLine +
                                                                               "Connection: Upgrade" & Environment.NewLine +
                                                                               "Sec-WebSocket-Accept: " + Convert.ToBase64String(SHA1.Create().ComputeHash(Encoding.UTF8.GetBytes(key + "258EAFA5-E914-47DA-95CA-C5AB0DC85B11"))) + Environment.NewLine +
                                                                               Environment.NewLine)

                                                ' The accept value is the base64 SHA-1 of the client
                                                ' key joined with the fixed WebSocket GUID.
                                                ' Environment.NewLine gives CRLF on Windows, and the
                                                ' final empty line closes the HTTP header block.
                                                dwWriter.Write(Bytes, 0, Bytes.Length)
                                                ' Later data reads are parsed as frames, although
                                                ' the rest of this header loop still runs over the
                                                ' remaining lines of the same request.
                                                enuStan = enuStan.enuDane
                                            Else
                                                Continue For
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        Case enuStan.enuDane
                            ' Everything declared here is per message and is rebuilt on every pass
                            ' of the data stage.
                            Dim achDaneWs As Byte() = New Byte() {}
                            ' Receives the first read of a message whole (16501 bytes); it only
                            ' grows when a message needs further reads.
                            Dim achFrame(16500) As Byte
                            Dim blnHeaderOK As Boolean = False
                            Dim intDataIndex As Integer = 0
                            Dim ulngMessageLength As ULong = 0
                            Dim intWsFrames As Integer = 0
                            Dim ws_frame_fininfo As Boolean
                            Dim ws_frame_opcode As Short
                            Dim ws_str_data As String
                            Dim ws_str_rsv As String
                            Dim ws_frame_length As Integer
                            Dim ws_bin_data As Byte()

                            Dim achBuforWs As Byte()
                            ' Write position in achFrame, equal to the total bytes received for
                            ' the current message so far.
                            Dim intPosRead As Integer = 0
                            ' Reads until one whole frame, a close frame, or a 6-byte empty frame
                            ' has arrived.
                            Do
                                'odczyt strumienia binarnego z websocketa
                                If blnTestTCPStreamBinary Then 'wyjdź z websocket
                                    Exit Do
                                End If
                                achBuforWs = New Byte(16500) {}
                                ' A zero-byte read here throws IOException, which the outer catch
                                ' turns into the end of the connection.
                                receivedBytesLength = objSslStream.Read(achBuforWs, 0, achBuforWs.Length)
                                If receivedBytesLength = 0 Then Throw New IOException("połączenie zamknięte")
                                ReDim Preserve achBuforWs(receivedBytesLength - 1)
                                ' From the second read on, achFrame grows by exactly the bytes
                                ' just received. For example, a first read of 16501 bytes followed
                                ' by one of 8000 gives a 24501-byte array, with the second chunk
                                ' copied at offset 16501.
                                If intWsFrames > 0 Then
                                    ReDim Preserve achFrame(achFrame.Length + receivedBytesLength - 1)
                                End If
                                System.Buffer.BlockCopy(achBuforWs, 0, achFrame, intPosRead, achBuforWs.Length)
                                intPosRead += receivedBytesLength 'przesunięcie wskaźnika odczytu bufora
                                intWsFrames += 1
                                Dim blnFrame As Boolean = False
                                Try
                                    ' Bit 7 of the second header byte is the mask flag; length
                                    ' parsing below runs only for masked frames.
                                    blnFrame = (achFrame(1) And 128) <> 0
                                Catch ex As Exception
                                End Try

                                If blnFrame Then
                                    'pobranie długości ramki binarnej (dane do deserializacji)
                                    Try
                                        ' The length header is decoded only once per message, from
                                        ' the first chunk, because blnHeaderOK stays True for
                                        ' later reads.
                                        If blnHeaderOK = False Then
                                            ' The low seven bits give the length. Values 0 to 125
                                            ' are the length itself, 126 means a 16-bit length in
                                            ' bytes 2 and 3, and 127 means a 64-bit length in
                                            ' bytes 2 to 9. intDataIndex points at the 4-byte mask
                                            ' that follows. For example, bytes 0xFE 0x01 0x00 give
                                            ' length 256, mask at offset 4 and payload at offset
                                            ' 8.
                                            Dim ws_frame_mask_length As Integer = achFrame(1) And Not 128

                                            Select Case ws_frame_mask_length
                                                Case 126
                                                    intDataIndex = 4
                                                    ulngMessageLength += CType(achFrame(2), ULong) << 8
                                                    ulngMessageLength += CType(achFrame(3), ULong) << 0
                                                Case 127
                                                    intDataIndex = 10
                                                    ulngMessageLength += CType(achFrame(2), ULong) << &H38
                                                    ulngMessageLength += CType(achFrame(3), ULong) << &H30
                                                    ulngMessageLength += CType(achFrame(4), ULong) << &H28
                                                    ulngMessageLength += CType(achFrame(5), ULong) << &H20
                                                    ulngMessageLength += CType(achFrame(6), ULong) << &H18
                                                    ulngMessageLength += CType(achFrame(7), ULong) << &H10
                                                    ulngMessageLength += CType(achFrame(8), ULong) << 8
                                                    ulngMessageLength += CType(achFrame(9), ULong) << 0
                                                Case Else
                                                    intDataIndex = 2
                                                    ulngMessageLength = CType(ws_frame_mask_length, ULong)
                                            End Select
                                            blnHeaderOK = True
                                        End If
                                    Catch ex As Exception
                                    End Try

                                End If
                                ' The message is complete once the bytes received cover the
                                ' header, the 4 mask bytes and the payload. With 126-style length
                                ' 256 that needs 4 + 4 + 256 = 264 bytes; the whole achFrame,
                                ' including unused tail space, is then copied out.
                                If ulngMessageLength > 0 AndAlso intPosRead >= ulngMessageLength + intDataIndex + CType(4, ULong) Then
                                    ReDim Preserve achDaneWs(achFrame.Length - 1)
                                    System.Buffer.BlockCopy(achFrame, 0, achDaneWs, 0, achFrame.Length)
                                    Exit Do
                                ElseIf (achFrame(0) And 15) = 8 Then
                                    'zamknięcie połączenia websocket
                                    objNetworkStream.Close()
                                    objSslStream.Flush()
                                    objSslStream.Close()
                                    Return
                                ElseIf receivedBytesLength = 6 AndAlso ulngMessageLength = 0 Then
                                    'może być keep alive z klienta
                                    ReDim Preserve achDaneWs(achFrame.Length - 1)
                                    System.Buffer.BlockCopy(achFrame, 0, achDaneWs, 0, achFrame.Length)
                                    Exit Do
                                Else
                                    ' Otherwise the frame is still incomplete and the loop reads
                                    ' again, appending to achFrame.
                                    achBuforWs = Nothing
                                End If
                            Loop
                            achFrame = Nothing
                            ' Bit 7 of the first byte is the FIN flag; isMasked holds that bit, so
                            ' below, final frames trigger request handling while non-final frames
                            ' are only accumulated.
                            Dim isMasked As Boolean = ((achDaneWs(0) And 128) <> 0)
                            ws_frame_opcode = CType((achDaneWs(0) And 112) >> 5, Short)
                            ' The opcode is the low four bits of the first byte: 0 continuation, 1
                            ' text, 2 binary, 8 close.
                            ws_frame_opcode = CType((achDaneWs(0) And 15), Short)
                            ' Clearing the mask bit in this copy leaves the bare 7-bit length for
                            ' the Select below. An unmasked client frame takes the Else branch,
                            ' which leaves the connection loop.
                            If ((achDaneWs(1) And 128) <> 0) Then
                                Dim ws_frame_mask_len As Integer
                                achDaneWs(1) = achDaneWs(1) And Not 128

                                'ws_frame_mask_len, the length of the mask to come.
                                'then parse the following bytes. if the length is less than 126 then its 2, if 126 then its 4 if 127 then its 10.
                                If Not blnHeaderOK Then
                                    Select Case achDaneWs(1)
                                        Case 126
                                            intDataIndex = 4
                                            ulngMessageLength += CType(achDaneWs(2), ULong) << 8
                                            ulngMessageLength += CType(achDaneWs(3), ULong) << 0
                                        Case 127
                                            intDataIndex = 10
                                            ulngMessageLength += CType(achDaneWs(2), ULong) << &H38
                                            ulngMessageLength += CType(achDaneWs(3), ULong) << &H30
                                            ulngMessageLength += CType(achDaneWs(4), ULong) << &H28
                                            ulngMessageLength += CType(achDaneWs(5), ULong) << &H20
                                            ulngMessageLength += CType(achDaneWs(6), ULong) << &H18
                                            ulngMessageLength += CType(achDaneWs(7), ULong) << &H10
                                            ulngMessageLength += CType(achDaneWs(8), ULong) << 8
                                            ulngMessageLength += CType(achDaneWs(9), ULong) << 0
                                        Case Else
                                            intDataIndex = 2
                                            ulngMessageLength = CType(achDaneWs(1), ULong)
                                    End Select
                                End If
                            Else
                                Exit Do
                            End If
                            ' The mask key is the 4 bytes right after the length field, and the
                            ' payload starts immediately after them.
                            Dim achMask As Byte() = New Byte(3) {}
                            achMask(0) = achDaneWs(intDataIndex + 0)
                            achMask(1) = achDaneWs(intDataIndex + 1)
                            achMask(2) = achDaneWs(intDataIndex + 2)
                            achMask(3) = achDaneWs(intDataIndex + 3)
                            Dim bin_data As Byte() = New Byte(Convert.ToInt32(ulngMessageLength - 1)) {}
                            System.Buffer.BlockCopy(achDaneWs, intDataIndex + 4, bin_data, 0, CType(ulngMessageLength, Integer))

                            achDaneWs = Nothing

                            ' Forces a collection so the large receive buffers released just above
                            ' are freed before the payload is processed.
                            GC.Collect()

                            ' Unmasking XORs each byte with mask byte i Mod 4. For example, with
                            ' mask 12 34 56 78 (hex), payload byte 4 is XORed with 12 again.
                            For i As Integer = 0 To bin_data.Length - 1
                                bin_data(i) = bin_data(i) Xor achMask(i Mod 4)
                            Next

                            Dim str_data As String = ""

                            If Not blnWebsocketMtom Then
                                ' Text is decoded as ASCII only outside MTOM collection; any byte
                                ' above 127 becomes '?'. In MTOM mode the bytes are kept raw.
                                str_data = Encoding.ASCII.GetString(bin_data)
                            End If
                            Select Case ws_frame_opcode
                                ' A close opcode found after unmasking ends the connection loop
                                ' without a reply.
                                Case 8
                                    Exit Do
                                Case 1, 0, 2
                                    ' Frames with an empty payload produce no reply and change no
                                    ' state.
                                    If (bin_data.Length > 0) Then
                                        If isMasked Then
                                            Dim odbior As String = ""
                                            Dim blnOdebrana As Boolean = False
                                            ' The final fragment is appended to any text gathered
                                            ' from earlier non-final fragments, so a split request
                                            ' is handled as one string.
                                            strBuforZnakowy += str_data
                                            ' A message whose text begins with "#mtomb" opens MTOM
                                            ' mode; its own text is kept as the header that
                                            ' aafRozkaz later checks and decodes.
                                            If Not blnWebsocketMtom AndAlso strBuforZnakowy.StartsWith("#mtomb") Then
                                                strMtomPoczatek = str_data
                                                blnWebsocketMtom = True
                                                RaiseEvent aaeOdbiorMtomBegin()
                                            End If
                                            If blnWebsocketMtom Then
                                                ' The first six bytes decide the part type. "#mtome"
                                                ' finishes the collection, "#mtomb" is only
                                                ' acknowledged, and any other payload is stored as a
                                                ' binary part and acknowledged with the text frame
                                                ' "OK".
                                                Dim byteCopy As Byte() = bin_data.Take(6).ToArray()
                                                Dim naglowek As String = Encoding.ASCII.GetString(byteCopy)
                                                If naglowek = "#mtome" Then
                                                    blnOdebrana = True
                                                ElseIf naglowek = "#mtomb" Then
                                                    Call aafWebsocketWriteSSL(objSslStream, "OK")
                                                Else
                                                    achMtomZmienne.Add(bin_data)
                                                    Call aafWebsocketWriteSSL(objSslStream, "OK")
                                                End If
                                                naglowek = ""
                                                byteCopy = Nothing
                                            End If
                                            ' After the end marker, the header text and all stored
                                            ' parts go to aafRozkaz and its reply is sent as one
                                            ' text frame; the MTOM state is then reset for the
                                            ' next request.
                                            If blnWebsocketMtom AndAlso blnOdebrana Then

                                                Dim strSerializedData As String = ""
                                                If Not aafRozkaz(strMtomPoczatek, achMtomZmienne, strSerializedData) Then
                                                    'serwer nierozpoznał zapytania
                                                    Call aafWebsocketWriteSSL(objSslStream, "")
                                                Else
                                                    Call aafWebsocketWriteSSL(objSslStream, strSerializedData)
                                                End If
                                                ' aafMtomDeserialize has already emptied this same
                                                ' list, and a new list is created for the next MTOM
                                                ' transfer.
                                                achMtomZmienne.Clear()
                                                achMtomZmienne = New ArrayList()
                                                blnWebsocketMtom = False
                                                strBuforZnakowy = ""
                                                GC.Collect()
                                            ElseIf Not blnWebsocketMtom Then
                                                Dim strSerializedData As String = ""
                                                If Not aafRozkaz(strBuforZnakowy, Nothing, strSerializedData) Then
                                                    'serwer nierozpoznał zapytania
                                                    Call aafWebsocketWriteSSL(objSslStream, "")
                                                Else
                                                    Call aafWebsocketWriteSSL(objSslStream, strSerializedData)
                                                End If
                                                strBuforZnakowy = ""
                                            End If
                                        Else
                                            If Not blnWebsocketMtom Then
                                                strBuforZnakowy += str_data
                                            Else
                                                achMtomZmienne.Add(bin_data)
                                            End If
                                        End If
                                        Application.DoEvents()
                                    End If
                            End Select
                            bin_data = Nothing
                    End Select
                Loop
            Catch ex2 As IOException
            Catch ex As Exception
            End Try
            ' Because the stream was created with leaveInnerStreamOpen, this closes the TLS layer
            ' only; the TcpClient is closed only by the outer catch.
            objSslStream.Close()
        Catch ex As Exception
            ' Reached when the TLS setup throws, including the two exceptions raised after a
            ' failed handshake.
            objSocketKlient.Close()
        End Try
        Return
    End Sub
    ''' <summary>
    ''' Checks the "#tag:payload:digest#" envelope, decodes the base64 payload and runs the
    ''' requested module/operation. The payload is either a plain XML request or, when its first
    ''' decoded byte is not '&lt;', the root part of an MTOM message whose attachments come from
    ''' achDaneWeMtom. strDaneWy always receives an enveloped XML reply built from rtp, and the
    ''' function returns True on every path shown. Exceptions raised during parsing are not caught
    ''' here and reach aafRun.
    ''' </summary>
    Private Function aafRozkaz(ByVal strDaneWe As String, ByVal achDaneWeMtom As ArrayList, ByRef strDaneWy As String) As Boolean
        Dim rtp As New typRtpRamka
        ' Starting with an empty strDane gives every error reply an empty strDane element.
        rtp.odpowiedz.strDane = ""
        'sprawdzenie struktury podstawowej ramki
        If strDaneWe.Substring(0, 1) <> "#" OrElse
            strDaneWe.Substring(strDaneWe.Length - 1, 1) <> "#" Then
            'niewłaściwy znacznik ramki
            rtp.odpowiedz.status.intId = enuStatus.errZnacznik
        Else
            ' Removes both '#' markers, leaving "tag:payload:digest".
            strDaneWe = strDaneWe.Substring(1, strDaneWe.Length - 2)
            ' Base64 text never contains ':', so a well-formed request splits into exactly tag,
            ' payload and digest.
            Dim ar As String() = strDaneWe.Split(":"c) 'podział na tag, dane i walidacja
            ' An upper bound of 2 means exactly three fields.
            If ar.GetUpperBound(0) <> 2 Then
                'niewłaściwa ilość pól
                rtp.odpowiedz.status.intId = enuStatus.errStruktura
            ElseIf ar(0) <> "xml" AndAlso ar(0) <> "mtomb" Then
                'niewłaściwy tag
                rtp.odpowiedz.status.intId = enuStatus.errTag
            ElseIf modTools.aafSha1(ar(1)).Trim.ToUpper() <> ar(2).Trim.ToUpper() Then
                'niewłaściwa walidacja digest
                rtp.odpowiedz.status.intId = enuStatus.errDigest
            Else
                'sprawdzenie dekodowania base64
                rtp.odpowiedz.status.intId = enuStatus.errBase64
                ' errBase64 was stored just before this decode; from here on the first decoded
                ' byte chooses between the MTOM path and the plain XML path.
                Dim bout As Byte() = Convert.FromBase64String(ar(1))
                ' A payload that does not start with '<' is taken as MTOM multipart text, with
                ' headers before the root XML.
                If Convert.ToChar(bout(0)) <> "<"c Then
                    Dim xDokument As XmlDocument = Nothing
                    Dim strMtom As String = ""
                    strDaneWe = System.Text.Encoding.UTF8.GetString(bout)
                    'zawartość MTOM
                    Try
                        ' aafMtomDeserialize writes the attachments into a new temporary folder,
                        ' returns that folder's path and hands back the root XML through
                        ' xDokument. If it throws, strMtom stays empty and the MTOM-specific
                        ' processing below is skipped.
                        strMtom = aafMtomDeserialize(strDaneWe, achDaneWeMtom, xDokument)
                    Catch ex As Exception
                        rtp.odpowiedz.status.intId = enuStatus.errMtomDeserializacja
                    End Try
                    ' Releases the collected parts and forces a collection because MTOM transfers
                    ' can be large.
                    achDaneWeMtom.Clear()
                    achDaneWeMtom = Nothing
                    bout = Nothing
                    GC.Collect()
                    RaiseEvent aaeOdbiorMtomEnd()
                    ' Fields are found by tag name anywhere in the root XML, unlike the fixed
                    ' paths used by the plain XML branch; a missing tag throws here.
                    If strMtom.Trim.Length > 0 Then
                        rtp.odpowiedz.status.intId = enuStatus.errXml
                        rtp.zapytanie.intOchronaKlucz = CType(xDokument.GetElementsByTagName("intOchronaKlucz")(0).InnerText, Integer)
                        rtp.zapytanie.intOchronaPoziom = CType(xDokument.GetElementsByTagName("intOchronaPoziom")(0).InnerText, Integer)
                        rtp.odpowiedz.status.intId = enuStatus.errXmlModul
                        rtp.zapytanie.strModul = xDokument.GetElementsByTagName("strModul")(0).InnerText
                        rtp.odpowiedz.status.intId = enuStatus.errXmlOperacja
                        rtp.zapytanie.strOperacja = xDokument.GetElementsByTagName("strOperacja")(0).InnerText
                        rtp.odpowiedz.status.intId = enuStatus.errXmlDane
                        rtp.zapytanie.strDane = xDokument.GetElementsByTagName("dane")(0).InnerText
                        'cmdPodpisz.Asic
                        'cmdPodpisz.XmlDsig
                        'cmdPodpisz.eDowod-Xades
                        rtp.odpowiedz.status.intId = enuStatus.errXmlDane

                        ' In the MTOM path only modPodpisEl with cmdPodpisz.Asic is handled; its
                        ' files are already on disk in the folder named by strMtom.
                        If rtp.zapytanie.strModul = "modPodpisEl" AndAlso
                        rtp.zapytanie.strOperacja = "cmdPodpisz.Asic" Then
                            'Podpisz.Dane.Otwarte.DetachedMtom.Asic
                            rtp.odpowiedz.status.intId = enuStatus.errPodpis
                            'start z kontrolkami
                            Dim fPodpis As New frmPodpis
                            Dim daneWe As XmlNode = xDokument.GetElementsByTagName("dane")(0)
                            Dim strTytul As String = ""
                            Dim strDane As String = ""
                            Dim strCa As String = ""
                            ' Child names are matched case-insensitively; a value that is not
                            ' valid base64 is skipped and leaves its field empty.
                            For intX As Integer = 0 To daneWe.ChildNodes.Count - 1
                                If daneWe.ChildNodes(intX).Name.ToUpper = "strTytul".ToUpper Then
                                    Try
                                        strTytul = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                    Catch ex As Exception
                                    End Try
                                ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strDaneDoPodpisu".ToUpper Then
                                    Try
                                        strDane = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                    Catch ex As Exception
                                    End Try
                                ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strCa".ToUpper Then
                                    Try
                                        strCa = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                    Catch ex As Exception
                                    End Try
                                End If
                            Next
                            Try
                                ' Loads the CA data sent with the request; failures are ignored
                                ' and signing continues.
                                aapAplikacja.aapCertyfikatyNadrzedne.aafLoad(strCa)
                            Catch ex As Exception
                            End Try
                            Dim strZipSciezka As String = ""
                            Dim strFolderTempSciezka As String = ""
                            If strMtom.Trim.Length > 0 Then
                                ' Signs the contents of the attachment folder. On OK with both
                                ' returned paths set, the reply is base64 of a small <plik> XML
                                ' that carries the ZIP bytes, themselves base64.
                                Select Case fPodpis.aafPodpiszDetachedMtom(strTytul, strMtom, strZipSciezka, strFolderTempSciezka, "")
                                    Case frmPodpis.enuWynik.OK
                                        ' An OK result with an empty ZIP or temp path is reported
                                        ' as errPodpis.
                                        If strZipSciezka.Trim.Length = 0 OrElse strFolderTempSciezka.Trim.Length = 0 Then
                                            rtp.odpowiedz.status.intId = enuStatus.errPodpis  'anulowanie przez użytkownika
                                        Else
                                            rtp.odpowiedz.status.intId = enuStatus.Ok
                                            rtp.odpowiedz.strDane = Convert.ToBase64String(Encoding.UTF8.GetBytes("<plik><strNazwa>asic-wykreslenie.zip</strNazwa><strDaneB64>" & Convert.ToBase64String(IO.File.ReadAllBytes(strZipSciezka)) & "</strDaneB64></plik>"))
                                        End If
                                    Case frmPodpis.enuWynik.Anuluj
                                        rtp.odpowiedz.status.intId = enuStatus.Anuluj  'anulowanie przez użytkownika
                                    Case frmPodpis.enuWynik.Blad
                                        rtp.odpowiedz.status.intId = enuStatus.errPodpis  'anulowanie przez użytkownika
                                    Case Else
                                        'anulowanie przez użytkownika
                                End Select
                                Try
                                    ' The attachment folder is removed after signing whatever the
                                    ' outcome, and any deletion error is ignored.
                                    IO.Directory.Delete(strMtom, True)
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                        ' Frees the large buffers and XML used by the MTOM request.
                        GC.Collect()
                    End If
                Else
                    'Base64 4.2
                    strDaneWe = System.Text.Encoding.UTF8.GetString(bout)
                    'ModulEl 4.2
                    rtp.odpowiedz.status.intId = enuStatus.errXml
                    Dim xDokument As New System.Xml.XmlDocument
                    xDokument.LoadXml(strDaneWe)
                    ' Fixed paths from the root element; a missing node throws here, so the reply
                    ' is never built and aafRun ends the connection.
                    rtp.zapytanie.intOchronaKlucz = CInt(xDokument.SelectSingleNode("dokument/info/intOchronaKlucz").InnerText)
                    rtp.zapytanie.intOchronaPoziom = CInt(xDokument.SelectSingleNode("dokument/info/intOchronaPoziom").InnerText)
                    rtp.odpowiedz.status.intId = enuStatus.errXmlModul
                    rtp.zapytanie.strModul = xDokument.SelectSingleNode("dokument/info/strModul").InnerText
                    rtp.odpowiedz.status.intId = enuStatus.errXmlOperacja
                    rtp.zapytanie.strOperacja = xDokument.SelectSingleNode("dokument/info/strOperacja").InnerText
                    rtp.odpowiedz.status.intId = enuStatus.errXmlDane
                    ' InnerXml keeps the child markup of dane; the branches below read that node
                    ' again for their own fields.
                    rtp.zapytanie.strDane = xDokument.SelectSingleNode("dokument/zapytanie/dane").InnerXml
                    'cmdPodpisz.Asic
                    'cmdPodpisz.XmlDsig
                    'cmdPodpisz.eDowod-Xades
                    'cmdCertyfikat.Dane
                    rtp.odpowiedz.status.intId = enuStatus.errXmlDane
                    ' Stays in the reply when no module/operation pair below matches.
                    rtp.odpowiedz.status.intId = enuStatus.errXmlModulOpracja
                    ' XML-DSig signing: the fields are read from dane, then frmPodpis.aafPodpisz
                    ' writes the signed result straight into the reply's strDane.
                    If rtp.zapytanie.strModul = "modPodpisEl" AndAlso
                        rtp.zapytanie.strOperacja = "cmdPodpisz.XmlDsig" Then
                        ' aapAplikacja.aafUsersLoggedThread is called before any form is shown;
                        ' the eDowod and Xades-BES branches do the same.
                        aapAplikacja.aafUsersLoggedThread()
                        rtp.odpowiedz.status.intId = enuStatus.errPodpis
                        'start z kontrolkami
                        Dim fPodpis As New frmPodpis
                        Dim daneWe As XmlNode = xDokument.SelectSingleNode("dokument/zapytanie/dane")
                        Dim strTytul As String = ""
                        Dim strDane As String = ""
                        Dim strCa As String = ""
                        Dim strIdKlucza As String = ""
                        ' strTytul, strDaneDoPodpisu and strCa are base64 UTF-8, while
                        ' strIDKluczaPodmiotu is taken as plain text; decode failures leave the
                        ' field empty.
                        For intX As Integer = 0 To daneWe.ChildNodes.Count - 1
                            If daneWe.ChildNodes(intX).Name.ToUpper = "strTytul".ToUpper Then
                                Try
                                    strTytul = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strDaneDoPodpisu".ToUpper Then
                                Try
                                    strDane = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strCa".ToUpper Then
                                Try
                                    strCa = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strIDKluczaPodmiotu".ToUpper Then
                                Try
                                    strIdKlucza = daneWe.ChildNodes(intX).InnerText
                                Catch ex As Exception
                                End Try
                            End If
                        Next
                        Try
                            aapAplikacja.aapCertyfikatyNadrzedne.aafLoad(strCa)
                        Catch ex As Exception
                        End Try
                        ' The enuWynik result sets the status, and any value not listed keeps
                        ' errPodpis.
                        Select Case fPodpis.aafPodpisz(strTytul, strDane, rtp.odpowiedz.strDane, strIdKlucza, frmPodpis.enuPodpiszTryb.XmlDSig)
                            Case frmPodpis.enuWynik.OK
                                rtp.odpowiedz.status.intId = enuStatus.Ok
                            Case frmPodpis.enuWynik.Anuluj
                                rtp.odpowiedz.status.intId = enuStatus.Anuluj   'anulowanie przez użytkownika
                            Case frmPodpis.enuWynik.Blad
                                rtp.odpowiedz.status.intId = enuStatus.errPodpis
                            Case Else
                                'anulowanie przez użytkownika
                        End Select
                    ElseIf rtp.zapytanie.strModul = "modPodpisEl" AndAlso
                        rtp.zapytanie.strOperacja = "cmbCertyfikatDowod.Dane" Then
                        Dim daneWe As XmlNode = xDokument.SelectSingleNode("dokument/zapytanie/dane")
                        Dim fDowodOsobistyID As New frmGetDowodOsobistyID
                        ' Shows the form, and the reply carries base64 of aapCertyfikatDane
                        ' whatever the result; only the status reflects OK, cancel or error.
                        Dim wynikDowod As frmGetDowodOsobistyID.enuWynik = fDowodOsobistyID.aafGetDowodOsobistyID
                        rtp.odpowiedz.strDane = System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(fDowodOsobistyID.aapCertyfikatDane))
                        Select Case wynikDowod
                            Case frmGetDowodOsobistyID.enuWynik.OK
                                rtp.odpowiedz.status.intId = enuStatus.Ok
                            Case frmGetDowodOsobistyID.enuWynik.Anuluj
                                rtp.odpowiedz.status.intId = enuStatus.Anuluj
                            Case frmGetDowodOsobistyID.enuWynik.Blad
                                rtp.odpowiedz.status.intId = enuStatus.errPodpis
                            Case Else
                        End Select

                    ElseIf rtp.zapytanie.strModul = "modPodpisEl" AndAlso rtp.zapytanie.strOperacja = "cmdPodpisz.eDowod-Xades" Then
                        aapAplikacja.aafUsersLoggedThread()
                        rtp.odpowiedz.status.intId = enuStatus.errPodpis
                        'start z kontrolkami
                        Dim fPodpis As New frmPodpis
                        Dim daneWe As XmlNode = xDokument.SelectSingleNode("dokument/zapytanie/dane")
                        Dim strTytul As String = ""
                        Dim strDane As String = ""

                        For intX As Integer = 0 To daneWe.ChildNodes.Count - 1
                            If daneWe.ChildNodes(intX).Name.ToUpper = "strTytul".ToUpper Then
                                Try
                                    strTytul = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strDaneDoPodpisu".ToUpper Then
                                Try
                                    strDane = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                Catch ex As Exception
                                End Try
                            End If
                        Next

                        Select Case fPodpis.aafPodpiszDowodOsobisty(strTytul, strDane, rtp.odpowiedz.strDane)
                            Case frmPodpis.enuWynik.OK
                                rtp.odpowiedz.status.intId = enuStatus.Ok
                            Case frmPodpis.enuWynik.Anuluj
                                rtp.odpowiedz.status.intId = enuStatus.Anuluj   'anulowanie przez użytkownika
                            Case frmPodpis.enuWynik.Blad
                                rtp.odpowiedz.status.intId = enuStatus.errPodpis
                            Case Else
                        End Select

                    ElseIf rtp.zapytanie.strModul = "modPodpisEl" AndAlso
                        rtp.zapytanie.strOperacja = "cmdPodpisz.Xades-BES" Then
                        aapAplikacja.aafUsersLoggedThread()
                        rtp.odpowiedz.status.intId = enuStatus.errPodpis
                        'start z kontrolkami
                        Dim fPodpis As New frmPodpis
                        Dim daneWe As XmlNode = xDokument.SelectSingleNode("dokument/zapytanie/dane")
                        Dim strTytul As String = ""
                        Dim strDane As String = ""
                        Dim strCa As String = ""
                        Dim strIdKlucza As String = ""
                        For intX As Integer = 0 To daneWe.ChildNodes.Count - 1
                            If daneWe.ChildNodes(intX).Name.ToUpper = "strTytul".ToUpper Then
                                Try
                                    strTytul = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strDaneDoPodpisu".ToUpper Then
                                Try
                                    strDane = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strCa".ToUpper Then
                                Try
                                    strCa = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strIDKluczaPodmiotu".ToUpper Then
                                Try
                                    strIdKlucza = daneWe.ChildNodes(intX).InnerText
                                Catch ex As Exception
                                End Try
                            End If
                        Next
                        Try
                            aapAplikacja.aapCertyfikatyNadrzedne.aafLoad(strCa)
                        Catch ex As Exception
                        End Try
                        Select Case fPodpis.aafPodpisz(strTytul, strDane, rtp.odpowiedz.strDane, strIdKlucza, frmPodpis.enuPodpiszTryb.Xades_BES)
                            Case frmPodpis.enuWynik.OK
                                rtp.odpowiedz.status.intId = enuStatus.Ok
                            Case frmPodpis.enuWynik.Anuluj
                                rtp.odpowiedz.status.intId = enuStatus.Anuluj   'anulowanie przez użytkownika
                            Case frmPodpis.enuWynik.Blad
                                rtp.odpowiedz.status.intId = enuStatus.errPodpis
                            Case Else
                                'anulowanie przez użytkownika
                        End Select
                    ElseIf rtp.zapytanie.strModul = "modPodpisEl" AndAlso
                        rtp.zapytanie.strOperacja = "cmdCertyfikat.Dane" Then
                        'Podpisz.Dane.Otwarte
                        rtp.odpowiedz.status.intId = enuStatus.errPodpis
                        Dim fPodpis As New frmPodpis
                        '1.zwróć certyfikat
                        rtp.odpowiedz.strDane = fPodpis.aafCertyfikatDanePobierz()
                        rtp.odpowiedz.status.intId = enuStatus.Ok
                    ElseIf rtp.zapytanie.strModul = "modPoswiadczeniaEl" AndAlso
                        rtp.zapytanie.strOperacja = "cmdWeryfikuj.Asic" Then
                        'weryfikuj pliki asic
                        Dim fEl As New frmPodpis
                        rtp.odpowiedz.status.intId = enuStatus.errXml
                        Dim daneWe As XmlNode = xDokument.SelectSingleNode("dokument/zapytanie/dane")
                        Dim strNazwa As String = daneWe.SelectSingleNode("rejPlikPodpis/strNazwa").InnerText
                        Dim strTresc As String = daneWe.SelectSingleNode("rejPlikPodpis/strTresc").InnerText
                        rtp.odpowiedz.strDane = ""
                        rtp.odpowiedz.status.intId = enuStatus.errWeryfikacjaBlad
                        Select Case fEl.aafAsicWeryfikuj(strNazwa, strTresc)
                            Case frmPodpis.enuWynikWeryfikacji.Poprawny
                                rtp.odpowiedz.status.intId = enuStatus.Ok
                            Case frmPodpis.enuWynikWeryfikacji.Niepoprawny
                                rtp.odpowiedz.status.intId = enuStatus.errWeryfikacjaNiepoprawna
                            Case frmPodpis.enuWynikWeryfikacji.BladWeryfikacji
                                rtp.odpowiedz.status.intId = enuStatus.errWeryfikacjaBlad
                            Case Else
                        End Select
                    ElseIf rtp.zapytanie.strModul = "modPodpisEl" AndAlso
                        rtp.zapytanie.strOperacja = "cmdPodpisz.Asic" Then
                        'Podpisz.Dane.Otwarte.Rozmiar
                        rtp.odpowiedz.status.intId = enuStatus.errPodpis
                        Dim fPodpis As New frmPodpis
                        Dim daneWe As XmlNode = xDokument.SelectSingleNode("dokument/zapytanie/dane")
                        Dim strTytul As String = ""
                        Dim strDane As String = ""
                        Dim strCa As String = ""
                        Dim strIdKlucza As String = ""
                        Dim strUslugaUrl As String = ""
                        ' The minimum defaults to the installed version, so an absent, empty or
                        ' unparsable dtWersjaMin passes the strictly-greater check below.
                        Dim datWersjaMin As DateTime = DateTime.Parse(aapAplikacja.aapWersja)
                        Dim strWersjaMin As String = ""

                        For intX As Integer = 0 To daneWe.ChildNodes.Count - 1
                            If daneWe.ChildNodes(intX).Name.ToUpper = "strTytul".ToUpper Then
                                Try
                                    strTytul = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strDaneDoPodpisu".ToUpper Then
                                Try
                                    ' strDaneDoPodpisu is base64 of an XML document that lists
                                    ' <plik> elements.
                                    strDane = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerXml))
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strCa".ToUpper Then
                                Try
                                    strCa = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strIDKluczaPodmiotu".ToUpper Then
                                Try
                                    strIdKlucza = daneWe.ChildNodes(intX).InnerText
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "intSoapRozmiarMax".ToUpper Then
                                Try
                                    ' The size limit is stored on aapAplikacja, so it also applies
                                    ' to later requests until another request sends a new value.
                                    aapAplikacja.aapSoapRozmiarMax = CLng(daneWe.ChildNodes(intX).InnerText)
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "dtWersjaMin".ToUpper Then
                                Try
                                    strWersjaMin = daneWe.ChildNodes(intX).InnerText
                                    If strWersjaMin.Trim.Length > 0 Then
                                        datWersjaMin = DateTime.Parse(strWersjaMin)
                                    Else
                                        'BŁĄD
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        Next
                        Try
                            aapAplikacja.aapCertyfikatyNadrzedne.aafLoad(strCa)
                        Catch ex As Exception
                        End Try
                        ' The version gate compares dates strictly: equal versions pass, and a
                        ' newer minimum shows the message and answers Anuluj.
                        If datWersjaMin > DateTime.Parse(aapAplikacja.aapWersja) Then
                            Dim msg As String
                            msg = "Wersja programu appRennenexSign jest starsza, niż minimalna wymagana wersja przez system Rejestry Notarialne."
                            msg += vbNewLine & vbNewLine
                            msg += "Wymagana wersja: " + strWersjaMin
                            msg += vbNewLine
                            msg += "Zainstalowana wersja: " + aapAplikacja.aapWersja
                            msg += vbNewLine & vbNewLine
                            msg += "Program appRennenexSign korzysta z aktualizacji automatycznych, jednak do ich prawidłowego działania może okazać się konieczne utworzenie wyjątku w wykorzystywanym w kancelarii programie antywirusowym lub zaporze sieciowej."
                            Dim fKomunikat As New frmKomunikat(msg)
                            fKomunikat.ShowDialog()
                            rtp.odpowiedz.status.intId = enuStatus.Anuluj 'anulowanie przez użytkownika
                            rtp.odpowiedz.strDane = ""
                        Else
                            Dim xDaneWe As New XmlDocument
                            xDaneWe.LoadXml(strDane)
                            Dim strZipSciezka As String = ""
                            Dim strFolderTempSciezka As String = ""
                            ' Each plik element must have the file name as its first child and the
                            ' base64 content as its second; the order matters, not the element
                            ' names.
                            Dim xPliki As XmlNodeList = xDaneWe.GetElementsByTagName("plik")
                            If xPliki.Count > 0 Then
                                Dim strDirTemp As String = IO.Path.GetTempPath
                                Dim strDirKas As String
                                strDirKas = strDirTemp
                                ' A GUID-named folder under the temp path keeps concurrent
                                ' requests from sharing files.
                                strDirKas += IIf(Not strDirTemp.EndsWith("\"), "\", "") + Guid.NewGuid().ToString
                                IO.Directory.CreateDirectory(strDirKas)
                                Try
                                    For intX As Integer = 0 To xPliki.Count - 1
                                        ' aafSciezkaWKatalogu throws for names that resolve
                                        ' outside the folder; the catch below then shows the error
                                        ' and the status stays errPodpis.
                                        IO.File.WriteAllBytes(aafSciezkaWKatalogu(strDirKas, xPliki(intX).ChildNodes(0).InnerText), Convert.FromBase64String(xPliki(intX).ChildNodes(1).InnerText))
                                    Next
                                    Dim frmPodpis As New frmPodpis
                                    Dim wynik As frmPodpis.enuWynik = frmPodpis.aafPodpiszDetachedMtom(strTytul, strDirKas, strZipSciezka, strFolderTempSciezka, strIdKlucza)
                                    Select Case wynik
                                        Case frmPodpis.enuWynik.OK
                                            If strZipSciezka.Trim.Length = 0 OrElse strFolderTempSciezka.Trim.Length = 0 Then
                                                ' An OK result without both paths only shows a
                                                ' message box, and the status stays errPodpis.
                                                MessageBox.Show("Błąd podczas podpisywnania. Nie zapisano pliku ASIC.")
                                            Else
                                                Dim objFileInfo As New IO.FileInfo(strZipSciezka)
                                                Dim lngAsicSize As Long = objFileInfo.Length
                                                ' Compares the size of the finished ZIP with the
                                                ' limit. A larger file is not returned: the user
                                                ' sees both sizes and the reply is Anuluj with empty
                                                ' data.
                                                If objFileInfo.Length > aapAplikacja.aapSoapRozmiarMax Then
                                                    Dim strAsicSize As String = modTools.aafGetPlikRozmiar(lngAsicSize)
                                                    Dim SoapSize As String = modTools.aafGetPlikRozmiar(aapAplikacja.aapSoapRozmiarMax)
                                                    Dim msg As String
                                                    msg = "Rozmiar wybranych plików przekracza dopuszczalny limit."
                                                    msg += vbNewLine & vbNewLine
                                                    msg += "Limit wynosi: " & SoapSize
                                                    msg += vbNewLine
                                                    msg += "Rozmiar utworzonego pliku ASIC: " & strAsicSize
                                                    msg += vbNewLine & vbNewLine
                                                    msg += "Najczęstszą przyczyną tego błędu jest załączenie zeskanowanych dokumentów o wysokiej rozdzielczości. Proszę się upewnić, że treść wypisu/wyciągu jest tekstowym plikiem PDF, oraz sprawdzić czy istnieje możliwość zmniejszenia rozmiaru załączników."
                                                    Dim fKomunikat As New frmKomunikat(msg)
                                                    fKomunikat.ShowDialog()

                                                    rtp.odpowiedz.status.intId = enuStatus.Anuluj 'anulowanie przez użytkownika
                                                    rtp.odpowiedz.strDane = ""
                                                Else
                                                    ' The ZIP is returned base64 inside <plik> XML under
                                                    ' a fixed file name, and that XML is base64 again in
                                                    ' strDane.
                                                    Dim b64 As String = System.Convert.ToBase64String(System.IO.File.ReadAllBytes(strZipSciezka))
                                                    Dim xmlDana As String = "<plik>" &
                                                        "<strNazwa>asic-wykreslenie.zip</strNazwa>" &
                                                        "<strDaneB64>" & b64 & "</strDaneB64>" &
                                                        "</plik>"
                                                    rtp.odpowiedz.status.intId = enuStatus.Ok
                                                    rtp.odpowiedz.strDane = System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(xmlDana))
                                                End If
                                            End If
                                    End Select
                                Catch ex As Exception
                                    ' Any exception after the folder was created shows a message
                                    ' box; the status keeps its last value and Finally removes the
                                    ' folder.
                                    MessageBox.Show("Wystąpił błąd wewnętrzny programu: " & vbNewLine & vbNewLine & ex.Message, "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                Finally
                                    Try
                                        IO.Directory.Delete(strDirKas, True)
                                    Catch ex As Exception
                                    End Try
                                End Try
                            End If
                        End If
                    ElseIf rtp.zapytanie.strModul = "modPodpisEl" AndAlso
                        rtp.zapytanie.strOperacja = "cmdPodpisz.Xades-Detached" Then
                        'Podpisz.Xades-Detached
                        rtp.odpowiedz.status.intId = enuStatus.errPodpis
                        Dim fPodpis As New frmPodpis
                        Dim daneWe As XmlNode = xDokument.SelectSingleNode("dokument/zapytanie/dane")
                        Dim strTytul As String = ""
                        Dim strDane As String = ""
                        Dim strCa As String = ""
                        Dim strIdKlucza As String = ""
                        Dim strUslugaUrl As String = ""
                        Dim datWersjaMin As DateTime = DateTime.Parse(aapAplikacja.aapWersja)
                        Dim strWersjaMin As String = ""
                        For intX As Integer = 0 To daneWe.ChildNodes.Count - 1
                            If daneWe.ChildNodes(intX).Name.ToUpper = "strTytul".ToUpper Then
                                Try
                                    strTytul = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strDaneDoPodpisu".ToUpper Then
                                Try
                                    ' Here the base64 text is read from the first child of
                                    ' strDaneDoPodpisu, not from the element itself.
                                    strDane = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).ChildNodes(0).InnerText))
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strCa".ToUpper Then
                                Try
                                    strCa = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strIDKluczaPodmiotu".ToUpper Then
                                Try
                                    strIdKlucza = daneWe.ChildNodes(intX).InnerText
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strUslugaUrl".ToUpper Then
                                Try
                                    ' strUslugaUrl is decoded here but is not used further in this
                                    ' branch.
                                    strUslugaUrl = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "intSoapRozmiarMax".ToUpper Then
                                Try
                                    aapAplikacja.aapSoapRozmiarMax = CLng(daneWe.ChildNodes(intX).InnerText)
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "dtWersjaMin".ToUpper Then
                                Try
                                    strWersjaMin = daneWe.ChildNodes(intX).InnerText
                                    If strWersjaMin.Trim.Length > 0 Then
                                        datWersjaMin = DateTime.Parse(strWersjaMin)
                                    Else
                                        'BŁĄD
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        Next
                        Try
                            aapAplikacja.aapCertyfikatyNadrzedne.aafLoad(strCa)
                        Catch ex As Exception
                        End Try
                        If datWersjaMin > DateTime.Parse(aapAplikacja.aapWersja) Then
                            Dim msg As String
                            msg = "Wersja programu appRennenexSign jest starsza, niż minimalna wymagana wersja przez system Rejestry Notarialne."
                            msg += vbNewLine & vbNewLine
                            msg += "Wymagana wersja: " + strWersjaMin
                            msg += vbNewLine
                            msg += "Zainstalowana wersja: " + aapAplikacja.aapWersja
                            msg += vbNewLine & vbNewLine
                            msg += "Program appRennenexSign korzysta z aktualizacji automatycznych, jednak do ich prawidłowego działania może okazać się konieczne utworzenie wyjątku w wykorzystywanym w kancelarii programie antywirusowym lub zaporze sieciowej."
                            Dim fKomunikat As New frmKomunikat(msg)
                            fKomunikat.ShowDialog()
                            rtp.odpowiedz.status.intId = enuStatus.Anuluj 'anulowanie przez użytkownika
                            rtp.odpowiedz.strDane = ""
                        Else
                            Dim strDirTemp As String = IO.Path.GetTempPath
                            Dim strDirKas As String
                            strDirKas = strDirTemp
                            strDirKas += IIf(Not strDirTemp.EndsWith("\"), "\", "") + Guid.NewGuid().ToString
                            IO.Directory.CreateDirectory(strDirKas)
                            Dim xDokumentZalaczniki As New XmlDocument
                            xDokumentZalaczniki.LoadXml(strDane)
                            Dim listaZalacznikow As New ArrayList
                            ' Walks the top-level nodes and, in each one, every element's strNazwa
                            ' and strTresc children. For example,
                            ' <a><z><strNazwa>x.pdf</strNazwa><strTresc>QUJD</strTresc></z></a>
                            ' writes x.pdf containing "ABC".
                            For intX As Integer = 0 To xDokumentZalaczniki.ChildNodes.Count - 1
                                Dim xZalacznik As XmlNode = xDokumentZalaczniki.ChildNodes(intX)
                                Dim strNazwa As String = ""
                                Dim strTresc As String = ""
                                For intY As Integer = 0 To xZalacznik.ChildNodes.Count - 1
                                    Dim xZalacznikWe As XmlNode = xZalacznik.ChildNodes(intY)
                                    For intZ As Integer = 0 To xZalacznikWe.ChildNodes.Count - 1
                                        If xZalacznikWe.ChildNodes(intZ).Name.ToUpper = "strNazwa".ToUpper Then
                                            strNazwa = xZalacznikWe.ChildNodes(intZ).InnerText
                                        ElseIf xZalacznikWe.ChildNodes(intZ).Name.ToUpper = "strTresc".ToUpper Then
                                            strTresc = xZalacznikWe.ChildNodes(intZ).InnerText
                                        End If
                                    Next
                                    ' A missing strTresc decodes from an empty string and writes
                                    ' an empty file, and the name is still added to the list.
                                    Dim blob As Byte() = Convert.FromBase64String(strTresc)
                                    'zapisanie pliku
                                    System.IO.File.WriteAllBytes(aafSciezkaWKatalogu(strDirKas, strNazwa), blob)
                                    'dodanie identyfikatora pliku do collection(Tag)
                                    listaZalacznikow.Add(strNazwa)
                                Next
                            Next
                            Dim frmPodpis As New frmPodpis
                            Dim strAsicPath As String = ""
                            ' On OK, strDane holds the ASiC path returned through strAsicPath, not
                            ' the file content.
                            Select Case frmPodpis.aafPodpiszDetachedXadesAsic(strTytul, listaZalacznikow, strDirKas, strIdKlucza, strAsicPath)
                                Case frmPodpis.enuWynik.OK
                                    rtp.odpowiedz.status.intId = enuStatus.Ok
                                    rtp.odpowiedz.strDane = strAsicPath
                                Case frmPodpis.enuWynik.Blad
                                    rtp.odpowiedz.status.intId = enuStatus.errPodpis
                                    rtp.odpowiedz.strDane = ""
                                Case frmPodpis.enuWynik.Anuluj
                                    rtp.odpowiedz.status.intId = enuStatus.Anuluj
                                    rtp.odpowiedz.strDane = ""
                                Case Else
                            End Select
                            Try
                                ' Removes the folder of written attachments after signing.
                                IO.Directory.Delete(strDirKas, True)
                            Catch ex As Exception
                            End Try
                        End If
                    ElseIf rtp.zapytanie.strModul = "modKas" AndAlso
                        rtp.zapytanie.strOperacja = "cmdPodpisz.ApdAsic" Then
                        'cmdPodpisz.ApdAsic
                        rtp.odpowiedz.status.intId = enuStatus.errPodpis
                        Dim fPodpis As New frmPodpis
                        Dim daneWe As XmlNode = xDokument.SelectSingleNode("dokument/zapytanie/dane")
                        Dim strTytul As String = ""
                        Dim strDane As String = ""
                        Dim strCa As String = ""
                        Dim strIdKlucza As String = ""
                        Dim strUslugaUrl As String = ""
                        Dim datWersjaMin As DateTime = DateTime.Parse(aapAplikacja.aapWersja)
                        Dim strWersjaMin As String = ""
                        For intX As Integer = 0 To daneWe.ChildNodes.Count - 1
                            If daneWe.ChildNodes(intX).Name.ToUpper = "strTytul".ToUpper Then
                                Try
                                    strTytul = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strDaneDoPodpisu".ToUpper Then
                                Try
                                    ' InnerXml is kept raw here and parsed as XML below.
                                    strDane = daneWe.ChildNodes(intX).InnerXml
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strCa".ToUpper Then
                                Try
                                    strCa = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strIDKluczaPodmiotu".ToUpper Then
                                Try
                                    strIdKlucza = daneWe.ChildNodes(intX).InnerText
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strUslugaUrl".ToUpper Then
                                Try
                                    strUslugaUrl = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "intSoapRozmiarMax".ToUpper Then
                                Try
                                    aapAplikacja.aapSoapRozmiarMax = CLng(daneWe.ChildNodes(intX).InnerText)
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "dtWersjaMin".ToUpper Then
                                Try
                                    strWersjaMin = daneWe.ChildNodes(intX).InnerText
                                    If strWersjaMin.Trim.Length > 0 Then
                                        datWersjaMin = DateTime.Parse(strWersjaMin)
                                    Else
                                        'BŁĄD
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        Next
                        Try
                            aapAplikacja.aapCertyfikatyNadrzedne.aafLoad(strCa)
                        Catch ex As Exception
                        End Try
                        If datWersjaMin > DateTime.Parse(aapAplikacja.aapWersja) Then
                            Dim msg As String
                            msg = "Wersja programu appRennenexSign jest starsza, niż minimalna wymagana wersja przez system Rejestry Notarialne."
                            msg += vbNewLine & vbNewLine
                            msg += "Wymagana wersja: " + strWersjaMin
                            msg += vbNewLine
                            msg += "Zainstalowana wersja: " + aapAplikacja.aapWersja
                            msg += vbNewLine & vbNewLine
                            msg += "Program appRennenexSign korzysta z aktualizacji automatycznych, jednak do ich prawidłowego działania może okazać się konieczne utworzenie wyjątku w wykorzystywanym w kancelarii programie antywirusowym lub zaporze sieciowej."
                            Dim fKomunikat As New frmKomunikat(msg)
                            fKomunikat.ShowDialog()
                            rtp.odpowiedz.status.intId = enuStatus.Anuluj 'anulowanie przez użytkownika
                            rtp.odpowiedz.strDane = ""
                        Else
                            Dim xDokumentDane As New System.Xml.XmlDocument
                            xDokumentDane.LoadXml(strDane)
                            ' The InnerText of the whole loaded fragment is base64 of the
                            ' DokumentNot XML.
                            Dim strTrescKas As String = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(xDokumentDane.InnerText))

                            'parametry z DokumentNot.xml
                            Dim xDoc As New XmlDocument
                            xDoc.LoadXml(strTrescKas)
                            Dim nsmgr As XmlNamespaceManager
                            nsmgr = New XmlNamespaceManager(xDoc.NameTable)
                            ' XPath needs this prefix bound to the document's namespace; without
                            ' it the paths below would find nothing and InnerText would throw.
                            nsmgr.AddNamespace("not", "http://lorvivex.pl/rn/rejWypisy#20180101")
                            ' The trimmed operation name is passed to the web service call below.
                            Dim strOperacja As String = xDoc.SelectSingleNode("not:DokumentNot/not:operacja/not:strNazwa", nsmgr).InnerText.Trim
                            Dim xRepA As XmlNode = xDoc.SelectSingleNode("not:DokumentNot/not:strRepA", nsmgr)

                            Dim frmWypisKas As frmWypisKas
                            frmWypisKas = New frmWypisKas()
                            ' Cancelling the file-selection dialog answers Anuluj with empty data
                            ' and creates no folder.
                            If frmWypisKas.ShowDialog() = DialogResult.OK Then
                                Dim strDirTemp As String = IO.Path.GetTempPath
                                Dim strDirKas As String
                                strDirKas = strDirTemp
                                strDirKas += IIf(Not strDirTemp.EndsWith("\"), "\", "") + Guid.NewGuid().ToString
                                IO.Directory.CreateDirectory(strDirKas)
                                Try
                                    ' The folder gets DokumentNot.xml, the chosen document as
                                    ' DokumentNot plus its lowercased extension, and attachments
                                    ' numbered from 1. For example, a second attachment "Skan.PDF"
                                    ' becomes Zalacznik2.pdf.
                                    My.Computer.FileSystem.WriteAllText(strDirKas & "\" & "DokumentNot.xml", strTrescKas, False)
                                    Dim strExtension As String = IO.Path.GetExtension(frmWypisKas.aapDokumentNot)
                                    strExtension = strExtension.ToLower
                                    IO.File.Copy(frmWypisKas.aapDokumentNot, strDirKas & "\" & "DokumentNot" + strExtension)
                                    For intX As Integer = 0 To frmWypisKas.aapZalaczniki.Count - 1
                                        Dim info As New IO.FileInfo(frmWypisKas.aapZalaczniki(intX))
                                        IO.File.Copy(frmWypisKas.aapZalaczniki(intX), strDirKas & "\" & "Zalacznik" & (intX + 1).ToString + info.Extension.ToLower)
                                        info = Nothing
                                    Next
                                    Dim frmPodpis As New frmPodpis
                                    Dim strZipSciezka As String = ""
                                    Dim strFolderTempSciezka As String = ""
                                    Select Case frmPodpis.aafPodpiszDetachedMtom(strTytul, strDirKas, strZipSciezka, strFolderTempSciezka, strIdKlucza)
                                        Case frmPodpis.enuWynik.OK
                                            If strZipSciezka.Trim.Length = 0 OrElse strFolderTempSciezka.Trim.Length = 0 Then
                                                MessageBox.Show("Błąd podczas podpisywnania. Nie zapisano pliku ASIC.")
                                            Else
                                                Dim objFileInfo As New IO.FileInfo(strZipSciezka)
                                                Dim lngAsicSize As Long = objFileInfo.Length
                                                If objFileInfo.Length > aapAplikacja.aapSoapRozmiarMax Then
                                                    Dim strAsicSize As String = modTools.aafGetPlikRozmiar(lngAsicSize)
                                                    Dim SoapSize As String = modTools.aafGetPlikRozmiar(aapAplikacja.aapSoapRozmiarMax)
                                                    Dim msg As String
                                                    msg = "Rozmiar wybranych plików przekracza dopuszczalny limit."
                                                    msg += vbNewLine & vbNewLine
                                                    msg += "Limit wynosi: " & SoapSize
                                                    msg += vbNewLine
                                                    msg += "Rozmiar utworzonego pliku ASIC: " & strAsicSize
                                                    msg += vbNewLine & vbNewLine
                                                    msg += "Najczęstszą przyczyną tego błędu jest załączenie zeskanowanych dokumentów o wysokiej rozdzielczości. Proszę się upewnić, że załączony wypis/wyciąg jest plikiem PDF utworzonym w edytorze tekstu (np. Word, LibreOffice Writer), oraz sprawdzić czy istnieje możliwość zmniejszenia rozmiaru załączników."
                                                    Dim fKomunikat As New frmKomunikat(msg)
                                                    fKomunikat.ShowDialog()
                                                    rtp.odpowiedz.status.intId = enuStatus.Anuluj 'anulowanie przez użytkownika
                                                    rtp.odpowiedz.strDane = ""
                                                Else
                                                    'pomyślnie utworzony plik ASIC
                                                    'PODPISANY BASE64 ZIP - gotowy do interfejsu KAS
                                                    Dim strWynik As String = ""
                                                    Dim strWynikZewn As String = ""

                                                    ' Client certificate for the web service call, read
                                                    ' from an embedded resource. Any failure is ignored
                                                    ' and leaves this empty certificate in use.
                                                    Dim cert As New X509Certificate2

                                                    Try
                                                        Dim appName As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name
                                                        Dim resName As String = appName & ".crtRejestryNot_wsRennenexSign.pfx"
                                                        Dim resource As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resName)
                                                        ' The array is sized to the resource length and
                                                        ' filled with a single Read call.
                                                        Dim b(Convert.ToInt32(resource.Length) - 1) As Byte
                                                        resource.Read(b, 0, Convert.ToInt32(resource.Length))
                                                        resource.Close()
                                                        ' The import takes a file path, so the bytes go to a
                                                        ' randomly named temp file, which is deleted right
                                                        ' after loading.
                                                        Dim strName As String = System.IO.Path.Combine(System.IO.Path.GetTempPath, "rej-" & Guid.NewGuid.ToString)
                                                        System.IO.File.WriteAllBytes(strName, b)
                                                        cert = New X509Certificate2(strName, "<WS_PFX_PASSWORD_PLACEHOLDER>", X509KeyStorageFlags.MachineKeySet Or X509KeyStorageFlags.PersistKeySet)
                                                        System.IO.File.Delete(strName)
                                                    Catch ex As Exception
                                                    End Try

                                                    ' Assigning the WithEvents field hooks the send's
                                                    ' progress events to the handlers at the end of the
                                                    ' class.
                                                    objSOAP = New clsSOAP()
                                                    Dim blnAnulowanie As Boolean = False
                                                    ' The status is Ok whether or not the send succeeds,
                                                    ' and becomes Anuluj only when blnAnulowanie comes
                                                    ' back True; strWynik is returned either way.
                                                    If objSOAP.aafWebserwisSendKrs(strZipSciezka, strWynik, strWynikZewn, cert, blnAnulowanie, strOperacja, strUslugaUrl) Then
                                                        rtp.odpowiedz.status.intId = enuStatus.Ok
                                                        rtp.odpowiedz.strDane = strWynik
                                                    Else
                                                        rtp.odpowiedz.status.intId = enuStatus.Ok
                                                        If blnAnulowanie Then
                                                            rtp.odpowiedz.status.intId = enuStatus.Anuluj
                                                        End If
                                                        rtp.odpowiedz.strDane = strWynik
                                                    End If
                                                    Try
                                                        ' The signed ZIP is deleted after sending, and the
                                                        ' Finally below removes the working folder.
                                                        System.IO.File.Delete(strZipSciezka)
                                                    Catch ex As Exception
                                                    End Try
                                                    ' Setting the WithEvents field to Nothing unhooks
                                                    ' its handlers, so the cancel handler no longer
                                                    ' forwards to it.
                                                    objSOAP = Nothing
                                                    GC.Collect()
                                                End If
                                            End If
                                    End Select
                                Catch ex As Exception
                                    MessageBox.Show("Wystąpił błąd wewnętrzny programu: " & vbNewLine & vbNewLine & ex.Message, "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                Finally
                                    Try
                                        IO.Directory.Delete(strDirKas, True)
                                    Catch ex As Exception
                                    End Try
                                End Try
                            Else
                                rtp.odpowiedz.status.intId = enuStatus.Anuluj
                                rtp.odpowiedz.strDane = ""
                            End If
                        End If
                    ElseIf rtp.zapytanie.strModul = "modKas" AndAlso rtp.zapytanie.strOperacja = "cmdPodpisz.WypisAsic" Then
                        'cmdPodpisz.WypisAsic
                        rtp.odpowiedz.status.intId = enuStatus.errPodpis
                        Dim fPodpis As New frmPodpis
                        Dim daneWe As XmlNode = xDokument.SelectSingleNode("dokument/zapytanie/dane")
                        Dim strTytul As String = ""
                        Dim strDane As String = ""
                        Dim strCa As String = ""
                        Dim strIdKlucza As String = ""
                        Dim strUslugaUrl As String = ""
                        Dim datWersjaMin As DateTime = DateTime.Parse(aapAplikacja.aapWersja)
                        Dim strWersjaMin As String = ""
                        For intX As Integer = 0 To daneWe.ChildNodes.Count - 1
                            If daneWe.ChildNodes(intX).Name.ToUpper = "strTytul".ToUpper Then
                                Try
                                    strTytul = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strDaneDoPodpisu".ToUpper Then
                                Try
                                    strDane = daneWe.ChildNodes(intX).InnerXml
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strCa".ToUpper Then
                                Try
                                    strCa = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strIDKluczaPodmiotu".ToUpper Then
                                Try
                                    strIdKlucza = daneWe.ChildNodes(intX).InnerText
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strUslugaUrl".ToUpper Then
                                Try
                                    strUslugaUrl = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "intSoapRozmiarMax".ToUpper Then
                                Try
                                    aapAplikacja.aapSoapRozmiarMax = CLng(daneWe.ChildNodes(intX).InnerText)
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "dtWersjaMin".ToUpper Then
                                Try
                                    strWersjaMin = daneWe.ChildNodes(intX).InnerText
                                    If strWersjaMin.Trim.Length > 0 Then
                                        datWersjaMin = DateTime.Parse(strWersjaMin)
                                    Else
                                        'BŁĄD
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        Next
                        Try
                            aapAplikacja.aapCertyfikatyNadrzedne.aafLoad(strCa)
                        Catch ex As Exception
                        End Try
                        If datWersjaMin > DateTime.Parse(aapAplikacja.aapWersja) Then
                            Dim msg As String
                            msg = "Wersja programu appRennenexSign jest starsza, niż minimalna wymagana wersja przez system Rejestry Notarialne."
                            msg += vbNewLine & vbNewLine
                            msg += "Wymagana wersja: " + strWersjaMin
                            msg += vbNewLine
                            msg += "Zainstalowana wersja: " + aapAplikacja.aapWersja
                            msg += vbNewLine & vbNewLine
                            msg += "Program appRennenexSign korzysta z aktualizacji automatycznych, jednak do ich prawidłowego działania może okazać się konieczne utworzenie wyjątku w wykorzystywanym w kancelarii programie antywirusowym lub zaporze sieciowej."
                            Dim fKomunikat As New frmKomunikat(msg)
                            fKomunikat.ShowDialog()
                            rtp.odpowiedz.status.intId = enuStatus.Anuluj 'anulowanie przez użytkownika
                            rtp.odpowiedz.strDane = ""
                        Else
                            Dim xDokumentDane As New System.Xml.XmlDocument
                            xDokumentDane.LoadXml(strDane)

                            Dim strTrescKas As String = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(xDokumentDane.InnerText))
                            'parametry z DokumentNot.xml
                            Dim xDoc As New XmlDocument
                            xDoc.LoadXml(strTrescKas)
                            Dim nsmgr As XmlNamespaceManager
                            nsmgr = New XmlNamespaceManager(xDoc.NameTable)
                            nsmgr.AddNamespace("not", "http://lorvivex.pl/rn/rejWypisy#20180101")
                            Dim strOperacja As String = xDoc.SelectSingleNode("not:DokumentNot/not:operacja/not:strNazwa", nsmgr).InnerText.Trim
                            Dim xRepA As XmlNode = xDoc.SelectSingleNode("not:DokumentNot/not:strRepA", nsmgr)

                            Dim frmWypisKas As New frmWypisKas
                            If frmWypisKas.ShowDialog() = DialogResult.OK Then
                                Dim strDirTemp As String = IO.Path.GetTempPath
                                Dim strDirKas As String
                                strDirKas = strDirTemp
                                'Katalog musi być tworzony w katalogu plików tymczasowych
                                'na sesji terminalowej - domyślnie w podkatalogu %USERPROFILE%/AppData/Local/Temp/
                                strDirKas += IIf(Not strDirTemp.EndsWith("\"), "\", "") + Guid.NewGuid().ToString

                                'Tworzenie katalogu tymczasowego
                                IO.Directory.CreateDirectory(strDirKas)

                                Try
                                    'Tworzenie pliku DokumentNot.xml
                                    My.Computer.FileSystem.WriteAllText(strDirKas & "\" & "DokumentNot.xml", strTrescKas, False)

                                    'Kopiowanie dokumentu
                                    Dim strExtension As String = IO.Path.GetExtension(frmWypisKas.aapDokumentNot)
                                    ' Unlike the ApdAsic branch, the extension keeps its case, so
                                    ' "Wypis.PDF" becomes DokumentNot.PDF.
                                    IO.File.Copy(frmWypisKas.aapDokumentNot, strDirKas & "\" & "DokumentNot" + strExtension)

                                    'Kopiowanie załączników
                                    For intX As Integer = 0 To frmWypisKas.aapZalaczniki.Count - 1
                                        Dim info As New IO.FileInfo(frmWypisKas.aapZalaczniki(intX))
                                        IO.File.Copy(frmWypisKas.aapZalaczniki(intX), strDirKas & "\" & "Zalacznik" & (intX + 1).ToString + info.Extension)
                                        info = Nothing
                                    Next

                                    Dim frmPodpis As New frmPodpis
                                    Dim strZipSciezka As String = ""
                                    Dim strFolderTempSciezka As String = ""
                                    Select Case frmPodpis.aafPodpiszDetachedMtom(strTytul, strDirKas, strZipSciezka, strFolderTempSciezka, strIdKlucza)
                                        Case frmPodpis.enuWynik.OK
                                            If strZipSciezka.Trim.Length = 0 OrElse strFolderTempSciezka.Trim.Length = 0 Then
                                                MessageBox.Show("Błąd podczas podpisywnania. Nie zapisano pliku ASIC.")
                                            Else
                                                Dim objFileInfo As New IO.FileInfo(strZipSciezka)
                                                Dim lngAsicSize As Long = objFileInfo.Length
                                                If objFileInfo.Length > aapAplikacja.aapSoapRozmiarMax Then
                                                    Dim strAsicSize As String = modTools.aafGetPlikRozmiar(lngAsicSize)
                                                    Dim SoapSize As String = modTools.aafGetPlikRozmiar(aapAplikacja.aapSoapRozmiarMax)
                                                    Dim msg As String
                                                    msg = "Rozmiar wybranych plików przekracza dopuszczalny limit."
                                                    msg += vbNewLine & vbNewLine
                                                    msg += "Limit wynosi: " & SoapSize
                                                    msg += vbNewLine
                                                    msg += "Rozmiar utworzonego pliku ASIC: " & strAsicSize
                                                    msg += vbNewLine & vbNewLine
                                                    msg += "Najczęstszą przyczyną tego błędu jest załączenie zeskanowanych dokumentów o wysokiej rozdzielczości. Proszę się upewnić, że załączony wypis/wyciąg jest plikiem PDF utworzonym w edytorze tekstu (np. Word, LibreOffice Writer), oraz sprawdzić czy istnieje możliwość zmniejszenia rozmiaru załączników."
                                                    Dim fKomunikat As New frmKomunikat(msg)
                                                    fKomunikat.ShowDialog()
                                                    rtp.odpowiedz.status.intId = enuStatus.Anuluj 'anulowanie przez użytkownika
                                                    rtp.odpowiedz.strDane = ""
                                                Else
                                                    'pomyślnie utworzony plik ASIC
                                                    'PODPISANY BASE64 PDF - gotowy do interfejsu KAS
                                                    Dim strWynik As String = ""
                                                    Dim strWynikZewn As String = ""

                                                    Dim cert As New X509Certificate2

                                                    Try
                                                        Dim appName As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name
                                                        Dim resName As String = appName & ".crtRejestryNot_wsRennenexSign.pfx"
                                                        Dim resource As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resName)
                                                        Dim b(Convert.ToInt32(resource.Length) - 1) As Byte
                                                        resource.Read(b, 0, Convert.ToInt32(resource.Length))
                                                        resource.Close()
                                                        Dim strName As String = System.IO.Path.Combine(System.IO.Path.GetTempPath, "rej-" & Guid.NewGuid.ToString)
                                                        System.IO.File.WriteAllBytes(strName, b)
                                                        cert = New X509Certificate2(strName, "<WS_PFX_PASSWORD_PLACEHOLDER>", X509KeyStorageFlags.MachineKeySet Or X509KeyStorageFlags.PersistKeySet)
                                                        System.IO.File.Delete(strName)
                                                    Catch ex As Exception
                                                    End Try

                                                    objSOAP = New clsSOAP()
                                                    Dim blnAnulowanie As Boolean = False
                                                    If objSOAP.aafWebserwisSendKrs(strZipSciezka, strWynik, strWynikZewn, cert, blnAnulowanie, strOperacja, strUslugaUrl) Then
                                                        rtp.odpowiedz.status.intId = enuStatus.Ok
                                                        rtp.odpowiedz.strDane = strWynik
                                                    Else
                                                        rtp.odpowiedz.status.intId = enuStatus.Ok
                                                        If blnAnulowanie Then
                                                            rtp.odpowiedz.status.intId = enuStatus.Anuluj
                                                        End If
                                                        rtp.odpowiedz.strDane = strWynik
                                                    End If
                                                    Try
                                                        System.IO.File.Delete(strZipSciezka)
                                                    Catch ex As Exception
                                                    End Try
                                                    objSOAP = Nothing
                                                    GC.Collect()
                                                End If
                                            End If
                                    End Select
                                Catch ex As Exception
                                    MessageBox.Show("Wystąpił błąd wewnętrzny programu: " & vbNewLine & vbNewLine & ex.Message, "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                Finally
                                    Try
                                        IO.Directory.Delete(strDirKas, True)
                                    Catch ex As Exception
                                    End Try
                                End Try
                            Else
                                rtp.odpowiedz.status.intId = enuStatus.Anuluj
                                rtp.odpowiedz.strDane = ""
                            End If
                        End If
                    ElseIf rtp.zapytanie.strModul = "modKrs" AndAlso rtp.zapytanie.strOperacja = "cmdPodpisz.XmlAsic" Then
                        'Podpisz.Dane.KRS.XMLAsic
                        rtp.odpowiedz.status.intId = enuStatus.errPodpis
                        Dim fPodpis As New frmPodpis
                        Dim daneWe As XmlNode = xDokument.SelectSingleNode("dokument/zapytanie/dane")
                        Dim strTytul As String = ""
                        Dim strDane As String = ""
                        Dim strCa As String = ""
                        Dim strIdKlucza As String = ""
                        Dim strUslugaUrl As String = ""
                        Dim datWersjaMin As DateTime = DateTime.Parse(aapAplikacja.aapWersja)
                        Dim strWersjaMin As String = ""
                        For intX As Integer = 0 To daneWe.ChildNodes.Count - 1
                            If daneWe.ChildNodes(intX).Name.ToUpper = "strTytul".ToUpper Then
                                Try
                                    strTytul = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strDaneDoPodpisu".ToUpper Then
                                Try
                                    strDane = daneWe.ChildNodes(intX).InnerXml
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strCa".ToUpper Then
                                Try
                                    strCa = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strIDKluczaPodmiotu".ToUpper Then
                                Try
                                    strIdKlucza = daneWe.ChildNodes(intX).InnerText
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "strUslugaUrl".ToUpper Then
                                Try
                                    strUslugaUrl = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(daneWe.ChildNodes(intX).InnerText))
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "intSoapRozmiarMax".ToUpper Then
                                Try
                                    aapAplikacja.aapSoapRozmiarMax = CLng(daneWe.ChildNodes(intX).InnerText)
                                Catch ex As Exception
                                End Try
                            ElseIf daneWe.ChildNodes(intX).Name.ToUpper = "dtWersjaMin".ToUpper Then
                                Try
                                    strWersjaMin = daneWe.ChildNodes(intX).InnerText
                                    If strWersjaMin.Trim.Length > 0 Then
                                        datWersjaMin = DateTime.Parse(strWersjaMin)
                                    Else
                                        'BŁĄD
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        Next
                        Try
                            aapAplikacja.aapCertyfikatyNadrzedne.aafLoad(strCa)
                        Catch ex As Exception
                        End Try
                        If datWersjaMin > DateTime.Parse(aapAplikacja.aapWersja) Then
                            Dim msg As String
                            msg = "Wersja programu appRennenexSign jest starsza, niż minimalna wymagana wersja przez system Rejestry Notarialne."
                            msg += vbNewLine & vbNewLine
                            msg += "Wymagana wersja: " + strWersjaMin
                            msg += vbNewLine
                            msg += "Zainstalowana wersja: " + aapAplikacja.aapWersja
                            msg += vbNewLine & vbNewLine
                            msg += "Program appRennenexSign korzysta z aktualizacji automatycznych, jednak do ich prawidłowego działania może okazać się konieczne utworzenie wyjątku w wykorzystywanym w kancelarii programie antywirusowym lub zaporze sieciowej."
                            Dim fKomunikat As New frmKomunikat(msg)
                            fKomunikat.ShowDialog()
                            rtp.odpowiedz.status.intId = enuStatus.Anuluj 'anulowanie przez użytkownika
                            rtp.odpowiedz.strDane = ""
                        Else
                            Dim xDokumentDane As New System.Xml.XmlDocument
                            xDokumentDane.LoadXml(strDane)
                            Dim strTrescKas As String = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(xDokumentDane.InnerText))
                            'parametry z DokumentNot.xml
                            Dim xDoc As New XmlDocument
                            xDoc.LoadXml(strTrescKas)
                            Dim nsmgr As XmlNamespaceManager
                            nsmgr = New XmlNamespaceManager(xDoc.NameTable)
                            nsmgr.AddNamespace("not", "http://lorvivex.pl/rn/rejWypisy#20180101")
                            Dim strOperacja As String = xDoc.SelectSingleNode("not:DokumentNot/not:operacja/not:strNazwa", nsmgr).InnerText.Trim
                            Dim xRepA As XmlNode = xDoc.SelectSingleNode("not:DokumentNot/not:strRepA", nsmgr)
                            Dim frmZalaczniki As New frmZalaczniki
                            If frmZalaczniki.ShowDialog() = DialogResult.OK Then
                                Dim strDirTemp As String = IO.Path.GetTempPath
                                Dim strDirKas As String
                                strDirKas = strDirTemp
                                strDirKas += IIf(Not strDirTemp.EndsWith("\"), "\", "") + Guid.NewGuid().ToString
                                IO.Directory.CreateDirectory(strDirKas)
                                Try
                                    My.Computer.FileSystem.WriteAllText(strDirKas & "\" & "DokumentNot.xml", strTrescKas, False)
                                    IO.File.Copy(frmZalaczniki.aapDokumentNot, strDirKas & "\" & "DokumentNot.pdf")
                                    For intX As Integer = 0 To frmZalaczniki.aapZalaczniki.Count - 1
                                        Dim info As New IO.FileInfo(frmZalaczniki.aapZalaczniki(intX))
                                        IO.File.Copy(frmZalaczniki.aapZalaczniki(intX), strDirKas & "\" & "Zalacznik" & (intX + 1).ToString + info.Extension)
                                        info = Nothing
                                    Next
                                    Dim frmPodpis As New frmPodpis
                                    Dim strZipSciezka As String = ""
                                    Dim strFolderTempSciezka As String = ""
                                    Select Case frmPodpis.aafPodpiszDetachedMtom(strTytul, strDirKas, strZipSciezka, strFolderTempSciezka, strIdKlucza)
                                        Case frmPodpis.enuWynik.OK
                                            If strZipSciezka.Trim.Length = 0 OrElse strFolderTempSciezka.Trim.Length = 0 Then
                                                MessageBox.Show("Błąd podczas podpisywnania. Nie zapisano pliku ASIC.")
                                            Else
                                                Dim objFileInfo As New IO.FileInfo(strZipSciezka)
                                                Dim lngAsicSize As Long = objFileInfo.Length
                                                If objFileInfo.Length > aapAplikacja.aapSoapRozmiarMax Then
                                                    Dim strAsicSize As String = modTools.aafGetPlikRozmiar(lngAsicSize)
                                                    Dim SoapSize As String = modTools.aafGetPlikRozmiar(aapAplikacja.aapSoapRozmiarMax)
                                                    Dim msg As String
                                                    msg = "Rozmiar wybranych plików przekracza dopuszczalny limit."
                                                    msg += vbNewLine & vbNewLine
                                                    msg += "Limit wynosi: " & SoapSize
                                                    msg += vbNewLine
                                                    msg += "Rozmiar utworzonego pliku ASIC: " & strAsicSize
                                                    msg += vbNewLine & vbNewLine
                                                    msg += "Najczęstszą przyczyną tego błędu jest załączenie zeskanowanych dokumentów o wysokiej rozdzielczości. Proszę się upewnić, że załączony wypis/wyciąg jest plikiem PDF utworzonym w edytorze tekstu (np. Word, LibreOffice Writer), oraz sprawdzić czy istnieje możliwość zmniejszenia rozmiaru załączników."
                                                    Dim fKomunikat As New frmKomunikat(msg)
                                                    fKomunikat.ShowDialog()
                                                    rtp.odpowiedz.status.intId = enuStatus.Anuluj 'anulowanie przez użytkownika
                                                    rtp.odpowiedz.strDane = ""
                                                Else
                                                    'pomyślnie utworzony plik ASIC
                                                    'PODPISANY BASE64 PDF - gotowy do interfejsu KAS
                                                    Dim strWynik As String = ""
                                                    Dim strWynikZewn As String = ""

                                                    Dim cert As New X509Certificate2

                                                    Try
                                                        Dim appName As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name
                                                        Dim resName As String = appName & ".crtRejestryNot_wsRennenexSign.pfx"
                                                        Dim resource As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resName)
                                                        Dim b(Convert.ToInt32(resource.Length) - 1) As Byte
                                                        resource.Read(b, 0, Convert.ToInt32(resource.Length))
                                                        resource.Close()
                                                        Dim strName As String = System.IO.Path.Combine(System.IO.Path.GetTempPath, "rej-" & Guid.NewGuid.ToString)
                                                        System.IO.File.WriteAllBytes(strName, b)
                                                        cert = New X509Certificate2(strName, "<WS_PFX_PASSWORD_PLACEHOLDER>", X509KeyStorageFlags.MachineKeySet Or X509KeyStorageFlags.PersistKeySet)
                                                        System.IO.File.Delete(strName)
                                                    Catch ex As Exception
                                                    End Try

                                                    objSOAP = New clsSOAP()
                                                    Dim blnAnulowanie As Boolean = False
                                                    If objSOAP.aafWebserwisSendKrs(strZipSciezka, strWynik, strWynikZewn, cert, blnAnulowanie, strOperacja, strUslugaUrl) Then
                                                        rtp.odpowiedz.status.intId = enuStatus.Ok
                                                        rtp.odpowiedz.strDane = strWynik
                                                    Else
                                                        rtp.odpowiedz.status.intId = enuStatus.Ok
                                                        If blnAnulowanie Then
                                                            rtp.odpowiedz.status.intId = enuStatus.Anuluj
                                                        End If
                                                        rtp.odpowiedz.strDane = strWynik
                                                    End If
                                                    Try
                                                        System.IO.File.Delete(strZipSciezka)
                                                    Catch ex As Exception
                                                    End Try
                                                    objSOAP = Nothing
                                                    GC.Collect()
                                                End If
                                            End If
                                    End Select
                                Catch ex As Exception
                                    MessageBox.Show("Wystąpił błąd wewnętrzny programu: " & vbNewLine & vbNewLine & ex.Message, "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                Finally
                                    Try
                                        IO.Directory.Delete(strDirKas, True)
                                    Catch ex As Exception
                                    End Try
                                End Try
                            Else
                                rtp.odpowiedz.status.intId = enuStatus.Anuluj
                                rtp.odpowiedz.strDane = ""
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' Fills both description strings from the final code. errTag, errStruktura and errZnacznik
        ' set neither, so their reply elements are empty.
        Select Case rtp.odpowiedz.status.intId
            Case enuStatus.Ok
                rtp.odpowiedz.status.strOpisSys = "Ok."
                rtp.odpowiedz.status.strOpisPub = "Ok."
            Case enuStatus.errDigest
                rtp.odpowiedz.status.strOpisSys = "Wystąpił błąd podczas wyznaczania skrótu."
                rtp.odpowiedz.status.strOpisPub = "Wystąpił błąd podczas wyznaczania skrótu."
            Case enuStatus.errBase64
                rtp.odpowiedz.status.strOpisSys = "Wystąpił błąd podczas dekodowania base64."
                rtp.odpowiedz.status.strOpisPub = "Wystąpił błąd podczas dekodowania base64."
            Case enuStatus.errXml
                rtp.odpowiedz.status.strOpisSys = "Wystąpił błąd podczas wczytywania XML."
                rtp.odpowiedz.status.strOpisPub = "Wystąpił błąd podczas wczytywania XML."
            Case enuStatus.errXmlModul
                rtp.odpowiedz.status.strOpisSys = "Podana nazwa modułu nie jest obługiwana."
                rtp.odpowiedz.status.strOpisPub = "Podana nazwa modułu nie jest obługiwana."
            Case enuStatus.errXmlOperacja
                rtp.odpowiedz.status.strOpisSys = "Podana operacja nie jest obługiwana."
                rtp.odpowiedz.status.strOpisPub = "Podana operacja nie jest obługiwana."
            Case enuStatus.errXmlDane
                rtp.odpowiedz.status.strOpisSys = "Otrzymane dane nie są poprawne."
                rtp.odpowiedz.status.strOpisPub = "Otrzymane dane nie są poprawne."
            Case enuStatus.errXmlModulOpracja
                rtp.odpowiedz.status.strOpisSys = "Podana moduł/operacja nie są obługiwane."
                rtp.odpowiedz.status.strOpisPub = "Podana moduł/operacja nie są obługiwane."
            Case enuStatus.errPodpis
                rtp.odpowiedz.status.strOpisSys = "Wystąpił błąd podczas składania podpisu elektronicznego."
                rtp.odpowiedz.status.strOpisPub = "Wystąpił błąd podczas składania podpisu elektronicznego."
            Case enuStatus.Anuluj
                rtp.odpowiedz.status.strOpisSys = "Akcja anulowana przez użytkownika."
                rtp.odpowiedz.status.strOpisPub = "Akcja anulowana przez użytkownika."
            Case enuStatus.errLogon
                rtp.odpowiedz.status.strOpisSys = "W systemie Windows zalogowany jest więcej niż jeden użytkownik."
                rtp.odpowiedz.status.strOpisPub = "W systemie Windows zalogowany jest więcej niż jeden użytkownik."
            Case enuStatus.errWeryfikacjaNiepoprawna
                rtp.odpowiedz.status.strOpisSys = "Wynik weryfikacji pliku ASIC negatywny."
                rtp.odpowiedz.status.strOpisPub = "Wynik weryfikacji pliku ASIC negatywny."
            Case enuStatus.errWeryfikacjaBlad
                rtp.odpowiedz.status.strOpisSys = "Wystąpił błąd podczas weryfikacji pliku ASIC."
                rtp.odpowiedz.status.strOpisPub = "Wystąpił błąd podczas weryfikacji pliku ASIC."
            Case enuStatus.errMtomDeserializacja
                rtp.odpowiedz.status.strOpisSys = "Nieprawidłowa struktura ramki MTOM."
                rtp.odpowiedz.status.strOpisPub = "Nieprawidłowa struktura ramki MTOM."
            Case enuStatus.errWebserwisWysylka
                rtp.odpowiedz.status.strOpisSys = "Wystapił błąd podczas nawiązywania połączenia z usługą zdalną."
                rtp.odpowiedz.status.strOpisPub = "Wystapił błąd podczas nawiązywania połączenia z usługą zdalną."
            Case enuStatus.errTag

            Case enuStatus.errStruktura

            Case enuStatus.errZnacznik

            Case Else
                rtp.odpowiedz.status.strOpisSys = "Wystąpił błąd nieznany."
                rtp.odpowiedz.status.strOpisPub = "Wystąpił błąd nieznany."
        End Select
        ' The reply shape is dokument/info (strTyp "O", module, operation, both protection values
        ' and aapAplikacja.aapWersja) plus dokument/odpowiedz (status with intId and both
        ' descriptions, and strDane). Module and operation are empty when parsing stopped early.
        Dim xDokumentWy As New XDocument
        xDokumentWy.Add(New XElement("dokument", ""))
        xDokumentWy.Elements("dokument").ElementAt(0).Add(New XElement("info", ""))
        xDokumentWy.Elements("dokument").Elements("info").ElementAt(0).Add(New XElement("strTyp", "O"))
        xDokumentWy.Elements("dokument").Elements("info").ElementAt(0).Add(New XElement("strModul", rtp.zapytanie.strModul))
        xDokumentWy.Elements("dokument").Elements("info").ElementAt(0).Add(New XElement("strOperacja", rtp.zapytanie.strOperacja))
        xDokumentWy.Elements("dokument").Elements("info").ElementAt(0).Add(New XElement("intOchronaPoziom", rtp.zapytanie.intOchronaPoziom))
        xDokumentWy.Elements("dokument").Elements("info").ElementAt(0).Add(New XElement("intOchronaKlucz", rtp.zapytanie.intOchronaKlucz))
        xDokumentWy.Elements("dokument").Elements("info").ElementAt(0).Add(New XElement("strAppRennenexSignWersja", aapAplikacja.aapWersja))
        xDokumentWy.Elements("dokument").ElementAt(0).Add(New XElement("odpowiedz", ""))
        xDokumentWy.Elements("dokument").Elements("odpowiedz").ElementAt(0).Add(New XElement("status", ""))
        ' The code is written as a number, for example errPodpis as -11.
        xDokumentWy.Elements("dokument").Elements("odpowiedz").Elements("status").ElementAt(0).Add(New XElement("intId", CInt(rtp.odpowiedz.status.intId)))
        xDokumentWy.Elements("dokument").Elements("odpowiedz").Elements("status").ElementAt(0).Add(New XElement("strOpisSys", rtp.odpowiedz.status.strOpisSys))
        xDokumentWy.Elements("dokument").Elements("odpowiedz").Elements("status").ElementAt(0).Add(New XElement("strOpisPub", rtp.odpowiedz.status.strOpisPub))
        xDokumentWy.Elements("dokument").Elements("odpowiedz").ElementAt(0).Add(New XElement("strDane", rtp.odpowiedz.strDane))
        ' The reply uses the same envelope the server accepts: base64 of the UTF-8 XML (ToString
        ' adds no declaration), then "#xml:", that text, ":", aafSha1 of that same base64 text,
        ' and "#".
        strDaneWy = Convert.ToBase64String(Encoding.UTF8.GetBytes(xDokumentWy.ToString))
        strDaneWy = "#xml:" & strDaneWy & ":" & aafSha1(strDaneWy) & "#"
        Return True
    End Function
    ''' <summary>
    ''' Shows a save dialog that opens on the desktop and adds an .xml extension when none is typed,
    ''' then writes strFileData as text. Cancel writes nothing, and a write error is shown in a
    ''' message box.
    ''' </summary>
    Private Sub aafSave(ByVal strFileName As String, ByVal strFileData As String)
        Dim saveFileData As SaveFileDialog
        saveFileData = New SaveFileDialog
        saveFileData.AddExtension = True
        saveFileData.DefaultExt = "xml"
        saveFileData.CheckPathExists = True
        saveFileData.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        If saveFileData.ShowDialog() = DialogResult.OK Then
            Try
                My.Computer.FileSystem.WriteAllText(saveFileData.FileName, strFileData, False)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Reads with one call straight from the socket's NetworkStream, bypassing TLS, and decodes the
    ''' whole 100001-byte buffer as UTF-8.
    ''' </summary>
    Private Function aafRead(ByRef objSocketKlient As TcpClient) As String
        Dim nss As NetworkStream = objSocketKlient.GetStream
        Dim buffer(100000) As [Byte]
        Dim numberOfBytesRead As Int32 = nss.Read(buffer, 0, buffer.Length)
        Return System.Text.Encoding.UTF8.GetString(buffer)
    End Function
    ''' <summary>
    ''' Writes UTF-8 text straight to the socket's NetworkStream, outside TLS and without WebSocket
    ''' framing.
    ''' </summary>
    Private Sub aafWrite(ByRef objSocketKlient As TcpClient, strDaneWy As String)
        Dim nss As NetworkStream = objSocketKlient.GetStream
        Dim byteSend As Byte() = Encoding.UTF8.GetBytes(strDaneWy)
        nss.Write(byteSend, 0, byteSend.Length)
    End Sub
    ''' <summary>
    ''' aafRun uses this for every reply, including the "OK" acknowledgements of MTOM parts.
    ''' </summary>
    Private Sub aafWebsocketWriteSSL(ByRef objSslStream As SslStream, strDaneWy As String)
        ' Jedna niemaskowana ramka tekstowa WebSocket (FIN, opcode 1), długość wg RFC 6455
        Dim achDane As Byte() = Encoding.UTF8.GetBytes(strDaneWy)
        ' 0x81 sets FIN with opcode 1. No mask bit is set, so no mask key follows the length.
        Dim achNaglowek As New List(Of Byte) From {&H81}
        If achDane.Length <= 125 Then
            achNaglowek.Add(CByte(achDane.Length))
        ElseIf achDane.Length <= 65535 Then
            achNaglowek.Add(126)
            achNaglowek.Add(CByte((achDane.Length >> 8) And &HFF))
            achNaglowek.Add(CByte(achDane.Length And &HFF))
        Else
            achNaglowek.Add(127)
            ' Eight big-endian length bytes; since Length is an Integer, the first four are always
            ' zero.
            For intC As Integer = 7 To 0 Step -1
                achNaglowek.Add(CByte((CLng(achDane.Length) >> (8 * intC)) And &HFF))
            Next
        End If
        ' Header and payload are written separately and then flushed, so the frame leaves as soon
        ' as this returns.
        objSslStream.Write(achNaglowek.ToArray(), 0, achNaglowek.Count)
        objSslStream.Write(achDane, 0, achDane.Length)
        objSslStream.Flush()
    End Sub
    Public Function ValidateCert(sender As Object, certificate As X509Certificate2, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Turns MTOM text and binary parts into files. It takes the boundary and the root XML out of
    ''' the header text, reads a name and Content-ID for each zalacznik element, and then walks the
    ''' stored parts: a header part selects an attachment by Content-ID, and the parts after it are
    ''' appended to that attachment's file until a part starts with a boundary. It returns the new
    ''' folder's path and hands back the root XML through xDokument.
    ''' </summary>
    Private Function aafMtomDeserialize(ByVal strRootPart As String, achBufory As ArrayList, ByRef xDokument As XmlDocument) As String
        Dim strTempDir As String = IO.Path.GetTempPath

        ' Object holds the IIf result, so the folder path is built by late-bound concatenation.
        Dim strDirKas As Object = strTempDir & IIf(Not strTempDir.EndsWith("\"), "\", "")
        Dim strAsicDir As String = strDirKas & Guid.NewGuid().ToString
        IO.Directory.CreateDirectory(strAsicDir)
        Dim strLinia As String = ""
        Dim strBoundary As String = ""
        Dim strRootPartXml As String = ""
        Dim blnIsBoundary As Boolean = False
        Dim blnIsXml As Boolean = False

        'najpierw musimy wyciąć część root content z danymi
        For intX As Integer = 0 To strRootPart.Length - 1
            ' Once the line contains boundary=, the characters after it, minus the quotes, form
            ' strBoundary. For example, boundary="abc" yields "abc": the opening quote is skipped,
            ' a, b and c are appended, and the closing quote ends the capture.
            If strLinia.Contains("boundary=") Then
                strLinia = ""
                blnIsBoundary = True
            End If
            If blnIsBoundary Then
                If strBoundary.Length > 0 AndAlso strRootPart(intX) = """" Then
                    blnIsBoundary = False
                ElseIf strRootPart(intX) <> """" Then
                    strBoundary += strRootPart(intX)
                End If
            End If
            ' A '<' at the start of a line starts XML capture, which runs to the end of that line
            ' including its LF, so the root XML must sit on lines that each begin with '<'.
            If strRootPart(intX) = "<" AndAlso Not blnIsXml AndAlso strLinia = "" Then
                blnIsXml = True
                strLinia = ""
            End If
            If blnIsXml Then
                strRootPartXml += strRootPart(intX)
            End If
            If strRootPart(intX) = ChrW(10) Then
                blnIsXml = False
                strLinia = ""
            Else
                strLinia += strRootPart(intX)
            End If
        Next
        strLinia = ""

        Dim xRootPart = New XmlDocument()
        ' Throws if no XML was captured; the caller then reports errMtomDeserializacja.
        xRootPart.LoadXml(strRootPartXml)
        xDokument = xRootPart

        'zaczytanie meta-danych z nagłówka XML
        Dim xmlZalaczniki As XmlNodeList
        ' Each zalacznik gives a base64 UTF-8 file name from strNazwa and a Content-ID from the
        ' href attribute on the first child of Dane, with "cid:" removed.
        xmlZalaczniki = xRootPart.GetElementsByTagName("zalacznik")
        Dim listaZalacznikow As New ArrayList
        For intX As Integer = 0 To xmlZalaczniki.Count - 1
            Dim strNazwa As String = ""
            Dim strCid As String = ""
            For intY As Integer = 0 To xmlZalaczniki(intX).ChildNodes.Count - 1
                If xmlZalaczniki(intX).ChildNodes(intY).Name = "strNazwa" Then
                    strNazwa = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(xmlZalaczniki(intX).ChildNodes(intY).InnerText))
                ElseIf xmlZalaczniki(intX).ChildNodes(intY).Name = "Dane" Then
                    For intAttrib As Integer = 0 To xmlZalaczniki(intX).ChildNodes(intY).ChildNodes(0).Attributes.Count - 1
                        If xmlZalaczniki(intX).ChildNodes(intY).ChildNodes(0).Attributes(intAttrib).Name = "href" Then
                            strCid = xmlZalaczniki(intX).ChildNodes(intY).ChildNodes(0).Attributes(intAttrib).Value.Replace("cid:", "")
                        End If
                    Next
                End If
            Next
            Dim achByteData As Byte()
            achByteData = New Byte() {}
            ' List position is the index later matched against Content-ID headers and used to
            ' choose the target file.
            listaZalacznikow.Add(New clsMtomZalacznik(strNazwa, strCid))
        Next

        '-----=_Part_140122_304792109.1536656012657
        'Content-Type: application/octet-stream; name=kyc.pdf
        'Content-Transfer-Encoding: binary
        'Content-ID: <082bae13-2940-461b-897f-73832b5bef97>
        'zaczynamy od indeksu dla jednego zalacznika

        strLinia = ""
        Dim blnBinary As Boolean = True
        Dim blnZalacznik As Boolean = False
        Dim intIndexZalacznik As Integer = -1

        ' Part order matters: header parts and content parts alternate. blnBinary means the next
        ' part is read as a header, and blnZalacznik means parts are appended to the selected
        ' file.
        For Each achBufor As Byte() In achBufory
            'get plain text
            'końcem binarnego bufora jest --Part danego pliku 
            If blnZalacznik Then
                'jeżeli w buforze końcówka boundary dla czytanego pliku - to wyłączam zapis do pliku i pomijam
                '------=_Part_140122_304792109.1536656012657--

                Dim byteCopy As Byte() = achBufor.Take(6).ToArray()
                Dim naglowek As String = Encoding.ASCII.GetString(byteCopy)
                ' A part starting with CRLF followed by "----", or with CRLF CRLF followed by
                ' "--", begins the next boundary. blnBinary turns True in this same pass, so the
                ' same part is read below as the next header or as the closing delimiter.
                If naglowek = vbCrLf & "----" OrElse naglowek = vbCrLf & vbCrLf & "--" Then
                    intIndexZalacznik = -1
                    blnZalacznik = False
                    blnBinary = True
                Else
                    ' Append mode lets one attachment span many parts; the name goes through
                    ' aafSciezkaWKatalogu, which throws for paths outside the folder.
                    Dim FS As New System.IO.FileStream(aafSciezkaWKatalogu(strAsicDir, DirectCast(listaZalacznikow(intIndexZalacznik), clsMtomZalacznik).aapNazwa), System.IO.FileMode.Append, System.IO.FileAccess.Write, System.IO.FileShare.ReadWrite)
                    FS.Write(achBufor, 0, achBufor.Length)
                    FS.Close()
                    achBufor = Nothing
                End If
                naglowek = ""
                byteCopy = Nothing
            End If
            If blnBinary Then
                Dim strPart As String = Encoding.UTF8.GetString(achBufor)

                'warunek na rozpoznanie linii z boundary i przejście do Part z zależnym kodowaniem (plain/utf8 i ascii-binary)
                If strPart.Trim() = "--" & strBoundary & "--" Then
                    Exit For
                End If

                'rozpoznanie jaki plik i jego cid - dana liniia plus 4-5 kolejnych
                Dim cid = aafGetCidFromHeader(strPart)

                'da się wykryć cid w wiersza z General Header (byf plain/ utf8)

                'sprawdzenie czy w strDaneWeMtom jest i w jakim indexie cid (zakres plików w archiwum asic) 
                For pliki As Integer = 0 To listaZalacznikow.Count - 1
                    ' The first attachment whose Content-ID equals the header's value is selected;
                    ' a header with no Content-ID yields "" and matches only an attachment with an
                    ' empty cid.
                    If DirectCast(listaZalacznikow(pliki), clsMtomZalacznik).aapCid = cid Then
                        'jeżeli tak to strLinia = pusta i wiemy który plik odbieramy w buforze
                        intIndexZalacznik = pliki
                        Exit For
                    End If
                Next
                ' A header part that matches no listed attachment aborts the whole
                ' deserialization.
                If intIndexZalacznik = -1 Then
                    Throw New Exception("Błąd podczas deserializacji wiadomości MTOM")
                End If
                'wejdziemy do zapisu w buforze od następnego cyklu bo to jest pusta linia przedzielająca nagłówek od ciała paczki danych archiwum
                blnZalacznik = True
                blnBinary = False
                strPart = ""
            End If
            'Immediately remove large unused variables from memory
            achBufor = New Byte(0) {}
            GC.Collect()
        Next
        ' Clears the caller's own list object, which is why aafRun creates a new list after each
        ' MTOM request.
        achBufory.Clear()
        achBufory = Nothing
        GC.Collect()
        Beep()
        ' The caller owns the returned folder and deletes it after signing.
        Return strAsicDir
    End Function
    ''' <summary>
    ''' Resolves strNazwa inside strKatalog and rejects any name that leaves it. For example, with
    ''' folder C:\T\x, "a.pdf" gives C:\T\x\a.pdf, while "..\x2\a" resolves to C:\T\x2\a and throws
    ''' IOException.
    ''' </summary>
    Private Function aafSciezkaWKatalogu(ByVal strKatalog As String, ByVal strNazwa As String) As String
        Dim strBaza As String = IO.Path.GetFullPath(strKatalog)
        ' The trailing separator makes the prefix test exact, so a sibling folder such as C:\T\x2
        ' cannot pass as C:\T\x.
        If Not strBaza.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then
            strBaza &= IO.Path.DirectorySeparatorChar.ToString()
        End If
        Dim strPelna As String = IO.Path.GetFullPath(strKatalog & "\" & strNazwa)
        ' The comparison ignores case, matching Windows path rules.
        If Not strPelna.StartsWith(strBaza, StringComparison.OrdinalIgnoreCase) Then
            Throw New IO.IOException("Nieprawidłowa nazwa pliku: " & strNazwa)
        End If
        Return strPelna
    End Function
    ''' <summary>
    ''' Returns the text between "Content-ID: &lt;" and the next '&gt;', matched case-insensitively,
    ''' or an empty string when no such header is found. For example, "Content-ID: &lt;ab-12&gt;"
    ''' yields "ab-12".
    ''' </summary>
    Friend Function aafGetCidFromHeader(ByVal strInput As String) As String
        Dim strCID = ""
        Dim cid = ""
        Dim strLinia = ""
        Dim blnIsCid As Boolean = False
        For i As Integer = 0 To strInput.Length - 1
            ' The test runs before the current character is added to the line, so it fires on the
            ' first character after '<', and that character becomes the first one of the ID.
            If strLinia.ToLowerInvariant().Contains("content-id: <") Then
                blnIsCid = True
                strLinia = ""
            End If
            If blnIsCid Then
                If strInput(i) = ">" Then
                    blnIsCid = False
                    strLinia = ""
                    strCID = cid
                    Exit For
                Else
                    cid += strInput(i)
                End If
            End If
            If strInput(i) = ChrW(10) Then
                strLinia = ""
            Else
                strLinia += strInput(i)
            End If
        Next
        Return strCID
    End Function
    Private Function aafServerRenneNexCertificateValidationCallback(ByVal sender As Object, ByVal certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Start of a send: clears any earlier cancel, resets and shows the progress window on top, and
    ''' refreshes it so it paints before the upload blocks the thread.
    ''' </summary>
    Private Sub objSOAP_aaeSoapWysylkaBegin() Handles objSOAP.aaeSoapWysylkaBegin
        Me._aapAnuluj = False
        If IsNothing(fProgress) Then
            fProgress = New frmSoapWysylkaProgress
        End If
        fProgress.aafStart()
        fProgress.TopMost = True
        fProgress.Height = 350
        fProgress.Show()
        fProgress.Refresh()
    End Sub
    ''' <summary>
    ''' Passes the percentage to the window unless the user has cancelled; at 100 it pumps messages
    ''' so the final state paints.
    ''' </summary>
    Private Sub objSOAP_aaeSoapWysylkaProgress(ByVal intProgress As Integer) Handles objSOAP.aaeSoapWysylkaProgress
        If Not _aapAnuluj Then
            If IsNothing(fProgress) Then
                fProgress = New frmSoapWysylkaProgress
            End If
            fProgress.TopMost = True
            fProgress.Show()
            fProgress.aafProgress(intProgress)
            If intProgress = 100 Then
                Application.DoEvents()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Switches the window to its waiting-for-response display unless the user has cancelled.
    ''' </summary>
    Private Sub objSOAP_aaeSoapWysylkaResponseWait() Handles objSOAP.aaeSoapWysylkaResponseWait
        If Not _aapAnuluj Then
            If IsNothing(fProgress) Then
                fProgress = New frmSoapWysylkaProgress
            End If
            fProgress.TopMost = True
            fProgress.Height = 350
            fProgress.Show()
            fProgress.aafResponseWait()
        End If
    End Sub
    ''' <summary>
    ''' Brings the window back to normal stacking and hides it; the instance is kept for the next
    ''' send.
    ''' </summary>
    Private Sub objSOAP_aaeSoapWysylkaEnd() Handles objSOAP.aaeSoapWysylkaEnd
        If IsNothing(fProgress) Then
            fProgress = New frmSoapWysylkaProgress
        End If
        fProgress.TopMost = True
        fProgress.Show()
        fProgress.TopMost = False
        fProgress.Hide()
    End Sub

    ''' <summary>
    ''' Marks the send as cancelled, hides the window and sets aapAnuluj on the active clsSOAP, if
    ''' any, so the send can stop.
    ''' </summary>
    Private Sub fProgress_aaeAnulujClick() Handles fProgress.aaeAnulujClick
        Me._aapAnuluj = True
        fProgress.Hide()
        If Not IsNothing(objSOAP) Then
            objSOAP.aapAnuluj = True
        End If
    End Sub
    ''' <summary>
    ''' Replaces the progress window with a new instance showing the error text, modally. The send's
    ''' event call waits until the user closes it, and the new instance becomes the WithEvents
    ''' target for later cancel clicks.
    ''' </summary>
    Private Sub objSOAP_aaeSoapWysylkaBlad(ByVal strBlad As String, ByVal strBladRed As String) Handles objSOAP.aaeSoapWysylkaBlad
        fProgress.Hide()
        fProgress = New frmSoapWysylkaProgress
        fProgress.TopMost = True
        fProgress.aafBlad(strBlad, strBladRed)
        fProgress.ShowDialog()
    End Sub
End Class
#Enable Warning IDE1006 ' Naming Styles
