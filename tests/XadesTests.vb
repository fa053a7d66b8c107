Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Text
Imports System.Xml
Imports Microsoft.Xades

''' <summary>XAdES jobs (issue 5) through the WebSocket, the XAdES rules and clsNtp. Each test has the time servers' stand-in running unless it stops it.</summary>
<Collection("Program"), CloseForms>
Public Class XadesTests
    Implements IDisposable

    ''' <summary>
    ''' Path to the test authority's PEM. It is read anew for each request and passed to xmlsec1 as
    ''' the trusted root.
    ''' </summary>
    Private Shared ReadOnly CaPath As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), ".cache/appRennenexSign-certs/ca.crt")
    Private ReadOnly _program As ProgramFixture

    Public Sub New(program As ProgramFixture)
        _program = program
    End Sub

    ''' <summary>The time servers' stand-in answers again after a test that stopped it.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit creates and disposes a new instance for each test. Dispose therefore restores the
        ' SNTP responder that StopNtp removed, and the Nothing check leaves a running responder
        ' alone.
        If _program.Ntp Is Nothing Then _program.Ntp = New SntpServer.SntpResponder()
    End Sub

    ''' <summary>
    ''' Disposes the responder so nothing answers SNTP queries, and clears the field so Dispose
    ''' knows to recreate it. A second call does nothing more.
    ''' </summary>
    Private Sub StopNtp()
        If _program.Ntp IsNot Nothing Then _program.Ntp.Dispose()
        _program.Ntp = Nothing
    End Sub

    ''' <summary>
    ''' Defaults to modPodpisEl; the verification test passes modPoswiadczeniaEl.
    ''' </summary>
    Private Shared Function Send(operacja As String, dane As String, Optional modul As String = "modPodpisEl") As Task(Of XDocument)
        Return ProgramFixture.Send(ProgramFixture.Request(modul, operacja, dane))
    End Function

    ''' <summary>
    ''' Waits up to a minute, so a missing reply fails the assert rather than hanging, then parses
    ''' the first intId.
    ''' </summary>
    Private Shared Function Status(reply As Task(Of XDocument)) As Integer
        Assert.True(reply.Wait(60000))
        Return CInt(reply.Result.Descendants("intId").First().Value)
    End Function

    ''' <summary>
    ''' reply.Result would block on a pending task, so this is called only after Status has waited.
    ''' </summary>
    Private Shared Function Dane(reply As Task(Of XDocument)) As String
        Return Encoding.UTF8.GetString(Convert.FromBase64String(reply.Result.Descendants("strDane").First().Value))
    End Function

    ''' <summary>
    ''' Carries the title and the authority PEM, both base64. Callers append strDaneDoPodpisu and
    ''' any further fields.
    ''' </summary>
    Private Shared Function Common(tytul As String) As String
        Return "<strTytul>" & ProgramFixture.B64(tytul) & "</strTytul><strCa>" & ProgramFixture.B64(File.ReadAllText(CaPath)) & "</strCa>"
    End Function

    ''' <summary>In frmPodpis: chooses the valid certificate "Jan Testowy" and clicks Podpisz.</summary>
    Friend Shared Function ChooseAndSign() As frmPodpis
        Dim form As frmPodpis = ProgramFixture.WaitForPodpis()
        Dim list As ListView = CType(form.Controls.Find("lsvCertyfikaty", True)(0), ListView)
        ' Runs on the form's UI thread. First throws if the valid test certificate is not listed.
        ProgramFixture.OnUi(form, Sub() list.Items.Cast(Of ListViewItem)().First(Function(i) CType(i.Tag, X509Certificate2).Subject.Contains("CN=Jan Testowy")).Selected = True)
        ProgramFixture.Click(form, "cbtPodpisz")
        Return form
    End Function

    Private Shared Function CloseKomunikat() As String
        ' Waits up to 30 seconds for the message form; a missing form yields Nothing and fails
        ' NotNull.
        Dim form As frmKomunikat = ProgramFixture.WaitForForm(Of frmKomunikat)(30000)
        Assert.NotNull(form)
        ' The label text is read before Zamknij closes the form.
        Dim text As String = form.Controls.Find("lblKomunikat", True)(0).Text
        ProgramFixture.Click(form, "cbtZamknij")
        Return text
    End Function

    ''' <summary>Debian's xmlsec1 verifies the signature file, its references resolved in dir, up to the test authority.</summary>
    Friend Shared Function Xmlsec1Verifies(dir As String, signature As String) As Boolean
        ' The signature is written beside the signed files. The relative URIs of its references,
        ' such as a.txt, then resolve through the working directory.
        File.WriteAllText(Path.Combine(dir, "sig.xml"), signature)
        ' --trusted-pem makes the test authority the chain's root. --id-attr:Id SignedProperties
        ' lets the "#Id" reference find that element. Exit code 0 means verified.
        Dim psi As New ProcessStartInfo("xmlsec1", "--verify --trusted-pem """ & CaPath & """ --id-attr:Id SignedProperties sig.xml") With {
            .WorkingDirectory = dir, .UseShellExecute = False, .RedirectStandardError = True}
        Using p As Process = Process.Start(psi)
            ' Standard error is drained before WaitForExit, so a full pipe cannot leave the child
            ' and the wait blocked forever.
            p.StandardError.ReadToEnd()
            p.WaitForExit()
            Return p.ExitCode = 0
        End Using
    End Function

    Private Shared Function Sha256B64(data As Byte()) As String
        Using sha As SHA256 = SHA256.Create()
            Return Convert.ToBase64String(sha.ComputeHash(data))
        End Using
    End Function

    Private Shared Function Load(xml As String) As XmlDocument
        ' PreserveWhitespace keeps the text exactly as returned, so digests computed over it stay
        ' valid.
        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        doc.LoadXml(xml)
        Return doc
    End Function

    <Fact>
    Public Sub XadesBes_EnvelopedSignatureWithSigningTimeFromTheTimeServer()
        ' The request is sent first; its task completes only after ChooseAndSign answers the form.
        Dim reply = Send("cmdPodpisz.Xades-BES", Common("Akt XAdES") & "<strDaneDoPodpisu>" & ProgramFixture.B64("<akt><tresc>Umowa</tresc></akt>") & "</strDaneDoPodpisu>")
        ChooseAndSign()
        Assert.Equal(2, Status(reply))

        Dim doc As XmlDocument = Load(Dane(reply))
        Dim check As New SignedXml(doc)
        check.LoadXml(CType(doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)(0), XmlElement))
        Assert.True(check.CheckSignature())
        ' The signature covers the SignedProperties through their reference.
        Dim spRef As Reference = check.SignedInfo.References.Cast(Of Reference)().Single(Function(r) r.Type = "http://uri.etsi.org/01903#SignedProperties")
        Dim sp As XmlElement = CType(doc.GetElementsByTagName("SignedProperties", XadesSignedXml.XadesNamespaceUri)(0), XmlElement)
        ' The reference points at SignedProperties by its Id, so a change inside that element
        ' breaks the signature.
        Assert.Equal("#" & sp.GetAttribute("Id"), spRef.Uri)
        Dim time As XmlNode = doc.GetElementsByTagName("SigningTime", XadesSignedXml.XadesNamespaceUri)(0)
        ' The signing time must fall within the two minutes before now, both compared in UTC.
        Assert.InRange(DateTime.Parse(time.InnerText).ToUniversalTime(), DateTime.UtcNow.AddMinutes(-2), DateTime.UtcNow)
        ' Rewriting SigningTime and verifying again must fail, which proves the property is
        ' covered by the signature.
        time.InnerText = "2000-01-01T00:00:00Z"
        check = New SignedXml(doc)
        check.LoadXml(CType(doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)(0), XmlElement))
        Assert.False(check.CheckSignature())
    End Sub

    <Fact>
    Public Sub XadesBes_TimeServersSilent_ErrorKeepsTheFormThenAnulujReturnsOne()
        StopNtp()
        Dim reply = Send("cmdPodpisz.Xades-BES", Common("Akt XAdES") & "<strDaneDoPodpisu>" & ProgramFixture.B64("<akt/>") & "</strDaneDoPodpisu>")
        Dim form As frmPodpis = ChooseAndSign()
        ' The error message names a time server. The form stays visible, and the reply is still
        ' pending after a second. Only Anuluj then ends the request, with status 1.
        Assert.Contains("tempus2.gum.gov.pl", ProgramFixture.TakeMessage(30000))
        Assert.False(reply.Wait(1000))
        Assert.True(form.Visible)
        ProgramFixture.Click(form, "cbtAnuluj")
        Assert.Equal(1, Status(reply))
    End Sub

    <Fact>
    Public Sub XadesDetached_SignsTheFilesByNameWithTheirSha256()
        ' b.xml keeps a doubled space. xmlsec1 later recomputes the digests from the same text
        ' written to disk, so any change made to the content before hashing would fail
        ' verification.
        Dim files As New Dictionary(Of String, String) From {{"a.txt", "tekst A"}, {"b.xml", "<b  x=""1""><c/></b>"}}
        ' Each attachment carries a name and base64 content. The whole list is base64-encoded
        ' again inside an x element of strDaneDoPodpisu.
        Dim zal As String = "<zalaczniki>" & String.Concat(files.Select(Function(f) "<zalacznik><strNazwa>" & f.Key & "</strNazwa><strTresc>" & ProgramFixture.B64(f.Value) & "</strTresc></zalacznik>")) & "</zalaczniki>"
        Dim reply = Send("cmdPodpisz.Xades-Detached", Common("Zalaczniki") & "<strDaneDoPodpisu><x>" & ProgramFixture.B64(zal) & "</x></strDaneDoPodpisu>")
        ChooseAndSign()
        Assert.Equal(2, Status(reply))

        Dim doc As XmlDocument = Load(Dane(reply))
        ' The reply is an ASiC XAdESSignatures document, not an enveloped one.
        Assert.Equal("http://uri.etsi.org/02918/v1.2.1#", doc.DocumentElement.NamespaceURI)
        Assert.Equal("XAdESSignatures", doc.DocumentElement.LocalName)
        Dim refs = doc.GetElementsByTagName("Reference", SignedXml.XmlDsigNamespaceUrl).Cast(Of XmlElement)().ToList()
        ' The first two references carry the file names as URIs, in request order. Take(2) leaves
        ' later references, such as the one to SignedProperties, out of this check. Assert.All
        ' checks SHA-256 on every reference.
        Assert.Equal({"a.txt", "b.xml"}, refs.Take(2).Select(Function(r) r.GetAttribute("URI")))
        Assert.All(refs, Sub(r) Assert.Equal("http://www.w3.org/2001/04/xmlenc#sha256", r("DigestMethod", SignedXml.XmlDsigNamespaceUrl).GetAttribute("Algorithm")))
        ' Worked check: the digest of a.txt equals base64 SHA-256 of the UTF-8 bytes of "tekst A".
        Assert.Equal(Sha256B64(Encoding.UTF8.GetBytes("tekst A")), refs(0)("DigestValue", SignedXml.XmlDsigNamespaceUrl).InnerText)
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        For Each f In files
            File.WriteAllText(Path.Combine(dir, f.Key), f.Value)
        Next
        Assert.True(Xmlsec1Verifies(dir, doc.OuterXml))
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' The default limit of 10000000 lets the two small files through. Callers replace this whole
    ''' extra part to lower the limit or to add a minimal version.
    ''' </summary>
    Private Shared Function AsicDane(Optional extra As String = "<intSoapRozmiarMax>10000000</intSoapRozmiarMax>") As String
        Dim pliki As String = "<pliki><plik><strNazwa>a.txt</strNazwa><strDaneB64>" & ProgramFixture.B64("tekst A") & "</strDaneB64></plik>" &
            "<plik><strNazwa>b.xml</strNazwa><strDaneB64>" & ProgramFixture.B64("<b><c/></b>") & "</strDaneB64></plik></pliki>"
        Return Common("ASiC") & "<strDaneDoPodpisu>" & ProgramFixture.B64(pliki) & "</strDaneDoPodpisu>" & extra
    End Function

    <Fact>
    Public Sub Asic_ReturnsAZipOfTheFilesAndTheirSignature()
        Dim reply = Send("cmdPodpisz.Asic", AsicDane())
        ChooseAndSign()
        Assert.Equal(2, Status(reply))

        Dim plik As XElement = XElement.Parse(Dane(reply))
        ' The reply describes a file: its name, and the zip as base64.
        Assert.Equal("asic-wykreslenie.zip", plik.Element("strNazwa").Value)
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Using zip As New ZipArchive(New MemoryStream(Convert.FromBase64String(plik.Element("strDaneB64").Value)))
            ' Exactly four entries are expected. An ordinal sort puts
            ' "META-INF/podpis-signatures.xml" first, because 'M' (0x4D) sorts before 'a' (0x61),
            ' and "mimetype" last.
            Assert.Equal({"META-INF/podpis-signatures.xml", "a.txt", "b.xml", "mimetype"}, zip.Entries.Select(Function(e) e.FullName).OrderBy(Function(n) n, StringComparer.Ordinal))
            zip.ExtractToDirectory(dir)
        End Using
        ' The files are extracted at the top of the directory, and xmlsec1 writes sig.xml and runs
        ' there, so a.txt and b.xml resolve.
        Assert.True(Xmlsec1Verifies(dir, File.ReadAllText(Path.Combine(dir, "META-INF/podpis-signatures.xml"))))
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub Asic_OverTheSizeLimitOrBelowTheMinimalVersion_ShowsTheMessageAndReturnsOne()
        ' A limit of 100 makes the size message appear after the certificate is chosen. Closing it
        ' ends the request with status 1.
        Dim reply = Send("cmdPodpisz.Asic", AsicDane("<intSoapRozmiarMax>100</intSoapRozmiarMax>"))
        ChooseAndSign()
        Assert.Contains("Rozmiar wybranych plików przekracza dopuszczalny limit.", CloseKomunikat())
        Assert.Equal(1, Status(reply))

        ' This time the message appears without the certificate form, so no ChooseAndSign precedes
        ' CloseKomunikat.
        reply = Send("cmdPodpisz.Asic", AsicDane("<intSoapRozmiarMax>10000000</intSoapRozmiarMax><dtWersjaMin>2099-01-01</dtWersjaMin>"))
        Assert.Contains("Wymagana wersja: 2099-01-01", CloseKomunikat())
        Assert.Equal(1, Status(reply))
    End Sub

    ''' <summary>An ASiC whose META-INF/signatures.xml signs a ds:Object inside itself (Mono cannot resolve references to files):
    ''' by "Jan Testowy" with his certificate in KeyInfo, or with a key of its own given there as RSAKeyValue.</summary>
    Private Shared Function AsicDoWeryfikacji(tresc As String, zmien As Boolean, Optional zPodpisem As Boolean = True, Optional wlasnyKlucz As Boolean = False) As String
        Dim doc As New XmlDocument()
        doc.LoadXml("<asic:XAdESSignatures xmlns:asic=""http://uri.etsi.org/02918/v1.2.1#""/>")
        ' The signed content sits in a ds:Object with Id "dane" and is referenced as "#dane", so
        ' the reference resolves inside the signature itself.
        Dim data As XmlElement = doc.CreateElement("dokument")
        data.InnerText = tresc
        Dim sig As New SignedXml(doc)
        Using rsa As New RSACryptoServiceProvider(2048)
            Dim store As New X509Store(StoreLocation.CurrentUser)
            store.Open(OpenFlags.ReadOnly)
            ' Takes the valid test certificate with a private key from the current user's store.
            ' First throws if there is none.
            Dim jan As X509Certificate2 = store.Certificates.Cast(Of X509Certificate2)().First(Function(c) c.Subject.Contains("CN=Jan Testowy") AndAlso c.HasPrivateKey)
            store.Close()
            ' The signing key is either the test certificate's key or the fresh 2048-bit key.
            ' KeyInfo matches it: the certificate, or only the bare RSA public key.
            sig.SigningKey = If(wlasnyKlucz, rsa, jan.PrivateKey)
            sig.AddObject(New DataObject("dane", "", "", data))
            sig.AddReference(New Reference("#dane"))
            sig.KeyInfo = New KeyInfo()
            sig.KeyInfo.AddClause(If(wlasnyKlucz, CType(New RSAKeyValue(rsa), KeyInfoClause), New KeyInfoX509Data(jan)))
            sig.ComputeSignature()
            ' ImportNode brings the signature element into doc before it is appended under the
            ' root.
            doc.DocumentElement.AppendChild(doc.ImportNode(sig.GetXml(), True))
        End Using
        Dim xml As String = doc.OuterXml
        ' Uppercasing the content after signing changes the digested object, so the reference
        ' digest no longer matches. Replace changes every occurrence of the text.
        If zmien Then xml = xml.Replace(tresc, tresc.ToUpperInvariant())
        ' The archive is disposed, which writes its central directory, before ToArray runs.
        ' MemoryStream.ToArray still works after the stream is closed.
        Dim ms As New MemoryStream()
        Using zip As New ZipArchive(ms, ZipArchiveMode.Create)
            Using w As New StreamWriter(zip.CreateEntry("mimetype").Open())
                w.Write("application/vnd.etsi.asic-e+zip")
            End Using
            ' With zPodpisem False the container holds only mimetype, and the test expects -15 for
            ' it.
            If zPodpisem Then
                Using w As New StreamWriter(zip.CreateEntry("META-INF/signatures.xml").Open())
                    w.Write(xml)
                End Using
            End If
        End Using
        ' The base64 zip is wrapped with a file name, as the verification request expects.
        Return "<rejPlikPodpis><strNazwa>podpis.asice</strNazwa><strTresc>" & Convert.ToBase64String(ms.ToArray()) & "</strTresc></rejPlikPodpis>"
    End Function

    <Fact>
    Public Sub WeryfikujAsic_TwoWhenTheSignatureVerifies_MinusSixteenWhenChangedOrByAKeyOfItsOwn_MinusFifteenWithoutIt()
        StopNtp()
        ' The responder is stopped, yet the valid signature still verifies with status 2.
        Assert.Equal(2, Status(Send("cmdWeryfikuj.Asic", AsicDoWeryfikacji("akt notarialny", False), "modPoswiadczeniaEl")))
        Assert.Equal(-16, Status(Send("cmdWeryfikuj.Asic", AsicDoWeryfikacji("akt notarialny", True), "modPoswiadczeniaEl")))
        Assert.Equal(-15, Status(Send("cmdWeryfikuj.Asic", AsicDoWeryfikacji("akt notarialny", False, False), "modPoswiadczeniaEl")))
        ' A key made by the signer and placed in KeyInfo: the signature matches it, but no trusted certificate stands behind it.
        Assert.Equal(-16, Status(Send("cmdWeryfikuj.Asic", AsicDoWeryfikacji("akt notarialny", False, wlasnyKlucz:=True), "modPoswiadczeniaEl")))
    End Sub

    <Fact>
    Public Sub ClsNtp_AsksTheSecondServerWhenTheFirstIsSilent_ThrowsWhenNoneAnswers()
        StopNtp()
        Dim served As New DateTime(2001, 2, 3, 4, 5, 6, DateTimeKind.Utc)
        ' The test listens on loopback port 123 and answers by hand. Binding throws if the port is
        ' already taken.
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 123))
            Dim asked = Task.Run(Function() clsNtp.aafGetNetworkTime())
            Dim client As New IPEndPoint(IPAddress.Any, 0)
            ' The first query is read and left unanswered, so clsNtp has to move on and ask the
            ' next server.
            udp.Receive(client)                               ' tempus1: no answer
            Dim request As Byte() = udp.Receive(client)       ' tempus2
            ' Answer builds the 48-byte SNTP reply to this request carrying the served time.
            ' Receive filled client with the sender's endpoint, so the reply goes back to it.
            udp.Send(SntpServer.SntpResponder.Answer(request, served), 48, client)
            ' clsNtp returns the served UTC time converted to local time.
            Assert.Equal(served.ToLocalTime(), asked.Result)
        End Using
        ' Once the socket is closed nothing answers on port 123, so the call must throw.
        Assert.ThrowsAny(Of Exception)(Function() clsNtp.aafGetNetworkTime())
    End Sub
End Class
