Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Certyfikaty urzędów nadrzędnych akceptowanych przez rejestr (element strCa zapytania).
''' </summary>
Public Class clsCertyfikatyNadrzedne

    Private ReadOnly _aapCertyfikaty As New List(Of X509Certificate2)

    ''' <summary>
    ''' strCa: jeden lub więcej bloków PEM. Wczytanie zastępuje poprzednią listę; pusty tekst nie wczytuje nic.
    ''' </summary>
    Friend Sub aafLoad(strCa As String)
        _aapCertyfikaty.Clear()
        Const strPoczatek As String = "-----BEGIN CERTIFICATE-----"
        Const strKoniec As String = "-----END CERTIFICATE-----"
        Dim intPoz As Integer = strCa.IndexOf(strPoczatek)
        Do While intPoz >= 0
            Dim intKoniec As Integer = strCa.IndexOf(strKoniec, intPoz)
            If intKoniec < 0 Then Exit Do
            Dim strBase64 As String = strCa.Substring(intPoz + strPoczatek.Length, intKoniec - intPoz - strPoczatek.Length)
            _aapCertyfikaty.Add(New X509Certificate2(Convert.FromBase64String(strBase64)))
            intPoz = strCa.IndexOf(strPoczatek, intKoniec)
        Loop
    End Sub

    ''' <summary>
    ''' True, gdy certyfikat wystawił jeden z wczytanych urzędów; bez wczytanych urzędów nie ogranicza niczego.
    ''' </summary>
    Friend Function aafIsCertKwalifikowany(cert As X509Certificate2) As Boolean
        If _aapCertyfikaty.Count = 0 Then Return True
        Return Not IsNothing(aafWystawca(cert))
    End Function

    ''' <summary>
    ''' Instaluje wczytane certyfikaty ze ścieżki certyfikatu w magazynach bieżącego użytkownika
    ''' (samopodpisany w Root, pozostałe w CA). True, gdy dodano co najmniej jeden.
    ''' </summary>
    Friend Function aafInstalujCertyfikatyUrzedow(cert As X509Certificate2) As Boolean
        Dim blnDodano As Boolean = False
        Dim certWystawca As X509Certificate2 = aafWystawca(cert)
        Do While Not IsNothing(certWystawca)
            Dim blnSamopodpisany As Boolean = certWystawca.SubjectName.Name = certWystawca.IssuerName.Name
            Dim store As New X509Store(If(blnSamopodpisany, StoreName.Root, StoreName.CertificateAuthority), StoreLocation.CurrentUser)
            store.Open(OpenFlags.ReadWrite)
            If Not store.Certificates.Contains(certWystawca) Then
                store.Add(certWystawca)
                blnDodano = True
            End If
            store.Close()
            If blnSamopodpisany Then Exit Do
            certWystawca = aafWystawca(certWystawca)
        Loop
        Return blnDodano
    End Function

    Private Function aafWystawca(cert As X509Certificate2) As X509Certificate2
        Return _aapCertyfikaty.FirstOrDefault(Function(c) c.SubjectName.Name = cert.IssuerName.Name)
    End Function

End Class
