Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Text
Imports System.Threading.Tasks
Imports System.Xml

''' <summary>
''' Issue "Registry": modKas / cmdPodpisz.ApdAsic, WypisAsic and modKrs / cmdPodpisz.XmlAsic through the
''' WebSocket, with the registry's service stand-in (stubs/RegistryService) on this machine.
''' </summary>
<Collection("Program"), CloseForms>
Public Class RegistryTests
    Implements IDisposable

    ''' <summary>
    ''' A folder per test instance ("N" drops the hyphens). The service keeps what it receives in
    ''' its subfolder received.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "registry-" & Guid.NewGuid().ToString("N"))
    Private _service As RegistryService

    Public Sub New(program As ProgramFixture)
        Directory.CreateDirectory(_dir)
        ' Each test gets its own running service; Dispose stops the last one, including one that
        ' Send_ErrorPaths replaced.
        _service = Service()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _service IsNot Nothing Then _service.Dispose()
    End Sub

    Private Function Service(Optional limit As Long = Long.MaxValue) As RegistryService
        ' CERTS_DIR, when set, takes the place of the HOME cache folder; the PFX's password is
        ' "test".
        Dim certs As String = If(Environment.GetEnvironmentVariable("CERTS_DIR"), Path.Combine(Environment.GetEnvironmentVariable("HOME"), ".cache/appRennenexSign-certs"))
        ' limit bounds what the service accepts. Long.MaxValue means no bound; Send_ErrorPaths
        ' passes 10000 so a 30000-byte deed exceeds it.
        Return New RegistryService(Path.Combine(certs, "registry.pfx"), "test", Path.Combine(_dir, "received"), limit)
    End Function

    ''' <summary>A file of the given size in the test's folder.</summary>
    Private Function Plik(name As String, size As Integer) As String
        Dim p As String = Path.Combine(_dir, name)
        ' size - 1 is the upper bound, so the array has exactly size bytes; for example
        ' Plik("maly.docx", 1000) writes 1000 bytes, below the 1 KB the wizard asks for.
        Dim data(size - 1) As Byte
        ' Random content without a seed; the tests only compare names and sizes, never the bytes.
        Call New Random().NextBytes(data)
        File.WriteAllBytes(p, data)
        Return p
    End Function

    ''' <summary>Sends the request with a DokumentNot.xml; the reply comes when the job ends.</summary>
    Private Shared Function Send(modul As String, operacja As String, Optional extra As String = "") As Task(Of XDocument)
        ' The DokumentNot XML goes base64-encoded inside plik. intSoapRozmiarMax and the raw
        ' extra, such as strUslugaUrl, are added after it.
        Dim dok As String = "<DokumentNot xmlns=""http://lorvivex.pl/rn/rejWypisy#20180101""><operacja><strNazwa>wypisKas</strNazwa></operacja><strRepA>A 12/2026</strRepA></DokumentNot>"
        Return ProgramFixture.Send(ProgramFixture.Request(modul, operacja, "<strTytul>" & ProgramFixture.B64("Wypis do rejestru") & "</strTytul>" &
            "<strDaneDoPodpisu><plik>" & ProgramFixture.B64(dok) & "</plik></strDaneDoPodpisu><intSoapRozmiarMax>5000000</intSoapRozmiarMax>" & extra))
    End Function

    ''' <summary>The reply's intId and its strDane decoded (the service's status).</summary>
    Private Shared Function Wynik(reply As Task(Of XDocument)) As Tuple(Of Integer, String)
        ' 120 seconds, since the reply comes only after the wizard, the signing and the send to
        ' the service.
        Assert.True(reply.Wait(120000), "no reply")
        Dim dane As String = reply.Result.Descendants("strDane").First().Value
        ' An empty strDane (as after Anuluj) yields "" rather than decoding; otherwise the
        ' service's status XML as UTF-8 text.
        Return Tuple.Create(CInt(reply.Result.Descendants("intId").First().Value),
                            If(dane = "", "", Encoding.UTF8.GetString(Convert.FromBase64String(dane))))
    End Function

    Private Shared Function Wszystkie(c As Control) As IEnumerable(Of Control)
        ' Depth first: each control, then all of its children, so controls nested in panels are
        ' found too.
        Return c.Controls.Cast(Of Control)().SelectMany(Function(k) {k}.Concat(Wszystkie(k)))
    End Function

    ''' <summary>A visible form of the named type (also Mono's own MessageBoxForm and FileDialog's DialogForm).</summary>
    Private Shared Function Okno(typeName As String, Optional timeoutMs As Integer = 20000) As Form
        Dim found As Form = Nothing
        ProgramFixture.WaitUntil(Function()
                                     found = ProgramFixture.OpenForms().FirstOrDefault(Function(f) f.GetType().Name = typeName AndAlso f.Visible)
                                     Return found IsNot Nothing
                                 End Function, timeoutMs)
        ' Fails the test with the type's name when nothing shows within the time.
        Assert.True(found IsNot Nothing, typeName & " not shown")
        Return found
    End Function

    ''' <summary>Answers the next message box with that result, as its button does; returns its text.</summary>
    Private Shared Function Odpowiedz(Optional result As DialogResult = DialogResult.OK) As String
        Dim box As Form = Okno("MessageBoxForm")
        ' The text is read from Mono's private field before the box closes.
        Dim text As String = CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
        ' Setting DialogResult on the modal box closes it with that result; Mono's buttons carry
        ' no DialogResult to click by.
        box.BeginInvoke(New Action(Sub() box.DialogResult = result))
        ProgramFixture.WaitUntil(Function() Not box.Visible, 5000)
        Return text
    End Function

    ''' <summary>Clicks the form's button, then picks the files in the open-file dialog it shows. Types them and
    ''' clicks Open again while the dialog stays open: a click before the dialog can take it (its button not yet
    ''' selectable, a folder selected in its list, which Open enters instead) leaves it open.</summary>
    Private Shared Sub Wybierz(form As Form, buttonName As String, ParamArray files As String())
        ProgramFixture.Click(form, buttonName)
        Dim dialog As Form = Okno("DialogForm")
        ' The exact ComboBox type with an editable text is the dialog's file-name box; derived
        ' combo types are passed over.
        Dim combo As ComboBox = Wszystkie(dialog).OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown)
        Dim open As Button = Wszystkie(dialog).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "Open")
        ' One file as it is; several each in double quotes joined by spaces, for example "a" "b".
        Dim text As String = If(files.Length = 1, files(0), String.Join(" ", files.Select(Function(f) """" & f & """")))
        Assert.True(ProgramFixture.WaitUntil(Function()
                                                 ' Each try runs on the dialog's thread and does
                                                 ' nothing once the dialog has closed, so a late
                                                 ' retry cannot type into a closed form.
                                                 dialog.BeginInvoke(New Action(Sub()
                                                                                   If Not dialog.Visible Then Return
                                                                                   combo.Text = text
                                                                                   open.PerformClick()
                                                                               End Sub))
                                                 ' Each try waits up to 2 seconds for the dialog to
                                                 ' close, and tries repeat for up to 30 seconds.
                                                 Return ProgramFixture.WaitUntil(Function() Not dialog.Visible, 2000)
                                             End Function, 30000), "the file dialog did not take " & text)
    End Sub

    Private Shared Function Lista(form As Form) As String()
        Dim lsv As ListView = CType(form.Controls.Find("lsvZalaczniki", True)(0), ListView)
        ' The items are read through Invoke on the form's own thread, because the wizard changes
        ' the list there.
        Return CType(form.Invoke(New Func(Of String())(Function() lsv.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToArray())), String())
    End Function

    ''' <summary>Picks the first certificate in frmPodpis and clicks Podpisz.</summary>
    Private Shared Sub Podpisz()
        ' WaitForPodpis returns after Shown has refilled the list, so the selection below is not
        ' lost.
        Dim podpis As frmPodpis = ProgramFixture.WaitForPodpis()
        Dim lsv As ListView = CType(podpis.Controls.Find("lsvCertyfikaty", True)(0), ListView)
        ProgramFixture.OnUi(podpis, Sub() lsv.Items(0).Selected = True)
        ProgramFixture.Click(podpis, "cbtPodpisz")
    End Sub

    ''' <summary>The zip that the service kept: its names and the files its signature refers to.</summary>
    Private Function Odebrany() As Tuple(Of String(), String())
        ' Single: exactly one package must have reached the service in this test's folder.
        Dim zip As String = Directory.GetFiles(Path.Combine(_dir, "received"), "*.zip").Single()
        Using z As ZipArchive = ZipFile.OpenRead(zip)
            Dim sig As New XmlDocument()
            sig.Load(z.GetEntry("META-INF/podpis-signatures.xml").Open())
            ' The URI of every ds:Reference in the ASiC signature, that is, the files it covers.
            Dim refs As String() = sig.GetElementsByTagName("Reference", "http://www.w3.org/2000/09/xmldsig#").Cast(Of XmlElement)().Select(Function(r) r.GetAttribute("URI")).ToArray()
            Return Tuple.Create(z.Entries.Select(Function(e) e.FullName).ToArray(), refs)
        End Using
    End Function

    <Fact>
    Public Sub ApdAsic_WizardRulesThenSignedPackageAccepted()
        Dim reply = Send("modKas", "cmdPodpisz.ApdAsic")
        Dim wizard As Form = ProgramFixture.WaitForForm(Of frmWypisKas)(20000)
        ' A .txt deed is refused for its extension.
        Wybierz(wizard, "cbtDokumentNotWybierz", Plik("akt.txt", 3000))
        Assert.Contains("Dopuszczalne rozszerzenia pliku to: rtf, odt, doc i docx", Odpowiedz())
        ' 1000 bytes is below 1 KB, so even an allowed extension is refused.
        Wybierz(wizard, "cbtDokumentNotWybierz", Plik("maly.docx", 1000))
        Assert.Contains("mniejszy niż 1KB", Odpowiedz())
        Dim akt As String = Plik("akt.docx", 3000)
        Wybierz(wizard, "cbtDokumentNotWybierz", akt)
        ' Dalej becomes enabled once a valid deed is chosen.
        ProgramFixture.WaitUntil(Function() wizard.Controls.Find("cbtDalej", True)(0).Enabled, 5000)
        ProgramFixture.Click(wizard, "cbtDalej")

        Dim pdf As String = Plik("mapa.pdf", 400), xls As String = Plik("tabela.xlsx", 300)
        ' Four files at once. The PDF asks Yes or No, the 99-byte ODT is refused, and akt.docx is
        ' already the deed; only the PDF and the XLSX are kept.
        Wybierz(wizard, "cbtZalacznikiDodaj", pdf, Plik("drobny.odt", 99), akt, xls)
        Dim texts As New List(Of String)
        ' The boxes' order is not asserted, so their texts are gathered and matched below; the
        ' first is answered Yes, for the PDF question.
        texts.Add(Odpowiedz(DialogResult.Yes))
        texts.Add(Odpowiedz())
        texts.Add(Odpowiedz())
        Assert.Contains(texts, Function(t) t.Contains("Czy na pewno chcesz dołączyć plik w formacie PDF?"))
        Assert.Contains(texts, Function(t) t.Contains("drobny.odt"))
        Assert.Contains(texts, Function(t) t.Contains("akt.docx został już wskazany jako Dokument Notarialny"))
        ' The list shows the kept files' paths in lower case.
        Assert.Equal({pdf.ToLower(), xls.ToLower()}, Lista(wizard))
        Dim lsv As ListView = CType(wizard.Controls.Find("lsvZalaczniki", True)(0), ListView)
        ProgramFixture.OnUi(wizard, Sub() lsv.Items(1).Selected = True)
        ProgramFixture.Click(wizard, "cbtZalacznikiUsun")
        ' Removing an attachment asks for confirmation, leaving the PDF alone.
        Odpowiedz(DialogResult.Yes)
        ProgramFixture.WaitUntil(Function() Lista(wizard).Length = 1, 5000)
        ProgramFixture.Click(wizard, "cbtDalej")
        ProgramFixture.WaitUntil(Function() Lista(wizard).Length = 2, 5000)
        ' The next page lists the deed first, with its path as given and a suffix, then the
        ' attachment.
        Assert.Equal({akt & "    (dokument notarialny)", pdf.ToLower()}, Lista(wizard))
        ProgramFixture.Click(wizard, "cbtDalej")

        Podpisz()
        Dim w = Wynik(reply)
        Assert.Equal(2, w.Item1)
        Assert.Contains("<intStatus>0</intStatus>", w.Item2)
        Dim zip = Odebrany()
        ' Inside the package the deed becomes DokumentNot.docx and the PDF Zalacznik1.pdf, next to
        ' DokumentNot.xml; the signature refers to each of them.
        Assert.Subset(New HashSet(Of String)(zip.Item1), New HashSet(Of String)({"DokumentNot.xml", "DokumentNot.docx", "Zalacznik1.pdf"}))
        Assert.Subset(New HashSet(Of String)(zip.Item2), New HashSet(Of String)({"DokumentNot.xml", "DokumentNot.docx", "Zalacznik1.pdf"}))
    End Sub

    <Fact>
    Public Sub WypisAsic_AnulujReturns1ThenDeedAccepted()
        Dim cancelled = Send("modKas", "cmdPodpisz.WypisAsic")
        ' Anuluj at the wizard's first page ends the job with 1 and sends nothing.
        ProgramFixture.Click(ProgramFixture.WaitForForm(Of frmWypisKas)(20000), "cbtAnuluj")
        Assert.Equal(1, Wynik(cancelled).Item1)

        Dim reply = Wypis("wypis.odt")
        Dim w = Wynik(reply)
        Assert.Equal(2, w.Item1)
        Assert.Contains("<intStatus>0</intStatus>", w.Item2)
        ' The ODT deed arrives as DokumentNot.odt and is covered by the signature.
        Assert.Contains("DokumentNot.odt", Odebrany().Item2)
    End Sub

    <Fact>
    Public Sub XmlAsic_PdfDeedWithAttachmentAccepted_AnulujReturns1()
        Dim cancelled = Send("modKrs", "cmdPodpisz.XmlAsic")
        ProgramFixture.Click(ProgramFixture.WaitForForm(Of frmZalaczniki)(20000), "cbtAnuluj")
        Assert.Equal(1, Wynik(cancelled).Item1)

        Dim reply = Send("modKrs", "cmdPodpisz.XmlAsic")
        Dim wizard As Form = ProgramFixture.WaitForForm(Of frmZalaczniki)(20000)
        Wybierz(wizard, "cbtDokumentNotWybierz", Plik("wyciag.docx", 3000))
        ' This wizard takes a PDF deed only.
        Assert.Contains("nie posiada rozszerzenia pdf", Odpowiedz())
        Wybierz(wizard, "cbtDokumentNotWybierz", Plik("wyciag.pdf", 3000))
        ProgramFixture.WaitUntil(Function() wizard.Controls.Find("cbtDalej", True)(0).Enabled, 5000)
        ProgramFixture.Click(wizard, "cbtDalej")
        ' One RTF attachment, signed as Zalacznik1.rtf.
        Wybierz(wizard, "cbtZalacznikiDodaj", Plik("odpis.rtf", 500))
        ProgramFixture.WaitUntil(Function() Lista(wizard).Length = 1, 5000)
        ProgramFixture.Click(wizard, "cbtDalej")
        ProgramFixture.WaitUntil(Function() Lista(wizard).Length = 2, 5000)
        ProgramFixture.Click(wizard, "cbtDalej")
        Podpisz()
        Dim w = Wynik(reply)
        Assert.Equal(2, w.Item1)
        Assert.Contains("<intStatus>0</intStatus>", w.Item2)
        Assert.Subset(New HashSet(Of String)(Odebrany().Item2), New HashSet(Of String)({"DokumentNot.xml", "DokumentNot.pdf", "Zalacznik1.rtf"}))
    End Sub

    ''' <summary>WypisAsic through its wizard with a deed only (of random bytes), then Podpisz.</summary>
    Private Function Wypis(deed As String, Optional extra As String = "") As Task(Of XDocument)
        Dim reply = Send("modKas", "cmdPodpisz.WypisAsic", extra)
        Dim wizard As Form = ProgramFixture.WaitForForm(Of frmWypisKas)(20000)
        ' 30000 bytes: large enough to exceed the 10000-byte limit that Send_ErrorPaths sets.
        Wybierz(wizard, "cbtDokumentNotWybierz", Plik(deed, 30000))
        ProgramFixture.WaitUntil(Function() wizard.Controls.Find("cbtDalej", True)(0).Enabled, 5000)
        For Each n As Integer In {0, 1}
            ' Copied so each lambda waits for its own count: no rows after the first Dalej, the
            ' deed's row after the second.
            Dim rows As Integer = n
            ProgramFixture.Click(wizard, "cbtDalej")
            ProgramFixture.WaitUntil(Function() Lista(wizard).Length = rows, 5000)
        Next
        ' The summary's Dalej closes the wizard (its handle goes: no Lista then).
        ProgramFixture.Click(wizard, "cbtDalej")
        Podpisz()
        Return reply
    End Function

    ''' <summary>A failed send: the reply's status and the progress window's error, which is then closed.</summary>
    Private Function Blad(deed As String) As Tuple(Of String, String)
        ' Wypis runs the whole wizard and the signing, so any failure here belongs to the send
        ' itself.
        Dim reply = Wypis(deed)
        Dim progress As frmSoapWysylkaProgress = Nothing
        ProgramFixture.WaitUntil(Function()
                                     progress = ProgramFixture.FindForm(Of frmSoapWysylkaProgress)()
                                     ' On an error the progress window's Anuluj button turns into
                                     ' Zamknij and lblBladOpis holds the description.
                                     Return progress IsNot Nothing AndAlso progress.Controls.Find("cbtAnuluj", True)(0).Text = "Zamknij"
                                 End Function, 60000)
        Assert.NotNull(progress)
        Dim text As String = progress.Controls.Find("lblBladOpis", True)(0).Text
        ProgramFixture.Click(progress, "cbtAnuluj")
        Dim w = Wynik(reply)
        ' Even a failed send answers with 2; the service's status is carried in strDane.
        Assert.Equal(2, w.Item1)
        Return Tuple.Create(w.Item2, text)
    End Function

    <Fact>
    Public Sub Send_ErrorPaths_ConnectionTooLargeAndStatusBody()
        ' With the service stopped, nothing answers on its address, and the connection fails with
        ' -3001.
        _service.Dispose()
        Dim w = Blad("wypis1.doc")
        Assert.Contains("<intStatus>-3001</intStatus>", w.Item1)
        Assert.Contains("błąd podczas nawiązywania połączenia z serwerem zdalnym", w.Item2)

        ' The 30000-byte deed exceeds the 10000-byte limit, which gives -3004 and the size
        ' message.
        _service = Service(limit:=10000)
        w = Blad("wypis2.doc")
        Assert.Contains("<intStatus>-3004</intStatus>", w.Item1)
        Assert.Contains("Rozmiar wybranych plików przekracza dopuszczalny limit", w.Item2)
        _service.Dispose()

        ' An address the service does not serve: HTTP 404 whose body carries the service's status.
        _service = Service()
        ' The address goes base64-encoded in strUslugaUrl; the service answers 404 with a body
        ' that still carries its status, -5.
        Dim url As String = Convert.ToBase64String(Encoding.UTF8.GetBytes("https://registry-service.example:9001/ws/wsInny"))
        Dim s = Wynik(Wypis("wypis3.doc", "<strUslugaUrl>" & url & "</strUslugaUrl>"))
        Assert.Equal(2, s.Item1)
        Assert.Contains("<intStatus>-5</intStatus>", s.Item2)
        ' None of the three failed sends left a file in the received folder.
        Assert.False(Directory.EnumerateFiles(Path.Combine(_dir, "received")).Any())
    End Sub
End Class
