' Stand-in: the registry's web page that calls the program over the TLS WebSocket on 127.0.0.1:9100.
'   PageClient request.xml        sends the file as "#xml:<base64>:<SHA-1>#" and prints the reply XML.
'   PageClient --mtom request.xml file...   sends the files as MTOM (see MtomFrames), prints the reply XML.
' It trusts the program's certificate, as a page told to trust it does.
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml.Linq

Public Module PageClient

    Public Function Sha1Hex(text As String) As String
        Using sha As SHA1 = SHA1.Create()
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "")
        End Using
    End Function

    ''' <summary>The envelope the page sends: #tag:base64:SHA-1 of the base64#.</summary>
    Public Function Envelope(tag As String, data As Byte()) As String
        Dim b64 As String = Convert.ToBase64String(data)
        Return "#" & tag & ":" & b64 & ":" & Sha1Hex(b64) & "#"
    End Function

    ''' <summary>A TLS connection to the program, upgraded to a WebSocket.</summary>
    Public Class Connection
        Implements IDisposable

        Private ReadOnly _client As TcpClient
        Public ReadOnly Stream As SslStream

        Public Sub New(Optional port As Integer = 9100, Optional timeoutMs As Integer = 600000)
            _client = New TcpClient("127.0.0.1", port)
            Stream = New SslStream(_client.GetStream(), False, Function(s, c, ch, e) True)
            Stream.AuthenticateAsClient("127.0.0.1", Nothing, Security.Authentication.SslProtocols.Tls12, False)
            Stream.ReadTimeout = timeoutMs
            Dim key As String = Convert.ToBase64String(Guid.NewGuid().ToByteArray())
            Dim head As String = "GET / HTTP/1.1" & vbCrLf & "Host: 127.0.0.1:" & port & vbCrLf &
                "Upgrade: websocket" & vbCrLf & "Connection: Upgrade" & vbCrLf &
                "Sec-WebSocket-Key: " & key & vbCrLf & "Sec-WebSocket-Version: 13" & vbCrLf & vbCrLf
            Dim bytes As Byte() = Encoding.ASCII.GetBytes(head)
            Stream.Write(bytes, 0, bytes.Length)
            Dim reply As New StringBuilder()
            ' The program ends its lines with Environment.NewLine: LF alone under Mono.
            Do Until reply.ToString().Replace(vbCr, "").EndsWith(vbLf & vbLf)
                Dim b As Integer = Stream.ReadByte()
                If b < 0 Then Throw New IOException("connection closed during the upgrade")
                reply.Append(ChrW(b))
            Loop
            If Not reply.ToString().StartsWith("HTTP/1.1 101") Then Throw New IOException("no upgrade: " & reply.ToString())
        End Sub

        ''' <summary>One masked frame (FIN set), written at once.</summary>
        Public Sub SendFrame(opcode As Integer, payload As Byte())
            Dim frame As New MemoryStream()
            frame.WriteByte(CByte(&H80 Or opcode))
            If payload.Length <= 125 Then
                frame.WriteByte(CByte(&H80 Or payload.Length))
            ElseIf payload.Length <= 65535 Then
                frame.WriteByte(&HFE)
                frame.WriteByte(CByte(payload.Length >> 8)) : frame.WriteByte(CByte(payload.Length And &HFF))
            Else
                frame.WriteByte(&HFF)
                For i As Integer = 7 To 0 Step -1
                    frame.WriteByte(CByte((CLng(payload.Length) >> (8 * i)) And &HFF))
                Next
            End If
            Dim mask As Byte() = Guid.NewGuid().ToByteArray().Take(4).ToArray()
            frame.Write(mask, 0, 4)
            For i As Integer = 0 To payload.Length - 1
                frame.WriteByte(payload(i) Xor mask(i Mod 4))
            Next
            Stream.Write(frame.ToArray(), 0, CInt(frame.Length))
            Stream.Flush()
        End Sub

        Public Sub SendText(text As String)
            SendFrame(1, Encoding.UTF8.GetBytes(text))
        End Sub

        ''' <summary>The payload of the next frame from the program, as text.</summary>
        Public Function ReceiveText() As String
            Dim head As Byte() = ReadExact(2)
            Dim len As Long = head(1) And &H7F
            If len = 126 Then
                Dim l As Byte() = ReadExact(2)
                len = (CLng(l(0)) << 8) Or l(1)
            ElseIf len = 127 Then
                Dim l As Byte() = ReadExact(8)
                len = 0
                For i As Integer = 0 To 7
                    len = (len << 8) Or l(i)
                Next
            End If
            Return Encoding.UTF8.GetString(ReadExact(CInt(len)))
        End Function

        Private Function ReadExact(count As Integer) As Byte()
            Dim buffer(count - 1) As Byte
            Dim offset As Integer = 0
            Do While offset < count
                Dim n As Integer = Stream.Read(buffer, offset, count - offset)
                If n <= 0 Then Throw New IOException("connection closed")
                offset += n
            Loop
            Return buffer
        End Function

        ''' <summary>Closes as a page does: a close frame, then the connection.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                SendFrame(8, New Byte() {})
            Catch
            End Try
            Stream.Dispose()
            _client.Close()
        End Sub
    End Class

    ''' <summary>Sends one request text and returns the program's reply text.</summary>
    Public Function Exchange(request As String) As String
        Using conn As New Connection()
            conn.SendText(request)
            Return conn.ReceiveText()
        End Using
    End Function

    ''' <summary>The reply's XML after its envelope and SHA-1 are checked.</summary>
    Public Function DecodeReply(reply As String) As String
        If Not (reply.StartsWith("#xml:") AndAlso reply.EndsWith("#")) Then Throw New InvalidDataException("reply without its marks: " & reply)
        Dim parts As String() = reply.Substring(1, reply.Length - 2).Split(":"c)
        If Sha1Hex(parts(1)) <> parts(2).ToUpperInvariant() Then Throw New InvalidDataException("reply SHA-1 does not match")
        Return Encoding.UTF8.GetString(Convert.FromBase64String(parts(1)))
    End Function

    ''' <summary>
    ''' The frames of an MTOM request as the program reads them: the text "#mtomb:<base64>:<SHA-1>#" whose
    ''' base64 is the root part (MIME headers with the boundary, then the request XML on one line, with a
    ''' zalacznik per file in dokument/zapytanie/dane: strNazwa in base64, Dane with xop:Include
    ''' href="cid:..."); then the multipart body in binary frames: each part's headers ("Content-ID: <cid>")
    ''' in a frame of their own, the file in chunks, and the closing delimiter; then the text "#mtome". partCids (default: the zalaczniki's) name the parts.
    ''' </summary>
    Public Function MtomFrames(requestXml As String, names As String(), files As Byte()(), Optional partCids As String() = Nothing, Optional chunk As Integer = 65536) As List(Of Byte())
        Dim boundary As String = "----=_Part_" & Guid.NewGuid().ToString("N")
        Dim cids As String() = names.Select(Function(n, i) "zalacznik" & i & "." & Guid.NewGuid().ToString("N") & "@page").ToArray()
        Dim xop As XNamespace = "http://www.w3.org/2004/08/xop/include"
        Dim doc As XDocument = XDocument.Parse(requestXml)
        For i As Integer = 0 To names.Length - 1
            doc.Root.Element("zapytanie").Element("dane").Add(New XElement("zalacznik",
                New XElement("strNazwa", Convert.ToBase64String(Encoding.UTF8.GetBytes(names(i)))),
                New XElement("Dane", New XElement(xop + "Include", New XAttribute(XNamespace.Xmlns + "xop", xop.NamespaceName), New XAttribute("href", "cid:" & cids(i))))))
        Next
        Dim root As String = "MIME-Version: 1.0" & vbCrLf &
            "Content-Type: multipart/related; boundary=""" & boundary & """; type=""application/xop+xml""; start=""<root@page>""; start-info=""text/xml""" & vbCrLf & vbCrLf &
            "--" & boundary & vbCrLf & "Content-Type: application/xop+xml; charset=UTF-8; type=""text/xml""" & vbCrLf &
            "Content-Transfer-Encoding: binary" & vbCrLf & "Content-ID: <root@page>" & vbCrLf & vbCrLf &
            doc.Root.ToString(SaveOptions.DisableFormatting) & vbCrLf
        Dim frames As New List(Of Byte()) From {Encoding.ASCII.GetBytes(Envelope("mtomb", Encoding.UTF8.GetBytes(root)))}
        For i As Integer = 0 To files.Length - 1
            frames.Add(Encoding.UTF8.GetBytes(If(i = 0, "", vbCrLf) & "--" & boundary & vbCrLf &
                "Content-Type: application/octet-stream; name=" & names(i) & vbCrLf & "Content-Transfer-Encoding: binary" & vbCrLf &
                "Content-ID: <" & If(partCids, cids)(i) & ">" & vbCrLf & vbCrLf))
            For offset As Integer = 0 To files(i).Length - 1 Step chunk
                frames.Add(files(i).Skip(offset).Take(chunk).ToArray())
            Next
        Next
        frames.Add(Encoding.ASCII.GetBytes(vbCrLf & "--" & boundary & "--" & vbCrLf))
        frames.Add(Encoding.ASCII.GetBytes("#mtome"))
        Return frames
    End Function

    ''' <summary>Sends MtomFrames' frames (text first and last, binary between), each but the last
    ''' answered "OK" (afterOk(i) runs then); returns the reply to "#mtome".</summary>
    Public Function SendMtom(conn As Connection, frames As List(Of Byte()), Optional afterOk As Action(Of Integer) = Nothing) As String
        For i As Integer = 0 To frames.Count - 1
            conn.SendFrame(If(i = 0 OrElse i = frames.Count - 1, 1, 2), frames(i))
            If i = frames.Count - 1 Then Exit For
            Dim ok As String = conn.ReceiveText()
            If ok <> "OK" Then Throw New InvalidDataException("frame " & i & " answered: " & ok)
            If afterOk IsNot Nothing Then afterOk(i)
        Next
        Return conn.ReceiveText()
    End Function

    Function Main(args As String()) As Integer
        If args.Length < 1 OrElse (args(0) = "--mtom" AndAlso args.Length < 3) Then
            Console.Error.WriteLine("usage: PageClient request.xml | PageClient --mtom request.xml file...")
            Return 2
        End If
        If args(0) = "--mtom" Then
            Dim paths As String() = args.Skip(2).ToArray()
            Using conn As New Connection()
                Console.WriteLine(DecodeReply(SendMtom(conn, MtomFrames(File.ReadAllText(args(1)),
                    paths.Select(Function(p) Path.GetFileName(p)).ToArray(), paths.Select(Function(p) File.ReadAllBytes(p)).ToArray()))))
            End Using
            Return 0
        End If
        Console.WriteLine(DecodeReply(Exchange(Envelope("xml", File.ReadAllBytes(args(0))))))
        Return 0
    End Function

End Module
