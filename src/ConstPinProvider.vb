' Supplies one fixed PIN for every token login and key login requested through the Pkcs11Interop
' X509 store. The store, slot, token and certificate details passed in are ignored.
Imports Net.Pkcs11Interop.X509Store


Public Class ConstPinProvider
    Implements IPinProvider

    Private _pin As Byte() = Nothing

    Public Sub New(ByVal pin As String)
        ' The PIN is encoded as UTF-8 once here, and both getters hand back this same byte array
        ' with False as the first argument.
        _pin = System.Text.Encoding.UTF8.GetBytes(pin)
    End Sub

    Public Function GetKeyPin(ByVal storeInfo As Pkcs11X509StoreInfo, ByVal slotInfo As Pkcs11SlotInfo, ByVal tokenInfo As Pkcs11TokenInfo, ByVal certificateInfo As Pkcs11X509CertificateInfo) As GetPinResult Implements IPinProvider.GetKeyPin
        Return New GetPinResult(False, _pin)
    End Function


    Public Function GetTokenPin(ByVal storeInfo As Pkcs11X509StoreInfo, ByVal slotInfo As Pkcs11SlotInfo, ByVal tokenInfo As Pkcs11TokenInfo) As GetPinResult Implements IPinProvider.GetTokenPin
        Return New GetPinResult(False, _pin)
    End Function

End Class
