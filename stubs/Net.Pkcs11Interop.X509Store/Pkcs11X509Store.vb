' Stand-in: Net.Pkcs11Interop.X509Store (not served), written from its callers over Pkcs11Interop 5.3.0.
' Skeleton: issue "ID card" fills it in.
Imports System.Collections.Generic
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Namespace Net.Pkcs11Interop.X509Store

    Public Interface IPinProvider
        Function GetTokenPin(storeInfo As Pkcs11X509StoreInfo, slotInfo As Pkcs11SlotInfo, tokenInfo As Pkcs11TokenInfo) As GetPinResult
        Function GetKeyPin(storeInfo As Pkcs11X509StoreInfo, slotInfo As Pkcs11SlotInfo, tokenInfo As Pkcs11TokenInfo, certificateInfo As Pkcs11X509CertificateInfo) As GetPinResult
    End Interface

    Public Class GetPinResult
        Public ReadOnly Property Cancel As Boolean
        Public ReadOnly Property Pin As Byte()
        Public Sub New(cancel As Boolean, pin As Byte())
            Me.Cancel = cancel
            Me.Pin = pin
        End Sub
    End Class

    Public Class Pkcs11X509StoreInfo
    End Class

    Public Class Pkcs11SlotInfo
        Public Property Description As String
    End Class

    Public Class Pkcs11TokenInfo
    End Class

    Public Class Pkcs11X509CertificateInfo
        Public Property ParsedCertificate As X509Certificate2
    End Class

    Public Class Pkcs11X509Store
        Public ReadOnly Property Slots As New List(Of Pkcs11Slot)
        Public Sub New(libraryPath As String, pinProvider As IPinProvider)
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class Pkcs11Slot
        Public Property Info As Pkcs11SlotInfo
        Public Property Token As Pkcs11Token
    End Class

    Public Class Pkcs11Token
        Public ReadOnly Property Certificates As New List(Of Pkcs11X509Certificate)
    End Class

    Public Class Pkcs11X509Certificate
        Public Property Info As Pkcs11X509CertificateInfo
        Public Function GetECDsaPrivateKey() As ECDsa
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
