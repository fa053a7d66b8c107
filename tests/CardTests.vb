Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports Net.Pkcs11Interop.X509Store

''' <summary>
''' The ID card jobs against the SoftHSM2 card of stubs/card: tests/run puts its driver, under the name
''' the code loads, into the tests' folder, which the program reads as its current folder.
''' </summary>
<Collection("Program"), CloseForms>
Public Class CardTests
    ''' <summary>
    ''' The card driver's Windows path, the same name the program loads; Karta opens it through
    ''' Pkcs11X509Store, so it resolves like the program's own load.
    ''' </summary>
    Private Const Sterownik As String = "C:\Program Files\PWPW\e-dowod\64\e-dowod-pkcs11-64.dll"
    ''' <summary>
    ''' The folder of the program's assembly. The constructor makes it current so the program finds
    ''' the driver there, and the no-driver test comes back to it afterwards.
    ''' </summary>
    Private Shared ReadOnly Folder As String = Path.GetDirectoryName(GetType(frmPodpis).Assembly.Location)

    Public Sub New(program As ProgramFixture)
        ' Runs before every test, because a test may leave another folder current and the card
        ' jobs only see the driver from this one.
        Directory.SetCurrentDirectory(Folder)
    End Sub

    ''' <summary>
    ''' Wraps the operation in a modPodpisEl request and sends it on a worker thread. The task
    ''' completes only when the job ends, so the test can work the forms meanwhile.
    ''' </summary>
    Private Shared Function Request(operacja As String, dane As String) As Task(Of XDocument)
        Return ProgramFixture.Send(ProgramFixture.Request("modPodpisEl", operacja, dane))
    End Function

    Private Shared Function Odpowiedz(reply As Task(Of XDocument), name As String) As String
        ' Waits up to 60 seconds. Then it returns the first element of that name anywhere in the
        ' reply, and First fails the test when there is none.
        Assert.True(reply.Wait(60000), "no reply")
        Return reply.Result.Descendants(name).First().Value
    End Function

    ''' <summary>xmlsec1's verdict on the signed document with the certificate's key only.</summary>
    Private Shared Function Xmlsec1Verifies(signed As String, cert As X509Certificate2) As Boolean
        ' A fresh folder for each call, so the fixed names cert.pem and signed.xml never meet an
        ' earlier run's files; it is removed with its contents before returning.
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(dir)
        ' Builds PEM from the certificate's DER bytes: base64 broken into lines, between the BEGIN
        ' and END lines, which is the form --pubkey-cert-pem reads.
        File.WriteAllText(Path.Combine(dir, "cert.pem"), "-----BEGIN CERTIFICATE-----" & vbLf & Convert.ToBase64String(cert.RawData, Base64FormattingOptions.InsertLineBreaks) & vbLf & "-----END CERTIFICATE-----" & vbLf)
        File.WriteAllText(Path.Combine(dir, "signed.xml"), signed)
        ' --id-attr declares Id as the ID attribute of XAdES SignedProperties, so the reference to
        ' those properties by Id resolves. Otherwise xmlsec1 could not check that reference.
        Dim p = Process.Start(New ProcessStartInfo("xmlsec1", "--verify --enabled-key-data key-name --pubkey-cert-pem cert.pem --id-attr:Id http://uri.etsi.org/01903/v1.3.2#:SignedProperties signed.xml") With {
            .WorkingDirectory = dir, .UseShellExecute = False, .RedirectStandardError = True})
        ' Error output is read to its end before WaitForExit, so a full pipe cannot hold xmlsec1
        ' back from exiting.
        p.StandardError.ReadToEnd()
        p.WaitForExit()
        Directory.Delete(dir, True)
        ' Exit code 0 is xmlsec1's success; any failure, including a bad reference, gives another
        ' code and so False.
        Return p.ExitCode = 0
    End Function

    Private Shared Function Karta() As X509Certificate2
        Using store As New Pkcs11X509Store(Sterownik, New ConstPinProvider(""))
            ' The first certificate on the token of the store's slot at index 2, opened with an
            ' empty PIN; only the certificate is read, so no login is needed.
            Return store.Slots(2).Token.Certificates(0).Info.ParsedCertificate
        End Using
    End Function

    <Fact>
    Public Sub CertyfikatDowodDane_KontynuujReturnsHolderName()
        ' Empty data: the job only reads the card. The reply waits for the form's answer.
        Dim reply = Request("cmbCertyfikatDowod.Dane", "")
        Dim f As frmGetDowodOsobistyID = ProgramFixture.WaitForForm(Of frmGetDowodOsobistyID)(20000)
        ' Kontynuuj is enabled only because the driver is found in the current folder; compare the
        ' test without it.
        Assert.True(f.cbtKontynuuj.Enabled)
        ProgramFixture.Click(f, "cbtKontynuuj")
        Assert.Equal("2", Odpowiedz(reply, "intId"))
        ' strDane carries the holder's name base64-encoded as UTF-8, which is why it is compared
        ' through B64.
        Assert.Equal(ProgramFixture.B64("Ewa Dowodowa"), Odpowiedz(reply, "strDane"))
    End Sub

    <Fact>
    Public Sub CertyfikatDowodDane_WithoutDriver_ShowsInstallNoticeAndCancels()
        Dim empty As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(empty)
        ' An empty current folder holds no driver, so the form shows its install notice and keeps
        ' Kontynuuj disabled.
        Directory.SetCurrentDirectory(empty)
        Try
            Dim reply = Request("cmbCertyfikatDowod.Dane", "")
            Dim f As frmGetDowodOsobistyID = ProgramFixture.WaitForForm(Of frmGetDowodOsobistyID)(20000)
            Assert.True(f.lblInfo3.Visible)
            Assert.False(f.cbtKontynuuj.Enabled)
            ProgramFixture.Click(f, "cbtAnuluj")
            ' Anuluj answers with intId 1, against 2 for a completed job.
            Assert.Equal("1", Odpowiedz(reply, "intId"))
        Finally
            ' Restores the driver's folder even when an assertion fails. Delete without recursion
            ' succeeds because nothing was written into the empty folder.
            Directory.SetCurrentDirectory(Folder)
            Directory.Delete(empty)
        End Try
    End Sub

    <Fact>
    Public Sub PodpiszEDowodXades_PinPanelThenEcdsaXadesVerifiedWithCardCertificate_AWrongPinSignsNothing()
        Dim dokument As String = "<akt><tresc>Akt notarialny 1/2026</tresc></akt>"
        ' Both the title and the document travel base64-encoded inside the request's dane.
        Dim dane As String = "<strTytul>" & ProgramFixture.B64("Wypis") & "</strTytul><strDaneDoPodpisu>" & ProgramFixture.B64(dokument) & "</strDaneDoPodpisu>"
        Dim reply = Request("cmdPodpisz.eDowod-Xades", dane)
        Dim f As frmPodpis = ProgramFixture.WaitForForm(Of frmPodpis)(20000)
        ' With an ID card job the PIN panel takes the place of the certificate list. Its button
        ' reads Kontynuuj until the card has been read.
        ProgramFixture.WaitUntil(Function() f.pnlPodpisOsobistyPin.Visible, 10000)
        Assert.False(f.lsvCertyfikaty.Visible)
        Assert.True(f.cbtPodpisz.Enabled AndAlso f.cbtPodpisz.Text = "Kontynuuj" AndAlso Not f.txtPin.Visible)

        ProgramFixture.Click(f, "cbtPodpisz")
        ' The first click reads the card; only then does the PIN box appear, with the holder's
        ' name in lblInfo2.
        Assert.True(ProgramFixture.WaitUntil(Function() f.txtPin.Visible, 20000))
        Assert.Contains("Ewa Dowodowa", f.lblInfo2.Text)
        ProgramFixture.OnUi(f, Sub() f.txtPin.Text = "12345")
        ' Five digits keep Podpisz disabled; the sixth digit enables it.
        Assert.False(f.cbtPodpisz.Enabled)
        ProgramFixture.OnUi(f, Sub() f.txtPin.Text = "123456")
        Assert.True(f.cbtPodpisz.Enabled)

        ProgramFixture.Click(f, "cbtPodpisz")
        Assert.Equal("2", Odpowiedz(reply, "intId"))
        Dim signed As String = Encoding.UTF8.GetString(Convert.FromBase64String(Odpowiedz(reply, "strDane")))
        ' The signature uses ECDSA with SHA-256, and its XAdES SignedProperties are present, both
        ' checked before xmlsec1 verifies with the card's own certificate.
        Assert.Contains("xmldsig-more#ecdsa-sha256", signed)
        Assert.Contains("SignedProperties", signed)
        Assert.True(Xmlsec1Verifies(signed, Karta()))

        ' The card's key signs only after a login with its PIN (the signing before left no session logged in).
        reply = Request("cmdPodpisz.eDowod-Xades", dane)
        f = ProgramFixture.WaitForForm(Of frmPodpis)(20000)
        ProgramFixture.WaitUntil(Function() f.pnlPodpisOsobistyPin.Visible, 10000)
        ProgramFixture.Click(f, "cbtPodpisz")
        Assert.True(ProgramFixture.WaitUntil(Function() f.txtPin.Visible, 20000))
        ProgramFixture.OnUi(f, Sub() f.txtPin.Text = "654321")
        ProgramFixture.Click(f, "cbtPodpisz")
        ' A wrong PIN fails the card login, and the program shows a message that carries the
        ' PKCS#11 code.
        Assert.Contains("CKR_PIN_INCORRECT", ProgramFixture.TakeMessage(20000))
        ' A second message box follows the first; it is closed without reading its text.
        ProgramFixture.TakeMessage(10000)
        ProgramFixture.Click(f, "cbtAnuluj")
        ' After the failed login, Anuluj still ends the job with intId 1, and nothing is signed.
        Assert.Equal("1", Odpowiedz(reply, "intId"))
    End Sub
End Class
