Imports System.Text
Imports System.Xml.Linq

''' <summary>Issue "WebSocket": the page's requests through clsWebSocket.aafStart (started by the fixture).</summary>
<Collection("Program"), CloseForms>
Public Class WebSocketTests
    Private ReadOnly _program As ProgramFixture

    Public Sub New(program As ProgramFixture)
        _program = program
    End Sub

    ''' <summary>
    ''' Builds the bare request XML with protection key 0, level 0 and the fixed operation cmdX.
    ''' dane is inserted unescaped, so it must already be valid XML content. The result is UTF-8
    ''' bytes ready for Envelope.
    ''' </summary>
    Friend Shared Function Request(modul As String, Optional dane As String = "") As Byte()
        Return Encoding.UTF8.GetBytes("<dokument><info><intOchronaKlucz>0</intOchronaKlucz><intOchronaPoziom>0</intOchronaPoziom><strModul>" & modul &
            "</strModul><strOperacja>cmdX</strOperacja></info><zapytanie><dane>" & dane & "</dane></zapytanie></dokument>")
    End Function

    ''' <summary>
    ''' DecodeReply turns the server's frame text back into the reply XML, which is then parsed for
    ''' the assertions.
    ''' </summary>
    Friend Shared Function Reply(replyText As String) As XElement
        Return XElement.Parse(PageClient.PageClient.DecodeReply(replyText))
    End Function

    <Fact>
    Public Sub UnknownModule_EachRequestOnItsConnection_AnsweredMinus10()
        For Each modul As String In {"modX", "modY"}
            ' Exchange makes one round trip per call. The reply echoes the module, the operation
            ' and the application version next to status -10.
            Dim r As XElement = Reply(PageClient.PageClient.Exchange(PageClient.PageClient.Envelope("xml", Request(modul))))
            Assert.Equal("-10", r.Element("odpowiedz").Element("status").Element("intId").Value)
            Assert.Equal("Podana moduł/operacja nie są obługiwane.", r.Element("odpowiedz").Element("status").Element("strOpisPub").Value)
            Assert.Equal(modul, r.Element("info").Element("strModul").Value)
            Assert.Equal("cmdX", r.Element("info").Element("strOperacja").Value)
            Assert.Equal(aapAplikacja.aapWersja, r.Element("info").Element("strAppRennenexSignWersja").Value)
        Next
    End Sub

    <Fact>
    Public Sub Envelope_Errors()
        Dim b64 As String = Convert.ToBase64String(Request("modX"))
        Dim sha As String = PageClient.PageClient.Sha1Hex(b64)
        ' Each pair holds an envelope and its expected intId. Missing '#' delimiters give -1, and
        ' a missing hash field gives -2. The unknown type "abc" gives -3. A hash shifted by one
        ' character and padded with "0" keeps its 40-character length but no longer matches,
        ' giving -4.
        For Each c As String() In {({"xml:" & b64 & ":" & sha, "-1"}), ({"#xml:" & b64 & "#", "-2"}), ({"#abc:" & b64 & ":" & sha & "#", "-3"}), ({"#xml:" & b64 & ":" & sha.Substring(1) & "0#", "-4"})}
            Assert.Equal(c(1), Reply(PageClient.PageClient.Exchange(c(0))).Element("odpowiedz").Element("status").Element("intId").Value)
        Next
    End Sub

    <Fact>
    Public Sub LongRequest_ArrivesWhole()
        ' Over 64 KB: many reads of the TLS stream, the 64-bit frame length; a valid SHA-1 means it arrived whole.
        Dim r As XElement = Reply(PageClient.PageClient.Exchange(PageClient.PageClient.Envelope("xml", Request("modDlugi", New String("x"c, 100000)))))
        ' The request can echo modDlugi only after the whole payload was read and parsed. The
        ' payload is 100000 characters before base64 grows it by a third.
        Assert.Equal("-10", r.Element("odpowiedz").Element("status").Element("intId").Value)
        Assert.Equal("modDlugi", r.Element("info").Element("strModul").Value)
    End Sub

    <Fact>
    Public Sub ClientGoneWithoutCloseFrame_NextRequestAnswered()
        ' The read loop got 0 bytes forever and blocked the accept loop (aafRun runs inline).
        Dim conn As New PageClient.PageClient.Connection()
        ' Closing the stream drops the connection without sending a WebSocket close frame.
        conn.Stream.Close()
        ' The next exchange runs on a task. A server stuck on the dead connection then fails the
        ' 20-second Wait instead of blocking the test.
        Dim t = Task.Run(Function() PageClient.PageClient.Exchange(PageClient.PageClient.Envelope("xml", Request("modX"))))
        Assert.True(t.Wait(20000))
        Assert.Equal("-10", Reply(t.Result).Element("odpowiedz").Element("status").Element("intId").Value)
    End Sub

    <Fact>
    Public Sub TestHandshake_Gets101()
        ' aafCheckFirewall's own request (its ping addresses point at this machine): True only on the 101 reply.
        Assert.True(aapAplikacja.aafCheckFirewall(False))
    End Sub

    <Fact>
    Public Sub RequestsAndAnEmptyFrameOnOneConnection_EachRequestAnswered()
        ' The page keeps its connection: an empty frame (its keep-alive) between two requests.
        Using conn As New PageClient.PageClient.Connection(timeoutMs:=20000)
            conn.SendText(PageClient.PageClient.Envelope("xml", Request("modX")))
            Assert.Equal("modX", Reply(conn.ReceiveText()).Element("info").Element("strModul").Value)
            ' Opcode 1 is a text frame, sent here with an empty payload. It gets no reply, so the
            ' next ReceiveText returns the answer to modY.
            conn.SendFrame(1, New Byte() {})
            conn.SendText(PageClient.PageClient.Envelope("xml", Request("modY")))
            Dim r As XElement = Reply(conn.ReceiveText())
            Assert.Equal("-10", r.Element("odpowiedz").Element("status").Element("intId").Value)
            Assert.Equal("modY", r.Element("info").Element("strModul").Value)
        End Using
    End Sub
End Class
