Imports System.Security.Cryptography.X509Certificates

Public Class clsCertyfikatyNadrzedne

    Friend Sub aafLoad(strCa As String)
        Throw New NotImplementedException()
    End Sub

    Friend Function aafIsCertKwalifikowany(cert As X509Certificate2) As Boolean
        Throw New NotImplementedException()
    End Function

    Friend Function aafInstalujCertyfikatyUrzedow(cert As X509Certificate2) As Boolean
        Throw New NotImplementedException()
    End Function

End Class
