' Stand-in: the registry's SOAP service (wsNotariat) at https://registry-service.example:9001/ws/wsNotariat.
'   RegistryService PFX PASSWORD FOLDER [LIMIT] [PORT]
' TLS with the registry certificate (stubs/certs). GET with ?wsdl answers the WSDL. POST takes the
' multipart/related (XOP) message that clsSOAP.aafWebserwisSendKrs sends: the attachment's SHA-256 must
' be the envelope's strTrescSha256 and the WS-Security signature over the Body must verify with the
' BinarySecurityToken's certificate; the zip is kept in FOLDER and a status is answered (HTTP 500 with
' the failed check's status otherwise). A body over LIMIT bytes gets 413.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Text
Imports System.Threading
Imports System.Xml

Public Class RegistryService
    Implements IDisposable

    Const Wsse As String = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd"
    Const Wsse11 As String = "http://docs.oasis-open.org/wss/oasis-wss-wssecurity-secext-1.1.xsd"
    Const Wsu As String = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd"
    Const Soap As String = "http://schemas.xmlsoap.org/soap/envelope/"

    Public ReadOnly Folder As String
    Public ReadOnly Limit As Long
    Private ReadOnly _cert As X509Certificate2
    Private ReadOnly _listener As TcpListener

    Public Sub New(pfx As String, password As String, folder As String, Optional limit As Long = Long.MaxValue, Optional port As Integer = 9001)
        _cert = New X509Certificate2(pfx, password)
        Me.Folder = folder
        Me.Limit = limit
        Directory.CreateDirectory(folder)
        _listener = New TcpListener(IPAddress.Loopback, port)
        _listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        _listener.Start()
        Dim t As New Thread(AddressOf Accept) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Stop()
    End Sub

    Private Sub Accept()
        Do
            Dim client As TcpClient
            Try
                client = _listener.AcceptTcpClient()
            Catch
                Return
            End Try
            Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            Using client
                Using ssl As New SslStream(client.GetStream())
                    ssl.AuthenticateAsServer(_cert, False, Authentication.SslProtocols.Tls12, False)
                    ssl.ReadTimeout = 60000
                    Dim head As New StringBuilder()
                    Do Until head.ToString().EndsWith(vbCrLf & vbCrLf)
                        Dim b As Integer = ssl.ReadByte()
                        If b < 0 Then Return
                        head.Append(ChrW(b))
                    Loop
                    Dim lines As String() = head.ToString().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                    Dim request As String() = lines(0).Split(" "c)
                    Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    For Each l As String In lines.Skip(1)
                        Dim i As Integer = l.IndexOf(":"c)
                        If i > 0 Then headers(l.Substring(0, i).Trim()) = l.Substring(i + 1).Trim()
                    Next
                    Dim length As Long = 0
                    If headers.ContainsKey("Content-Length") Then length = CLng(headers("Content-Length"))
                    If request(0) = "GET" AndAlso request(1).EndsWith("?wsdl", StringComparison.OrdinalIgnoreCase) Then
                        Answer(ssl, 200, "OK", Wsdl())
                    ElseIf request(0) <> "POST" Then
                        Answer(ssl, 404, "Not Found", "")
                    Else
                        ' The whole body is read first: the client writes all of it before it reads a reply.
                        Dim body As Byte() = ReadBody(ssl, length, length <= Limit)
                        If body Is Nothing Then Return
                        If length > Limit Then
                            Answer(ssl, 413, "Request Entity Too Large", "")
                        ElseIf request(1).Split("?"c)(0) <> "/ws/wsNotariat" Then
                            Answer(ssl, 404, "Not Found", Reply(-5, "Usługa " & request(1) & " nie istnieje."))
                        Else
                            Dim status As Integer = 0
                            Dim text As String = Receive(headers("Content-Type"), body, status)
                            Answer(ssl, If(status = 0, 200, 500), If(status = 0, "OK", "Internal Server Error"), Reply(status, text))
                        End If
                    End If
                End Using
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("RegistryService: " & ex.Message)
        End Try
    End Sub

    ''' <summary>length bytes of the body (kept when keep), or Nothing when the connection ends first.</summary>
    Private Shared Function ReadBody(s As Stream, length As Long, keep As Boolean) As Byte()
        Dim body(CInt(If(keep, length, 65536)) - 1) As Byte
        Dim got As Long = 0
        Do While got < length
            Dim n As Integer = s.Read(body, CInt(If(keep, got, 0)), CInt(Math.Min(length - got, If(keep, length - got, body.Length))))
            If n <= 0 Then Return Nothing
            got += n
        Loop
        Return body
    End Function

    Private Shared Sub Answer(s As Stream, code As Integer, reason As String, body As String)
        Dim data As Byte() = Encoding.UTF8.GetBytes(body)
        Dim head As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 " & code & " " & reason & vbCrLf &
            "Content-Type: text/xml; charset=utf-8" & vbCrLf & "Content-Length: " & data.Length & vbCrLf &
            "Connection: close" & vbCrLf & vbCrLf)
        s.Write(head, 0, head.Length)
        s.Write(data, 0, data.Length)
        s.Flush()
    End Sub

    ''' <summary>Checks the message and keeps its zip; status 0 when accepted, else the failed check's code.</summary>
    Private Function Receive(contentType As String, body As Byte(), ByRef status As Integer) As String
        Dim m As RegularExpressions.Match = RegularExpressions.Regex.Match(contentType, "boundary=""?([^"";]+)")
        If Not m.Success Then status = -1 : Return "Brak granicy części (boundary) w nagłówku Content-Type."
        Dim parts As List(Of KeyValuePair(Of String, Byte())) = SplitParts(body, Encoding.ASCII.GetBytes("--" & m.Groups(1).Value))
        If parts.Count = 0 Then status = -1 : Return "Komunikat nie zawiera części multipart/related."

        Dim envelope As New XmlDocument With {.PreserveWhitespace = True}
        Try
            envelope.LoadXml(Encoding.UTF8.GetString(parts(0).Value))
        Catch ex As XmlException
            status = -1 : Return "Koperta SOAP nie jest poprawnym dokumentem XML: " & ex.Message
        End Try
        Dim ns As New XmlNamespaceManager(envelope.NameTable)
        ns.AddNamespace("soapenv", Soap) : ns.AddNamespace("inc", "http://www.w3.org/2004/08/xop/include")
        ns.AddNamespace("ds", SignedXml.XmlDsigNamespaceUrl)
        Dim sha As XmlNode = envelope.SelectSingleNode("//zalacznik/strTrescSha256")
        Dim include As XmlElement = envelope.SelectSingleNode("//zalacznik/strTresc/inc:Include", ns)
        If sha Is Nothing OrElse include Is Nothing Then status = -1 : Return "Koperta nie zawiera elementu zalacznik z strTrescSha256 i inc:Include."
        Dim cid As String = "<" & include.GetAttribute("href").Replace("cid:", "") & ">"
        Dim zip As Byte() = parts.Where(Function(p) p.Key = cid).Select(Function(p) p.Value).FirstOrDefault()
        If zip Is Nothing Then status = -2 : Return "Brak części załącznika o Content-ID " & cid & "."
        Dim hex As String
        Using h As SHA256 = SHA256.Create()
            hex = BitConverter.ToString(h.ComputeHash(zip)).Replace("-", "").ToLowerInvariant()
        End Using
        If hex <> sha.InnerText.Trim().ToLowerInvariant() Then status = -3 : Return "Skrót SHA-256 załącznika (" & hex & ") różni się od strTrescSha256 (" & sha.InnerText & ")."

        Dim problem As String = CheckSignature(envelope, ns)
        If problem IsNot Nothing Then status = -4 : Return "Podpis WS-Security nie został zweryfikowany: " & problem

        Dim funkcja As String = envelope.SelectSingleNode("//strFunkcja")?.InnerText
        Dim name As String = DateTime.Now.ToString("yyyyMMdd-HHmmss-fff") & "-" & String.Join("_", (funkcja & "").Split(Path.GetInvalidFileNameChars())) & ".zip"
        File.WriteAllBytes(Path.Combine(Folder, name), zip)
        Return "Dokument został przyjęty (" & funkcja & ", " & zip.Length & " B)."
    End Function

    ''' <summary>Nothing when the Signature in wsse:Security covers the Body and verifies with the token's certificate.</summary>
    Private Shared Function CheckSignature(envelope As XmlDocument, ns As XmlNamespaceManager) As String
        Dim signature As XmlElement = envelope.SelectSingleNode("/soapenv:Envelope/soapenv:Header/*[local-name()='Security']/ds:Signature", ns)
        If signature Is Nothing Then Return "brak elementu ds:Signature w nagłówku wsse:Security."
        Dim token As XmlElement = Nothing
        For Each uri As String In {Wsse, Wsse11}
            If token Is Nothing Then token = envelope.GetElementsByTagName("BinarySecurityToken", uri).Cast(Of XmlElement)().FirstOrDefault()
        Next
        If token Is Nothing Then Return "brak elementu wsse:BinarySecurityToken."
        Dim cert As X509Certificate2
        Try
            cert = New X509Certificate2(Convert.FromBase64String(token.InnerText))
        Catch ex As Exception
            Return "certyfikat w BinarySecurityToken jest nieczytelny (" & ex.Message & ")."
        End Try
        Dim body As XmlElement = envelope.SelectSingleNode("/soapenv:Envelope/soapenv:Body", ns)
        Dim signed As New WsuSignedXml(envelope)
        signed.LoadXml(signature)
        If Not signed.SignedInfo.References.Cast(Of Reference)().Any(Function(r) r.Uri = "#" & body.GetAttribute("Id", Wsu)) Then
            Return "podpis nie obejmuje elementu Body."
        End If
        Try
            If signed.CheckSignature(cert, True) Then Return Nothing
            Return "wartość podpisu lub skrót Body nie zgadza się z certyfikatem " & cert.Subject & "."
        Catch ex As CryptographicException
            Return ex.Message
        End Try
    End Function

    ''' <summary>Finds the element that a reference names by its wsu:Id (or an Id in any namespace).</summary>
    Private Class WsuSignedXml
        Inherits SignedXml
        Public Sub New(d As XmlDocument)
            MyBase.New(d)
        End Sub
        Public Overrides Function GetIdElement(document As XmlDocument, idValue As String) As XmlElement
            Return If(MyBase.GetIdElement(document, idValue),
                document.SelectNodes("//*[@*[local-name()='Id']]").Cast(Of XmlElement)().FirstOrDefault(
                    Function(e) e.Attributes.Cast(Of XmlAttribute)().Any(Function(a) a.LocalName = "Id" AndAlso a.Value = idValue)))
        End Function
    End Class

    ''' <summary>The parts as (Content-ID, content), in order; the delimiter need not follow a line break.</summary>
    Private Shared Function SplitParts(body As Byte(), delimiter As Byte()) As List(Of KeyValuePair(Of String, Byte()))
        Dim result As New List(Of KeyValuePair(Of String, Byte()))
        Dim at As Integer = IndexOf(body, delimiter, 0)
        Do While at >= 0
            Dim start As Integer = at + delimiter.Length
            If start + 1 < body.Length AndAlso body(start) = 45 AndAlso body(start + 1) = 45 Then Exit Do
            Dim headEnd As Integer = IndexOf(body, {13, 10, 13, 10}, start)
            If headEnd < 0 Then Exit Do
            Dim nextAt As Integer = IndexOf(body, delimiter, headEnd + 4)
            If nextAt < 0 Then Exit Do
            Dim last As Integer = nextAt
            If last >= 2 AndAlso body(last - 2) = 13 AndAlso body(last - 1) = 10 Then last -= 2
            Dim id As String = ""
            For Each l As String In Encoding.ASCII.GetString(body, start, headEnd - start).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                If l.StartsWith("Content-ID:", StringComparison.OrdinalIgnoreCase) Then id = l.Substring(11).Trim()
            Next
            Dim content(last - headEnd - 5) As Byte
            Array.Copy(body, headEnd + 4, content, 0, content.Length)
            result.Add(New KeyValuePair(Of String, Byte())(id, content))
            at = nextAt
        Loop
        Return result
    End Function

    Private Shared Function IndexOf(data As Byte(), pattern As Byte(), from As Integer) As Integer
        For i As Integer = from To data.Length - pattern.Length
            Dim j As Integer = 0
            Do While j < pattern.Length AndAlso data(i + j) = pattern(j)
                j += 1
            Loop
            If j = pattern.Length Then Return i
        Next
        Return -1
    End Function

    Private Shared Function Reply(status As Integer, text As String) As String
        Dim statusXml As String = "<status><intStatus>" & status & "</intStatus><strStatusPl>" & SecurityElement.Escape(text) & "</strStatusPl></status>"
        Dim inner As String = If(status = 0, "<ws:OperacjaResponse>" & statusXml & "</ws:OperacjaResponse>",
            "<soapenv:Fault><faultcode>soapenv:Client</faultcode><faultstring>" & SecurityElement.Escape(text) & "</faultstring><detail>" & statusXml & "</detail></soapenv:Fault>")
        Return "<?xml version=""1.0"" encoding=""UTF-8""?><soapenv:Envelope xmlns:soapenv=""" & Soap & """ xmlns:ws=""http://ws.soap.example""><soapenv:Body>" & inner & "</soapenv:Body></soapenv:Envelope>"
    End Function

    Private Shared Function Wsdl() As String
        Return "<?xml version=""1.0"" encoding=""UTF-8""?>" &
            "<wsdl:definitions xmlns:wsdl=""http://schemas.xmlsoap.org/wsdl/"" xmlns:soap=""http://schemas.xmlsoap.org/wsdl/soap/"" xmlns:ws=""http://ws.soap.example"" targetNamespace=""http://ws.soap.example"" name=""wsNotariat"">" &
            "<wsdl:message name=""Operacja""/><wsdl:message name=""OperacjaResponse""/>" &
            "<wsdl:portType name=""wsNotariat""><wsdl:operation name=""Operacja""><wsdl:input message=""ws:Operacja""/><wsdl:output message=""ws:OperacjaResponse""/></wsdl:operation></wsdl:portType>" &
            "<wsdl:binding name=""wsNotariatBinding"" type=""ws:wsNotariat""><soap:binding style=""document"" transport=""http://schemas.xmlsoap.org/soap/http""/></wsdl:binding>" &
            "<wsdl:service name=""wsNotariat""><wsdl:port name=""wsNotariatPort"" binding=""ws:wsNotariatBinding""><soap:address location=""https://registry-service.example:9001/ws/wsNotariat""/></wsdl:port></wsdl:service>" &
            "</wsdl:definitions>"
    End Function

    Public Shared Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: RegistryService PFX PASSWORD FOLDER [LIMIT] [PORT]")
            Return 2
        End If
        Using New RegistryService(args(0), args(1), args(2), If(args.Length > 3, CLng(args(3)), Long.MaxValue), If(args.Length > 4, CInt(args(4)), 9001))
            Console.WriteLine("RegistryService: listening on 127.0.0.1:" & If(args.Length > 4, args(4), "9001"))
            Thread.Sleep(Timeout.Infinite)
        End Using
        Return 0
    End Function
End Class
