' Helper of stubs/card, the stand-in for the ID card: writes a P-256 key pair and its certificate to
' the token of one slot, with the same CKA_ID. The private key is CKA_PRIVATE: it is found and signs
' only after a login with the user's PIN, as the card's signing key does.
' Usage: Card.exe LIBRARY SLOT-INDEX USER-PIN PRIVATE-VALUE-HEX EC-POINT-HEX CERT.der
Imports System.Collections.Generic
Imports Net.Pkcs11Interop.Common
Imports Net.Pkcs11Interop.HighLevelAPI

Module Card
    Function Main(args As String()) As Integer
        Dim factories As New Pkcs11InteropFactories()
        Dim a = factories.ObjectAttributeFactory
        Using library = factories.Pkcs11LibraryFactory.LoadPkcs11Library(factories, args(0), AppType.SingleThreaded)
            Dim slot = library.GetSlotList(SlotsType.WithOrWithoutTokenPresent)(CInt(args(1)))
            Using session = slot.OpenSession(SessionType.ReadWrite)
                session.Login(CKU.CKU_USER, args(2))
                Dim id As Byte() = {1}
                Dim curve As Byte() = Hex("06082a8648ce3d030107") ' OID prime256v1
                Dim point As Byte() = Hex(args(4))
                Dim cert As New System.Security.Cryptography.X509Certificates.X509Certificate2(IO.File.ReadAllBytes(args(5)))
                Dim common = Function(c As CKO) New List(Of IObjectAttribute) From {
                    a.Create(CKA.CKA_CLASS, c), a.Create(CKA.CKA_TOKEN, True), a.Create(CKA.CKA_ID, id), a.Create(CKA.CKA_LABEL, "podpis osobisty")}
                Dim privateKey = common(CKO.CKO_PRIVATE_KEY)
                privateKey.AddRange({a.Create(CKA.CKA_KEY_TYPE, CKK.CKK_EC), a.Create(CKA.CKA_PRIVATE, True), a.Create(CKA.CKA_SENSITIVE, True),
                    a.Create(CKA.CKA_SIGN, True), a.Create(CKA.CKA_EC_PARAMS, curve), a.Create(CKA.CKA_VALUE, Hex(args(3)))})
                Dim publicKey = common(CKO.CKO_PUBLIC_KEY)
                ' CKA_EC_POINT is the DER OCTET STRING of the point.
                publicKey.AddRange({a.Create(CKA.CKA_KEY_TYPE, CKK.CKK_EC), a.Create(CKA.CKA_VERIFY, True), a.Create(CKA.CKA_EC_PARAMS, curve),
                    a.Create(CKA.CKA_EC_POINT, New Byte() {4, CByte(point.Length)}.Concat(point).ToArray())})
                Dim certificate = common(CKO.CKO_CERTIFICATE)
                certificate.AddRange({a.Create(CKA.CKA_CERTIFICATE_TYPE, CKC.CKC_X_509), a.Create(CKA.CKA_SUBJECT, cert.SubjectName.RawData),
                    a.Create(CKA.CKA_VALUE, cert.RawData)})
                For Each o In {privateKey, publicKey, certificate}
                    session.CreateObject(o)
                Next
            End Using
        End Using
        Return 0
    End Function

    Private Function Hex(s As String) As Byte()
        Return Enumerable.Range(0, s.Length \ 2).Select(Function(i) Convert.ToByte(s.Substring(2 * i, 2), 16)).ToArray()
    End Function
End Module
