Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports PageClient.PageClient

''' <summary>Issue "MTOM": files for cmdPodpisz.Asic sent in binary frames through the WebSocket.</summary>
<Collection("Program"), CloseForms>
Public Class MtomTests
    Private ReadOnly _program As ProgramFixture
    ''' <summary>
    ''' A bare Asic request whose strTytul becomes the signing window's header; the files themselves
    ''' travel in the MTOM frames, not in dane.
    ''' </summary>
    Private Const Zadanie As String = "<dokument><info><intOchronaKlucz>0</intOchronaKlucz><intOchronaPoziom>0</intOchronaPoziom><strModul>modPodpisEl</strModul>" &
        "<strOperacja>cmdPodpisz.Asic</strOperacja></info><zapytanie><dane><strTytul>UGxpa2kgTVRPTQ==</strTytul></dane></zapytanie></dokument>"
    Private ReadOnly _names As String() = {"umowa.txt", "skan.bin"}
    ''' <summary>
    ''' A short UTF-8 text with CRLF, and 300001 bytes (the array's upper bound is 300000), large
    ''' enough to arrive over many frames.
    ''' </summary>
    Private ReadOnly _files As Byte()() = {Encoding.UTF8.GetBytes("Umowa sprzedaży" & vbCrLf), New Byte(300000) {}}

    Public Sub New(program As ProgramFixture)
        _program = program
        ' A fixed seed gives the same bytes on every run, so a failure repeats.
        Dim rnd As New Random(8) : rnd.NextBytes(_files(1))
    End Sub

    Private Shared Function Status(replyText As String) As String
        ' The reply's odpowiedz/status/intId: 2 signed, 1 cancelled, or a negative error.
        Return WebSocketTests.Reply(replyText).Element("odpowiedz").Element("status").Element("intId").Value
    End Function

    <Fact>
    Public Sub Mtom_FilesArriveWhole_WindowWhileArriving_SignedAsicReachesThePage()
        Dim shownWhileArriving As Boolean = True
        ' The callback, run from SendMtom, can only clear shownWhileArriving; it stays True only
        ' if the receiving window was found at every call.
        Dim frames As List(Of Byte()) = MtomFrames(Zadanie, _names, _files)
        Dim t = Task.Run(Function()
                             Using conn As New Connection(timeoutMs:=60000)
                                 Return SendMtom(conn, frames, Sub(i) shownWhileArriving = shownWhileArriving AndAlso ProgramFixture.FindForm(Of frmMtomOdbiorKomunikat)() IsNot Nothing)
                             End Using
                         End Function)
        ' frmPodpis appears only once the transfer is complete; by then the receiving window has
        ' closed.
        Dim fPodpis As frmPodpis = ProgramFixture.WaitForForm(Of frmPodpis)(30000)
        Assert.NotNull(fPodpis)
        Assert.True(shownWhileArriving)
        Assert.Null(ProgramFixture.FindForm(Of frmMtomOdbiorKomunikat)())
        Assert.Equal("Pliki MTOM", fPodpis.lblNaglowek.Text)
        XadesTests.ChooseAndSign()
        Assert.True(t.Wait(60000))
        Assert.Equal("2", Status(t.Result))

        ' strDane decodes to XML holding the package's name and the ZIP as strDaneB64.
        Dim plik As XElement = XElement.Parse(Encoding.UTF8.GetString(Convert.FromBase64String(WebSocketTests.Reply(t.Result).Element("odpowiedz").Element("strDane").Value)))
        Assert.Equal("asic-wykreslenie.zip", plik.Element("strNazwa").Value)
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Using zip As New ZipArchive(New MemoryStream(Convert.FromBase64String(plik.Element("strDaneB64").Value)))
            zip.ExtractToDirectory(dir)
        End Using
        For i As Integer = 0 To _names.Length - 1
            ' Each extracted file must equal its source byte for byte, so no frame was lost or
            ' reordered.
            Assert.Equal(_files(i), File.ReadAllBytes(Path.Combine(dir, _names(i))))
        Next
        Assert.True(XadesTests.Xmlsec1Verifies(dir, File.ReadAllText(Path.Combine(dir, "META-INF/podpis-signatures.xml"))))
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub Mtom_PartMatchingNoZalacznik_Minus13()
        Using conn As New Connection(timeoutMs:=30000)
            ' The part's ID "inny@page" matches no attachment, so the reply is -13 and no
            ' receiving window opens.
            Assert.Equal("-13", Status(SendMtom(conn, MtomFrames(Zadanie, {"a.txt"}, {New Byte() {1, 2, 3}}, {"inny@page"}))))
        End Using
        Assert.Null(ProgramFixture.FindForm(Of frmMtomOdbiorKomunikat)())
    End Sub

    <Fact>
    Public Sub Mtom_AnulujInWindow_ClosesConnection()
        ' 4096-byte chunks make many frames, so Anuluj falls in the middle of the transfer.
        Dim frames As List(Of Byte()) = MtomFrames(Zadanie, _names, _files, chunk:=4096)
        Using conn As New Connection(timeoutMs:=30000)
            ' Opcode 1 is a WebSocket text frame; the program answers the first frame with OK and
            ' opens its receiving window.
            conn.SendFrame(1, frames(0))
            Assert.Equal("OK", conn.ReceiveText())
            Dim okno As frmMtomOdbiorKomunikat = ProgramFixture.WaitForForm(Of frmMtomOdbiorKomunikat)(5000)
            ProgramFixture.Click(okno, "cbtAnuluj")
            ' All frames but "#mtome": were they all answered, the last "OK" would come back as the reply.
            Assert.ThrowsAny(Of IOException)(Sub() SendMtom(conn, frames.Skip(1).Take(frames.Count - 2).ToList()))
        End Using
        ' The window closes on its own after Anuluj.
        Assert.True(ProgramFixture.WaitUntil(Function() ProgramFixture.FindForm(Of frmMtomOdbiorKomunikat)() Is Nothing, 5000))
    End Sub

    <Fact>
    Public Sub Mtom_TwoTransfersThenARequestOnOneConnection_EachAnswered()
        Using conn As New Connection(timeoutMs:=30000)
            ' A refused transfer leaves the connection usable for the next one.
            Assert.Equal("-13", Status(SendMtom(conn, MtomFrames(Zadanie, {"a.txt"}, {New Byte() {1, 2, 3}}, {"inny@page"}))))
            ' Only the title changes, so the header tells this transfer's window from the first.
            Dim drugie As String = Zadanie.Replace("UGxpa2kgTVRPTQ==", ProgramFixture.B64("Drugie MTOM"))
            Dim t = Task.Run(Function() SendMtom(conn, MtomFrames(drugie, _names, _files)))
            Dim fPodpis As frmPodpis = ProgramFixture.WaitForPodpis()
            Assert.Equal("Drugie MTOM", fPodpis.lblNaglowek.Text)
            ProgramFixture.Click(fPodpis, "cbtAnuluj")
            Assert.True(t.Wait(30000))
            ' Anuluj in frmPodpis answers the transfer with 1 on the same connection.
            Assert.Equal("1", Status(t.Result))
            conn.SendText(Envelope("xml", WebSocketTests.Request("modX")))
            ' A plain XML request after two transfers still gets its own reply; module modX gives
            ' -10.
            Assert.Equal("-10", Status(conn.ReceiveText()))
        End Using
    End Sub
End Class
