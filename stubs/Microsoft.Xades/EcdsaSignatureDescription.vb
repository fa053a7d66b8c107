' Stand-in part of Microsoft.Xades (not served): the signature method
' http://www.w3.org/2001/04/xmldsig-more#ecdsa-sha256 that frmPodpis sets for the ID card, which
' SignedXml here does not know (NOTES). SHA-256 digest; the formatter signs the hash with the ECDsa
' key, giving the XML-DSig form of the value (r and s side by side, as ECDsa.SignHash gives them);
' the deformatter verifies it with ECDsa.VerifyHash. XadesSignedXml registers it with CryptoConfig.
Imports System.Security.Cryptography

Namespace Microsoft.Xades

    Public Class EcdsaSignatureDescription
        Inherits SignatureDescription

        Public Const Algorithm As String = "http://www.w3.org/2001/04/xmldsig-more#ecdsa-sha256"

        Public Sub New()
            KeyAlgorithm = GetType(ECDsa).FullName
            DigestAlgorithm = GetType(SHA256Managed).FullName
            FormatterAlgorithm = GetType(EcdsaSignatureFormatter).FullName
            DeformatterAlgorithm = GetType(EcdsaSignatureDeformatter).FullName
        End Sub

        Public Overrides Function CreateFormatter(key As AsymmetricAlgorithm) As AsymmetricSignatureFormatter
            Return New EcdsaSignatureFormatter(key)
        End Function

        Public Overrides Function CreateDeformatter(key As AsymmetricAlgorithm) As AsymmetricSignatureDeformatter
            Return New EcdsaSignatureDeformatter(key)
        End Function

        Public Overrides Function CreateDigest() As HashAlgorithm
            Return SHA256.Create()
        End Function
    End Class

    Public Class EcdsaSignatureFormatter
        Inherits AsymmetricSignatureFormatter
        Private _key As ECDsa

        Public Sub New(key As AsymmetricAlgorithm)
            SetKey(key)
        End Sub

        Public Overrides Sub SetKey(key As AsymmetricAlgorithm)
            _key = CType(key, ECDsa)
        End Sub

        Public Overrides Sub SetHashAlgorithm(strName As String)
        End Sub

        Public Overrides Function CreateSignature(rgbHash As Byte()) As Byte()
            Return _key.SignHash(rgbHash)
        End Function
    End Class

    Public Class EcdsaSignatureDeformatter
        Inherits AsymmetricSignatureDeformatter
        Private _key As ECDsa

        Public Sub New(key As AsymmetricAlgorithm)
            SetKey(key)
        End Sub

        Public Overrides Sub SetKey(key As AsymmetricAlgorithm)
            _key = CType(key, ECDsa)
        End Sub

        Public Overrides Sub SetHashAlgorithm(strName As String)
        End Sub

        Public Overrides Function VerifySignature(rgbHash As Byte(), rgbSignature As Byte()) As Boolean
            Return _key.VerifyHash(rgbHash, rgbSignature)
        End Function
    End Class

End Namespace
