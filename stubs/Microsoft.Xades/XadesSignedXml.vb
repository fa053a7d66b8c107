' Stand-in: Microsoft.Xades (not served), written from its callers over System.Security.Cryptography.Xml.
' Skeleton: issue "XAdES" fills it in.
Imports System.Collections
Imports System.Security.Cryptography.Xml
Imports System.Xml

Namespace Microsoft.Xades

    Public Class XadesSignedXml
        Inherits SignedXml

        ' The ID card's signature method (EcdsaSignatureDescription), which SignedXml finds through CryptoConfig.
        Shared Sub New()
            System.Security.Cryptography.CryptoConfig.AddAlgorithm(GetType(EcdsaSignatureDescription), EcdsaSignatureDescription.Algorithm)
        End Sub

        Public Sub New(document As XmlDocument)
            MyBase.New(document)
        End Sub

        Public Sub New(filesInCurrentFolder As Boolean, document As XmlDocument)
            MyBase.New(document)
        End Sub

        Public Property SignatureValueId As String

        Public Sub AddXadesObject(xadesObject As XadesObject)
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class XadesObject
        Public Property Id As String
        Public ReadOnly Property QualifyingProperties As New QualifyingProperties
    End Class

    Public Class QualifyingProperties
        Public Property Target As String
        Public ReadOnly Property SignedProperties As New SignedProperties
    End Class

    Public Class SignedProperties
        Public Property Id As String
        Public ReadOnly Property SignedSignatureProperties As New SignedSignatureProperties
    End Class

    Public Class SignedSignatureProperties
        Public Property SigningTime As DateTime
        Public ReadOnly Property SigningCertificate As New SigningCertificate
        Public ReadOnly Property SignaturePolicyIdentifier As New SignaturePolicyIdentifier
    End Class

    Public Class SigningCertificate
        Public ReadOnly Property CertCollection As New ArrayList
    End Class

    Public Class SignaturePolicyIdentifier
        Public Property SignaturePolicyImplied As Boolean
    End Class

    Public Class Cert
        Public ReadOnly Property IssuerSerial As New IssuerSerial
        Public ReadOnly Property CertDigest As New CertDigest
    End Class

    Public Class IssuerSerial
        Public Property X509IssuerName As String
        Public Property X509SerialNumber As String
    End Class

    Public Class CertDigest
        Public ReadOnly Property DigestMethod As New DigestMethod
        Public Property DigestValue As Byte()
    End Class

    Public Class DigestMethod
        Public Property Algorithm As String
    End Class

End Namespace
