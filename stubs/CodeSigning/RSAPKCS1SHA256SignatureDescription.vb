' Stand-in: System.Deployment.Internal.CodeSigning.RSAPKCS1SHA256SignatureDescription, which
' Mono's System.Deployment.dll does not hold. A SignatureDescription for RSA PKCS#1 v1.5 with SHA-256.
Imports System.Security.Cryptography

Namespace System.Deployment.Internal.CodeSigning
    Public Class RSAPKCS1SHA256SignatureDescription
        Inherits SignatureDescription

        Public Sub New()
            KeyAlgorithm = GetType(RSA).FullName
            DigestAlgorithm = GetType(SHA256Managed).FullName
            FormatterAlgorithm = GetType(RSAPKCS1SignatureFormatter).FullName
            DeformatterAlgorithm = GetType(RSAPKCS1SignatureDeformatter).FullName
        End Sub

        Public Overrides Function CreateDeformatter(key As AsymmetricAlgorithm) As AsymmetricSignatureDeformatter
            Dim deformatter As New RSAPKCS1SignatureDeformatter(key)
            deformatter.SetHashAlgorithm("SHA256")
            Return deformatter
        End Function

        Public Overrides Function CreateFormatter(key As AsymmetricAlgorithm) As AsymmetricSignatureFormatter
            Dim formatter As New RSAPKCS1SignatureFormatter(key)
            formatter.SetHashAlgorithm("SHA256")
            Return formatter
        End Function

        Public Overrides Function CreateDigest() As HashAlgorithm
            Return SHA256.Create()
        End Function
    End Class
End Namespace
