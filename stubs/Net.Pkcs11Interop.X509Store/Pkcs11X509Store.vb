' Stand-in: Net.Pkcs11Interop.X509Store (not served), written from its callers (ConstPinProvider,
' frmPodpis, frmGetDowodOsobistyID) over Pkcs11Interop 5.3.0, with only the members they reach:
' the library's slots in its order, the X.509 certificates on each token, and an ECDsa whose
' SignHash is C_Sign (CKM_ECDSA) with the token's private key of the certificate's CKA_ID; Dispose
' logs out and closes the store's sessions.
' A PIN from the IPinProvider logs in; an empty one makes no login (the reader asks for it itself).
Imports System.Collections.Generic
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Net.Pkcs11Interop.Common
Imports Net.Pkcs11Interop.HighLevelAPI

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

        ''' <summary>The PIN to log in with, or Nothing: cancelled, or empty (the reader asks itself).</summary>
        Friend Function LoginPin() As Byte()
            If Cancel OrElse Pin Is Nothing OrElse Pin.Length = 0 Then Return Nothing
            Return Pin
        End Function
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
        Friend Property Id As Byte()
    End Class

    Public Class Pkcs11X509Store
        Implements IDisposable
        ' One loaded library per path for the process: a second load would finalize the first one's sessions.
        Private Shared ReadOnly _libraries As New Dictionary(Of String, IPkcs11Library)
        Friend Shared ReadOnly Factories As New Pkcs11InteropFactories()

        Public ReadOnly Property Slots As New List(Of Pkcs11Slot)
        Friend ReadOnly Info As New Pkcs11X509StoreInfo

        Public Sub New(libraryPath As String, pinProvider As IPinProvider)
            Dim library As IPkcs11Library = Nothing
            SyncLock _libraries
                If Not _libraries.TryGetValue(libraryPath, library) Then
                    library = Factories.Pkcs11LibraryFactory.LoadPkcs11Library(Factories, libraryPath, AppType.MultiThreaded)
                    _libraries(libraryPath) = library
                End If
            End SyncLock
            For Each slot As ISlot In library.GetSlotList(SlotsType.WithOrWithoutTokenPresent)
                Dim s As New Pkcs11Slot With {.Info = New Pkcs11SlotInfo With {.Description = slot.GetSlotInfo().SlotDescription.Trim()}}
                If slot.GetSlotInfo().SlotFlags.TokenPresent Then s.Token = New Pkcs11Token(Me, s, slot, pinProvider)
                Slots.Add(s)
            Next
        End Sub

        ''' <summary>Ends the store's sessions, logged out first: the library stays loaded for the process.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            For Each s As Pkcs11Slot In Slots
                If s.Token IsNot Nothing AndAlso s.Token.Session IsNot Nothing Then s.Token.Close()
            Next
        End Sub
    End Class

    Public Class Pkcs11Slot
        Public Property Info As Pkcs11SlotInfo
        Public Property Token As Pkcs11Token
    End Class

    Public Class Pkcs11Token
        Public ReadOnly Property Certificates As New List(Of Pkcs11X509Certificate)
        Friend ReadOnly Info As New Pkcs11TokenInfo
        Friend ReadOnly Store As Pkcs11X509Store, Slot As Pkcs11Slot, PinProvider As IPinProvider
        Friend Session As ISession
        Private _loggedIn As Boolean

        Friend Sub New(store As Pkcs11X509Store, slot As Pkcs11Slot, p11Slot As ISlot, pinProvider As IPinProvider)
            Me.Store = store : Me.Slot = slot : Me.PinProvider = pinProvider
            Dim tokenInfo As ITokenInfo = p11Slot.GetTokenInfo()
            If Not tokenInfo.TokenFlags.TokenInitialized Then Return
            Session = p11Slot.OpenSession(SessionType.ReadOnly)
            If tokenInfo.TokenFlags.LoginRequired Then Login(pinProvider.GetTokenPin(store.Info, slot.Info, Info))

            Dim f = Pkcs11X509Store.Factories.ObjectAttributeFactory
            Dim search As New List(Of IObjectAttribute) From {f.Create(CKA.CKA_CLASS, CKO.CKO_CERTIFICATE), f.Create(CKA.CKA_CERTIFICATE_TYPE, CKC.CKC_X_509)}
            For Each handle As IObjectHandle In Session.FindAllObjects(search)
                Dim values = Session.GetAttributeValue(handle, New List(Of CKA) From {CKA.CKA_VALUE, CKA.CKA_ID})
                Dim certInfo As New Pkcs11X509CertificateInfo With {.ParsedCertificate = New X509Certificate2(values(0).GetValueAsByteArray()), .Id = values(1).GetValueAsByteArray()}
                Certificates.Add(New Pkcs11X509Certificate With {.Info = certInfo, .Token = Me})
            Next
        End Sub

        ''' <summary>Logs the token in with the provider's PIN; an empty PIN or a cancel makes no login.</summary>
        Friend Sub Login(result As GetPinResult)
            Dim pin As Byte() = result.LoginPin()
            If pin Is Nothing OrElse _loggedIn Then Return
            Try
                Session.Login(CKU.CKU_USER, pin)
            Catch ex As Pkcs11Exception When ex.RV = CKR.CKR_USER_ALREADY_LOGGED_IN
            End Try
            _loggedIn = True
        End Sub

        Friend Sub Close()
            If _loggedIn Then Session.Logout()
            Session.Dispose()
            Session = Nothing
        End Sub

        ''' <summary>The handle of the token's object of a class with this CKA_ID, or Nothing.</summary>
        Friend Function FindById(objectClass As CKO, id As Byte()) As IObjectHandle
            Dim f = Pkcs11X509Store.Factories.ObjectAttributeFactory
            Dim found = Session.FindAllObjects(New List(Of IObjectAttribute) From {f.Create(CKA.CKA_CLASS, objectClass), f.Create(CKA.CKA_ID, id)})
            Return If(found.Count > 0, found(0), Nothing)
        End Function
    End Class

    Public Class Pkcs11X509Certificate
        Public Property Info As Pkcs11X509CertificateInfo
        Friend Property Token As Pkcs11Token

        ''' <summary>The ECDsa of the certificate's private key on the token; Nothing when the token has none
        ''' (a private key hidden until login is sought again after a login with the key's PIN).</summary>
        Public Function GetECDsaPrivateKey() As ECDsa
            Dim key As IObjectHandle = Token.FindById(CKO.CKO_PRIVATE_KEY, Info.Id)
            If key Is Nothing Then
                Token.Login(Token.PinProvider.GetKeyPin(Token.Store.Info, Token.Slot.Info, Token.Info, Info))
                key = Token.FindById(CKO.CKO_PRIVATE_KEY, Info.Id)
            End If
            If key Is Nothing Then Return Nothing
            Return New Pkcs11ECDsa(Token, key, Info)
        End Function
    End Class

    ''' <summary>An ECDsa whose hashes are signed on the token (CKM_ECDSA gives r and s side by side,
    ''' as .NET's ECDsa does) and verified on it with the public key of the same CKA_ID.</summary>
    Friend Class Pkcs11ECDsa
        Inherits ECDsa

        Private ReadOnly _token As Pkcs11Token, _key As IObjectHandle, _info As Pkcs11X509CertificateInfo

        Friend Sub New(token As Pkcs11Token, key As IObjectHandle, info As Pkcs11X509CertificateInfo)
            _token = token : _key = key : _info = info
            ' The certificate's EC point is 04 || X || Y.
            KeySizeValue = (info.ParsedCertificate.PublicKey.EncodedKeyValue.RawData.Length - 1) \ 2 * 8
            LegalKeySizesValue = {New KeySizes(KeySizeValue, KeySizeValue, 0)}
        End Sub

        Public Overrides Function SignHash(hash As Byte()) As Byte()
            Dim mechanism = Pkcs11X509Store.Factories.MechanismFactory.Create(CKM.CKM_ECDSA)
            SyncLock _token
                Return _token.Session.Sign(mechanism, _key, hash)
            End SyncLock
        End Function

        Public Overrides Function VerifyHash(hash As Byte(), signature As Byte()) As Boolean
            Dim mechanism = Pkcs11X509Store.Factories.MechanismFactory.Create(CKM.CKM_ECDSA)
            Dim valid As Boolean
            SyncLock _token
                Dim publicKey As IObjectHandle = _token.FindById(CKO.CKO_PUBLIC_KEY, _info.Id)
                If publicKey Is Nothing Then Throw New CryptographicException("The token holds no public key of this certificate.")
                _token.Session.Verify(mechanism, publicKey, hash, signature, valid)
            End SyncLock
            Return valid
        End Function
    End Class

End Namespace
