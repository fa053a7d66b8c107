Imports System.IO
Imports System.Text
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml

<Collection("Program"), CloseForms>
Public Class StoreSigningTests
    ''' <summary>
    ''' The directory under HOME holds the test certificate authority. Its ca.crt is read once, when
    ''' the class is first used. A missing file makes every test in the class fail at type
    ''' initialization.
    ''' </summary>
    Private Shared ReadOnly CertsDir As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), ".cache/appRennenexSign-certs")
    Private Shared ReadOnly TestCa As String = File.ReadAllText(Path.Combine(CertsDir, "ca.crt"))

    ''' <summary>
    ''' The fixture is accepted but not stored. Taking it ties the class to the "Program" collection
    ''' fixture, and every helper used here is static.
    ''' </summary>
    Public Sub New(program As ProgramFixture)
    End Sub

    ''' <summary>
    ''' Reads the first intId anywhere in the reply. In these tests 2 means signed and 1 means
    ''' cancelled. First throws on a reply without intId, and CInt throws on a non-number.
    ''' </summary>
    Private Shared Function Status(reply As XDocument) As Integer
        Return CInt(reply.Descendants("intId").First().Value)
    End Function

    ''' <summary>frmPodpis, once its certificate list is filled; the names of the listed certificates.</summary>
    Private Shared Function OpenPodpis(ByRef names As String()) As frmPodpis
        Dim form As frmPodpis = ProgramFixture.WaitForPodpis()
        ' Controls.Find with True searches nested containers. Indexing (0) throws if the control
        ' is absent.
        Dim list As ListView = CType(form.Controls.Find("lsvCertyfikaty", True)(0), ListView)
        Dim found As String() = Nothing
        ' The items are read inside OnUi because the ListView belongs to the form's UI thread.
        ' Each item's Tag holds its X509Certificate2, so Subject gives the distinguished name. The
        ' names go out ByRef because the return value is the form.
        ProgramFixture.OnUi(form, Sub() found = list.Items.Cast(Of ListViewItem)().Select(Function(i) CType(i.Tag, X509Certificate2).Subject).ToArray())
        names = found
        Return form
    End Function

    Private Shared Sub Choose(form As frmPodpis, subjectPart As String)
        Dim list As ListView = CType(form.Controls.Find("lsvCertyfikaty", True)(0), ListView)
        ' First throws when no listed certificate matches. A certificate hidden by the list filter
        ' therefore fails the test here, rather than another certificate being signed with.
        ProgramFixture.OnUi(form, Sub() list.Items.Cast(Of ListViewItem)().First(Function(i) CType(i.Tag, X509Certificate2).Subject.Contains(subjectPart)).Selected = True)
    End Sub

    Private Shared Function XmlDsigRequest(ca As String) As String
        ' Every field is base64-encoded through B64. strCa carries the PEM text of the test
        ' authority, and the data to sign is a small XML act.
        Return ProgramFixture.Request("modPodpisEl", "cmdPodpisz.XmlDsig",
            "<strTytul>" & ProgramFixture.B64("Podpis dokumentu") & "</strTytul><strDaneDoPodpisu>" & ProgramFixture.B64("<akt><tresc>Umowa</tresc></akt>") &
            "</strDaneDoPodpisu><strCa>" & ProgramFixture.B64(ca) & "</strCa>")
    End Function

    <Fact>
    Public Sub XmlDsig_SignsWithTheChosenStoreCertificate()
        ' Send returns at once with a pending task that completes only after the form is answered.
        ' The form is therefore driven after sending, and the task is awaited last.
        Dim reply As Task(Of XDocument) = ProgramFixture.Send(XmlDsigRequest(TestCa))
        Dim names As String() = Nothing
        Dim form As frmPodpis = OpenPodpis(names)
        Assert.Equal("Podpis dokumentu", form.Controls.Find("lblNaglowek", True)(0).Text)
        Assert.Contains(names, Function(n) n.Contains("CN=Jan Testowy"))
        ' With the default filter the expired test certificate is not listed.
        Assert.DoesNotContain(names, Function(n) n.Contains("CN=Anna Wygasla"))
        Choose(form, "CN=Jan Testowy")
        ProgramFixture.Click(form, "cbtPodpisz")
        ' Wait returns False after 30 seconds, so a missing reply fails the test instead of
        ' hanging the run.
        Assert.True(reply.Wait(30000))
        Assert.Equal(2, Status(reply.Result))

        ' PreserveWhitespace keeps the document exactly as signed. Reformatting it would change
        ' the digested content and make CheckSignature fail.
        Dim signed As New XmlDocument With {.PreserveWhitespace = True}
        signed.LoadXml(System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(reply.Result.Descendants("strDane").First().Value)))
        Dim check As New SignedXml(signed)
        ' Takes the first ds:Signature element. CheckSignature then verifies it with the key found
        ' in its KeyInfo.
        check.LoadXml(CType(signed.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)(0), XmlElement))
        Assert.Equal("http://www.w3.org/2001/04/xmldsig-more#rsa-sha256", check.SignatureMethod)
        Assert.True(check.CheckSignature())
        Assert.Equal("Umowa", signed.SelectSingleNode("/akt/tresc").InnerText)
    End Sub

    <Fact>
    Public Sub XmlDsig_RefusesNoChoiceAndTheExpiredCertificate_AnulujReturnsOne()
        Dim reply As Task(Of XDocument) = ProgramFixture.Send(XmlDsigRequest(TestCa))
        Dim names As String() = Nothing
        Dim form As frmPodpis = OpenPodpis(names)
        ' Clicking with nothing selected shows a message and keeps the form open, so the same
        ' request can go on.
        ProgramFixture.Click(form, "cbtPodpisz")
        Assert.Equal("Wybierz certyfikat !!!", ProgramFixture.TakeMessage(10000))
        Dim wazne As CheckBox = CType(form.Controls.Find("chkWazne", True)(0), CheckBox)
        ' Unchecking chkWazne lists the expired certificate too, which Choose needs in order to
        ' find it.
        ProgramFixture.OnUi(form, Sub() wazne.Checked = False)
        Choose(form, "CN=Anna Wygasla")
        ProgramFixture.Click(form, "cbtPodpisz")
        ' The expired certificate is refused at signing time, with its expiry date in the message.
        ' The form stays open, so Anuluj ends the request with status 1.
        Assert.Contains("Koniec okresu ważności certyfikatu: 2021-01-01", ProgramFixture.TakeMessage(10000))
        ProgramFixture.Click(form, "cbtAnuluj")
        Assert.True(reply.Wait(30000))
        Assert.Equal(1, Status(reply.Result))
    End Sub

    <Fact>
    Public Sub CertyfikatDane_ReturnsTheSubjectFields()
        ' This operation sends no data and only asks for a certificate. Its strDane is base64 XML
        ' holding the chosen certificate's subject fields.
        Dim reply As Task(Of XDocument) = ProgramFixture.Send(ProgramFixture.Request("modPodpisEl", "cmdCertyfikat.Dane", ""))
        Dim names As String() = Nothing
        Dim form As frmPodpis = OpenPodpis(names)
        Choose(form, "CN=Jan Testowy")
        ProgramFixture.Click(form, "cbtPodpisz")
        Assert.True(reply.Wait(30000))
        Assert.Equal(2, Status(reply.Result))
        ' Element returns Nothing for a missing field, so reading .Value fails the test with
        ' NullReferenceException.
        Dim dane As XElement = XElement.Parse(System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(reply.Result.Descendants("strDane").First().Value)))
        Assert.Equal("Jan", dane.Element("Imie").Value)
        Assert.Equal("Testowy", dane.Element("Nazwisko").Value)
        Assert.Equal("80010112345", dane.Element("Pesel").Value)
        Assert.Equal("1234567890", dane.Element("Nip").Value)
        Assert.Equal("Warszawa", dane.Element("Miejscowosc").Value)
        Assert.Equal("mazowieckie", dane.Element("Wojewodztwo").Value)
        Assert.Equal("Kancelaria Testowa", dane.Element("O").Value)
        Assert.Equal("Notariusz", dane.Element("OU").Value)
    End Sub

    <Fact>
    Public Sub SigningAskedFromAnotherThread_GivesTheCallerTheSignatureAndTheAsicPaths()
        ' frmPodpis lives on the tray's thread; a worker thread asks it to sign (Invoke), as the WebSocket thread may.
        Dim forms(1) As frmPodpis
        ' Both forms are created on the tray window's thread, so that thread owns them.
        ProgramFixture.OnUi(ProgramFixture.TrayWindow(), Sub()
                                                             For i As Integer = 0 To 1
                                                                 forms(i) = New frmPodpis()
                                                                 ' Reading Handle creates the window handle now, on
                                                                 ' the owning thread. Control.Invoke from a worker
                                                                 ' throws when no handle has been created.
                                                                 Dim handle As IntPtr = forms(i).Handle
                                                             Next
                                                         End Sub)
        Dim podpis As String = ""
        ' podpis is captured by the lambda and passed ByRef, so the base64 signature written by
        ' aafPodpisz is visible here after Wait.
        Dim wynik = Task.Run(Function() forms(0).aafPodpisz("Podpis z wątku", "<akt><tresc>Umowa</tresc></akt>", podpis, "", frmPodpis.enuPodpiszTryb.XmlDSig))
        XadesTests.ChooseAndSign()
        Assert.True(wynik.Wait(30000))
        Assert.Equal(frmPodpis.enuWynik.OK, wynik.Result)
        Assert.Contains("<tresc>Umowa</tresc>", Encoding.UTF8.GetString(Convert.FromBase64String(podpis)))

        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "umowa.txt"), "Umowa")
        Dim zip As String = "", folder As String = ""
        ' A second, fresh form handles this call. zip and folder come back ByRef: folder must
        ' equal the directory passed, and zip must name an existing file.
        wynik = Task.Run(Function() forms(1).aafPodpiszDetachedMtom("Pliki z wątku", dir, zip, folder, ""))
        XadesTests.ChooseAndSign()
        Assert.True(wynik.Wait(30000))
        Assert.Equal(frmPodpis.enuWynik.OK, wynik.Result)
        Assert.Equal(dir, folder)
        Assert.True(File.Exists(zip))
        File.Delete(zip)
        Directory.Delete(dir, True)
    End Sub
End Class
