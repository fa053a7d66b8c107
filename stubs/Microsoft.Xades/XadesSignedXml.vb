' Stand-in: Microsoft.Xades (not served), written from its callers (frmPodpis.vb, clsSOAP.vb) over
' System.Security.Cryptography.Xml, with only the members they reach. It makes XAdES-BES signatures:
' the QualifyingProperties (namespace http://uri.etsi.org/01903/v1.3.2#) go into a ds:Object and the
' signature covers their SignedProperties through a reference of Type
' http://uri.etsi.org/01903#SignedProperties. With filesInCurrentFolder True, references that name
' a file are hashed from that file of the current folder (Mono's SignedXml refuses file references).
Imports System.Collections
Imports System.IO
Imports System.Linq
Imports System.Security.Cryptography.Xml
Imports System.Xml

Namespace Microsoft.Xades

    Partial Public Class XadesSignedXml
        Inherits SignedXml

        ' The ID card's signature method (EcdsaSignatureDescription), which SignedXml finds through CryptoConfig.
        Shared Sub New()
            System.Security.Cryptography.CryptoConfig.AddAlgorithm(GetType(EcdsaSignatureDescription), EcdsaSignatureDescription.Algorithm)
        End Sub

        Public Const XadesNamespaceUri As String = "http://uri.etsi.org/01903/v1.3.2#"
        Public Const SignedPropertiesType As String = "http://uri.etsi.org/01903#SignedProperties"

        Private ReadOnly _filesInCurrentFolder As Boolean
        Private _qualifyingProperties As XmlElement

        Public Sub New(document As XmlDocument)
            MyBase.New(document)
        End Sub

        Public Sub New(filesInCurrentFolder As Boolean, document As XmlDocument)
            MyBase.New(document)
            _filesInCurrentFolder = filesInCurrentFolder
        End Sub

        ''' <summary>The Id that GetXml gives the SignatureValue element (it is not signed).</summary>
        Public Property SignatureValueId As String

        ''' <summary>Puts the QualifyingProperties into a ds:Object and references their SignedProperties.</summary>
        Public Sub AddXadesObject(xadesObject As XadesObject)
            Dim signed As SignedProperties = xadesObject.QualifyingProperties.SignedProperties
            If String.IsNullOrEmpty(signed.Id) Then signed.Id = "SignedProperties-" & Guid.NewGuid().ToString("N")
            _qualifyingProperties = xadesObject.QualifyingProperties.GetXml()

            Dim obj As New DataObject()
            If Not String.IsNullOrEmpty(xadesObject.Id) Then obj.Id = xadesObject.Id
            obj.Data = _qualifyingProperties.OwnerDocument.ChildNodes
            AddObject(obj)

            Dim r As New Reference("#" & signed.Id)
            r.Type = SignedPropertiesType
            r.DigestMethod = "http://www.w3.org/2001/04/xmlenc#sha256"
            r.AddTransform(New XmlDsigExcC14NTransform())
            AddReference(r)
        End Sub

        ''' <summary>Before signing, references that name a file of the current folder are made again from its bytes, in their order.</summary>
        Public Shadows Sub ComputeSignature()
            If _filesInCurrentFolder Then
                Dim refs As Reference() = SignedInfo.References.Cast(Of Reference)().ToArray()
                SignedInfo.References.Clear()
                For Each r As Reference In refs
                    If String.IsNullOrEmpty(r.Uri) OrElse r.Uri.StartsWith("#") Then
                        AddReference(r)
                        Continue For
                    End If
                    Dim fromFile As New Reference(New MemoryStream(File.ReadAllBytes(Path.Combine(Directory.GetCurrentDirectory(), r.Uri))))
                    fromFile.Uri = r.Uri
                    fromFile.Id = r.Id
                    fromFile.Type = r.Type
                    fromFile.DigestMethod = r.DigestMethod
                    For Each t As Transform In r.TransformChain
                        fromFile.AddTransform(t)
                    Next
                    AddReference(fromFile)
                Next
            End If
            ' This method shadows rather than overrides, so file references are rebuilt only when
            ' it is called through a XadesSignedXml variable; called through a SignedXml variable,
            ' only SignedXml's own ComputeSignature runs.
            MyBase.ComputeSignature()
        End Sub

        ''' <summary>
        ''' Shadows SignedXml.GetXml, so the SignatureValue Id is set only when the call goes
        ''' through a XadesSignedXml variable.
        ''' </summary>
        Public Shadows Function GetXml() As XmlElement
            Dim xml As XmlElement = MyBase.GetXml()
            If Not String.IsNullOrEmpty(SignatureValueId) Then
                Dim value As XmlElement = CType(xml.GetElementsByTagName("SignatureValue", XmlDsigNamespaceUrl)(0), XmlElement)
                value.SetAttribute("Id", SignatureValueId)
            End If
            Return xml
        End Function

        ''' <summary>
        ''' The element with that Id: as SignedXml finds it, else the SignedProperties not yet in the
        ''' document, else an element whose Id attribute is in any namespace (wsu:Id).
        ''' </summary>
        Public Overrides Function GetIdElement(document As XmlDocument, idValue As String) As XmlElement
            Dim found As XmlElement = MyBase.GetIdElement(document, idValue)
            If found Is Nothing AndAlso _qualifyingProperties IsNot Nothing Then found = FindById(_qualifyingProperties, idValue)
            If found Is Nothing AndAlso document IsNot Nothing AndAlso document.DocumentElement IsNot Nothing Then found = FindById(document.DocumentElement, idValue)
            Return found
        End Function

        Private Shared Function FindById(root As XmlElement, idValue As String) As XmlElement
            For Each attr As XmlAttribute In root.Attributes
                ' Any attribute whose local name is Id matches, whatever its prefix (as in
                ' wsu:Id), and the first match in document order wins; SignedXml's own lookup
                ' matches only unprefixed Id, id or ID attributes.
                If attr.LocalName = "Id" AndAlso attr.Value = idValue Then Return root
            Next
            For Each child As XmlNode In root.ChildNodes
                If TypeOf child Is XmlElement Then
                    Dim found As XmlElement = FindById(CType(child, XmlElement), idValue)
                    If found IsNot Nothing Then Return found
                End If
            Next
            Return Nothing
        End Function
    End Class

    Public Class XadesObject
        Public Property Id As String
        Public ReadOnly Property QualifyingProperties As New QualifyingProperties
    End Class

    Public Class QualifyingProperties
        Public Property Target As String
        Public ReadOnly Property SignedProperties As New SignedProperties

        ''' <summary>xades:QualifyingProperties, alone in a document of its own.</summary>
        Friend Function GetXml() As XmlElement
            Dim doc As New XmlDocument()
            Dim root As XmlElement = doc.CreateElement("xades", "QualifyingProperties", XadesSignedXml.XadesNamespaceUri)
            root.SetAttribute("xmlns:ds", SignedXml.XmlDsigNamespaceUrl)
            If Not String.IsNullOrEmpty(Target) Then root.SetAttribute("Target", Target)
            doc.AppendChild(root)

            Dim signed As XmlElement = Add(root, "SignedProperties")
            signed.SetAttribute("Id", SignedProperties.Id)
            Dim props As SignedSignatureProperties = SignedProperties.SignedSignatureProperties
            Dim ssp As XmlElement = Add(signed, "SignedSignatureProperties")
            Add(ssp, "SigningTime").InnerText = props.SigningTime.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss'Z'")
            Dim certs As XmlElement = Add(ssp, "SigningCertificate")
            For Each c As Cert In props.SigningCertificate.CertCollection
                Dim cert As XmlElement = Add(certs, "Cert")
                Dim digest As XmlElement = Add(cert, "CertDigest")
                Add(digest, "DigestMethod", SignedXml.XmlDsigNamespaceUrl).SetAttribute("Algorithm", c.CertDigest.DigestMethod.Algorithm)
                Add(digest, "DigestValue", SignedXml.XmlDsigNamespaceUrl).InnerText = Convert.ToBase64String(c.CertDigest.DigestValue)
                Dim serial As XmlElement = Add(cert, "IssuerSerial")
                Add(serial, "X509IssuerName", SignedXml.XmlDsigNamespaceUrl).InnerText = c.IssuerSerial.X509IssuerName
                Add(serial, "X509SerialNumber", SignedXml.XmlDsigNamespaceUrl).InnerText = c.IssuerSerial.X509SerialNumber
            Next
            If props.SignaturePolicyIdentifier.SignaturePolicyImplied Then
                Add(Add(ssp, "SignaturePolicyIdentifier"), "SignaturePolicyImplied")
            End If
            Return root
        End Function

        Private Shared Function Add(parent As XmlElement, name As String, Optional ns As String = XadesSignedXml.XadesNamespaceUri) As XmlElement
            Dim prefix As String = If(ns = XadesSignedXml.XadesNamespaceUri, "xades", "ds")
            Return CType(parent.AppendChild(parent.OwnerDocument.CreateElement(prefix, name, ns)), XmlElement)
        End Function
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
