' Stand-in: the official time servers (tempus1.gum.gov.pl, tempus2.gum.gov.pl), which stubs/ntp maps
' to 127.0.0.1. An SNTP responder on 127.0.0.1 port 123 (UDP) that answers each client request with
' this machine's clock.
'   SntpServer            runs until killed.
' Tests start and stop it in their own process with New SntpResponder() / Dispose().
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class SntpResponder
    Implements IDisposable

    Private ReadOnly _udp As UdpClient
    Private ReadOnly _thread As Thread
    Private _closed As Boolean

    Public Sub New(Optional port As Integer = 123)
        _udp = New UdpClient(New IPEndPoint(IPAddress.Loopback, port))
        _thread = New Thread(AddressOf Serve) With {.IsBackground = True}
        _thread.Start()
    End Sub

    Private Sub Serve()
        Do
            Dim client As New IPEndPoint(IPAddress.Any, 0)
            Dim request As Byte()
            Try
                request = _udp.Receive(client)
            Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                If _closed Then Return
                Continue Do
            End Try
            If request.Length < 48 OrElse (request(0) And 7) <> 3 Then Continue Do
            Dim reply As Byte() = Answer(request, DateTime.UtcNow)
            Try
                _udp.Send(reply, reply.Length, client)
            Catch ex As SocketException
            End Try
        Loop
    End Sub

    ''' <summary>A server reply (mode 4, stratum 1) to a client request, with the given time.</summary>
    Public Shared Function Answer(request As Byte(), utc As DateTime) As Byte()
        Dim reply(47) As Byte
        reply(0) = CByte((request(0) And &H38) Or 4) ' LI 0, the client's version, mode 4
        reply(1) = 1                                  ' stratum 1
        reply(2) = request(2)
        reply(3) = &HEC                               ' precision 2^-20
        Text.Encoding.ASCII.GetBytes("LOCL").CopyTo(reply, 12)
        Dim stamp As Byte() = Timestamp(utc)
        stamp.CopyTo(reply, 16)                       ' reference
        Array.Copy(request, 40, reply, 24, 8)         ' originate = the client's transmit
        stamp.CopyTo(reply, 32)                       ' receive
        stamp.CopyTo(reply, 40)                       ' transmit
        Return reply
    End Function

    Private Shared Function Timestamp(utc As DateTime) As Byte()
        Dim ticks As Long = (utc - New DateTime(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc)).Ticks
        Dim seconds As ULong = CULng(ticks \ TimeSpan.TicksPerSecond)
        Dim fraction As ULong = CULng((ticks Mod TimeSpan.TicksPerSecond) * 4294967296UL \ TimeSpan.TicksPerSecond)
        Dim value As ULong = (seconds << 32) Or fraction
        Dim bytes(7) As Byte
        For i As Integer = 0 To 7
            bytes(i) = CByte((value >> (8 * (7 - i))) And &HFFUL)
        Next
        Return bytes
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _closed = True
        _udp.Close()
        _thread.Join(2000)
    End Sub
End Class

Public Module Program
    Sub Main()
        Using New SntpResponder()
            Console.WriteLine("SNTP responder on 127.0.0.1:123")
            Thread.Sleep(Timeout.Infinite)
        End Using
    End Sub
End Module
