''' <summary>
''' Gets the current time from the official time servers over SNTP and returns it as local time: the
''' public function tries each server in order through the private one, which sends one 48-byte
''' request and decodes the Transmit Timestamp of the reply.
''' </summary>
Public Class clsNtp

    'serwery czasu urzędowego, w tej kolejności
    Private Shared ReadOnly aapSerwery() As String = {"tempus1.gum.gov.pl", "tempus2.gum.gov.pl"}
    ''' <summary>
    ''' Applies to each receive, so when both servers stay silent the call fails after about 6
    ''' seconds, plus name lookup.
    ''' </summary>
    Private Const aapTimeoutMs As Integer = 3000

    'Czas lokalny z serwera czasu urzędowego (SNTP, UDP 123); gdy żaden nie odpowie - wyjątek
    Friend Shared Function aafGetNetworkTime() As DateTime
        For Each strSerwer As String In aapSerwery
            ' Any exception, whether from name lookup, a timeout or a bad reply, just moves on to
            ' the next server.
            Try
                Return aafGetNetworkTime(strSerwer)
            Catch ex As Exception
            End Try
        Next

        Throw New Exception("Pobranie aktualnego czasu z serwera NTP nie powiodło się. Połączenie z serwerami czasu urzędowego tempus1.gum.gov.pl lub tempus2.gum.gov.pl zostało zablokowane przez zapore sieciową lub wystąpił problem z siecią w Kancelarii.")
    End Function

    Private Shared Function aafGetNetworkTime(strSerwer As String) As DateTime
        Dim arZapytanie(47) As Byte
        arZapytanie(0) = &H1B 'LI = 0, VN = 3, Mode = 3 (klient)

        Using objUdp As New System.Net.Sockets.UdpClient()
            objUdp.Client.ReceiveTimeout = aapTimeoutMs
            objUdp.Connect(strSerwer, 123)
            objUdp.Send(arZapytanie, arZapytanie.Length)

            Dim objNadawca As New System.Net.IPEndPoint(System.Net.IPAddress.Any, 0)
            Dim arOdpowiedz() As Byte = objUdp.Receive(objNadawca)
            ' The low three bits hold the mode, and 4 marks a server reply; a shorter reply lacks
            ' the timestamp at bytes 40 to 47.
            If arOdpowiedz.Length < 48 OrElse (arOdpowiedz(0) And &H7) <> 4 Then
                Throw New Exception("Nieprawidłowa odpowiedź serwera czasu " & strSerwer)
            End If

            'Transmit Timestamp: sekundy od 1900-01-01 UTC i ułamek sekundy
            Dim lngSekundy As ULong = (CULng(arOdpowiedz(40)) << 24) Or (CULng(arOdpowiedz(41)) << 16) Or (CULng(arOdpowiedz(42)) << 8) Or arOdpowiedz(43)
            Dim lngUlamek As ULong = (CULng(arOdpowiedz(44)) << 24) Or (CULng(arOdpowiedz(45)) << 16) Or (CULng(arOdpowiedz(46)) << 8) Or arOdpowiedz(47)
            If lngSekundy = 0 Then
                Throw New Exception("Serwer czasu " & strSerwer & " nie podał czasu")
            End If
            ' The fraction counts 2^32ths of a second: for example, 0x80000000 gives 2147483648 ×
            ' 1000 / 4294967296 = 500 ms.
            Dim dtUtc As DateTime = New DateTime(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(lngSekundy).AddMilliseconds(lngUlamek * 1000.0 / 4294967296.0)

            Return dtUtc.ToLocalTime()
        End Using
    End Function

End Class
