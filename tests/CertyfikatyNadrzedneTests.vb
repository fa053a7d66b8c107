Imports System.IO
Imports System.Security.Cryptography.X509Certificates

Public Class CertyfikatyNadrzedneTests
    ''' <summary>
    ''' Read when the class is first used; person.crt, ca.crt and registry.crt must already exist
    ''' there, or every test of the class fails.
    ''' </summary>
    Private Shared ReadOnly CertsDir As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), ".cache/appRennenexSign-certs")
    Private Shared ReadOnly Person As New X509Certificate2(Path.Combine(CertsDir, "person.crt"))
    ''' <summary>
    ''' PEM text, as aafLoad takes it. Person is issued by this CA and not by OtherCa.
    ''' </summary>
    Private Shared ReadOnly TestCa As String = File.ReadAllText(Path.Combine(CertsDir, "ca.crt"))
    Private Shared ReadOnly OtherCa As String = File.ReadAllText(Path.Combine(CertsDir, "registry.crt"))

    <Fact>
    Public Sub IsCertKwalifikowany_FollowsTheLastLoad()
        Dim ca As New clsCertyfikatyNadrzedne()
        Assert.True(ca.aafIsCertKwalifikowany(Person))  ' nothing loaded restricts nothing
        ca.aafLoad(OtherCa)
        Assert.False(ca.aafIsCertKwalifikowany(Person))
        ' Two PEM blocks in one text, separated by a newline; one matching issuer among them makes
        ' Person qualified.
        ca.aafLoad(OtherCa & vbLf & TestCa)
        Assert.True(ca.aafIsCertKwalifikowany(Person))
        ca.aafLoad(OtherCa)
        Assert.False(ca.aafIsCertKwalifikowany(Person)) ' a new load replaces the old one
        ' An empty text clears the list, and with nothing loaded every certificate passes again.
        ca.aafLoad("")
        Assert.True(ca.aafIsCertKwalifikowany(Person))
    End Sub

    <Fact>
    Public Sub InstalujCertyfikatyUrzedow_PutsTheSelfSignedIssuerIntoRootOnce()
        ' The PEM's ASCII bytes are enough for X509Certificate2 to parse the certificate.
        Dim caCert As New X509Certificate2(Text.Encoding.ASCII.GetBytes(TestCa))
        Dim root As New X509Store(StoreName.Root, StoreLocation.CurrentUser)
        root.Open(OpenFlags.ReadWrite)
        ' Taken out of the current user's Root store first, so the install has work to do and
        ' returns True.
        root.Remove(caCert)
        Dim ca As New clsCertyfikatyNadrzedne()
        ca.aafLoad(TestCa)
        Try
            Assert.True(ca.aafInstalujCertyfikatyUrzedow(Person))
            Dim check As New X509Store(StoreName.Root, StoreLocation.CurrentUser)
            check.Open(OpenFlags.ReadOnly)
            Assert.True(check.Certificates.Contains(caCert))
            ' A second install finds the issuer already in Root and returns False.
            Assert.False(ca.aafInstalujCertyfikatyUrzedow(Person))
        Finally
            ' Puts the CA back even if an assertion fails, so the store ends with it as other runs
            ' expect.
            root.Add(caCert)
        End Try
    End Sub
End Class
