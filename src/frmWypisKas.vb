' Runs a three-step wizard dialog that collects a notarial document file and optional attachments
' and then returns them to the caller. The current step is held in aapWidok. The Dalej and Wstecz
' handlers move through the steps DokumentNot, Zalaczniki and Podsumowanie, switching panels and
' buttons and refilling the shared list view. The chosen document path and the attachment list
' live in two private fields, which the caller reads through the read-only properties after the
' dialog closes with OK. A three-minute timer started when the form is shown cancels the dialog by
' clicking Anuluj if the user does not reach the first Dalej click in time.
Imports System.IO

Public Class frmWypisKas

#Region "Zmienne prywatne"

    ''' <summary>
    ''' Timeout timer: aafShown starts it, and the first Dalej click, Anuluj or its own Tick stops
    ''' it; nothing in this form restarts it after that.
    ''' </summary>
    Private WithEvents aapTimerTimeout As New Timer

    ''' <summary>
    ''' Full path of the chosen notarial document; it stays empty until aafDokumentNotWybierz
    ''' accepts a file, and the Dalej checks test its trimmed length.
    ''' </summary>
    Private _aapDokumentNot As String = ""
    ''' <summary>
    ''' Attachment paths stored as lowercase strings, so Contains in cbtDodaj_Click and Remove in
    ''' cbtUsun_Click compare the same casing that the list view displays.
    ''' </summary>
    Private _aapZalaczniki As New ArrayList
    ''' <summary>
    ''' Current wizard step; it decides what aafDalej, aafWstecz and lsvZalaczniki_MouseClick do.
    ''' </summary>
    Private aapWidok As enuWidok = enuWidok.DokumentNot
    Private Enum enuWidok
        DokumentNot = 0
        Zalaczniki = 1
        Podsumowanie = 2
    End Enum

#End Region

    ''' <summary>
    ''' Plik dokumentu notarialnego
    ''' </summary>
    Friend ReadOnly Property aapDokumentNot() As String
        Get
            ' Empty string until a document has been accepted, so callers should read it only
            ' after the dialog returns OK.
            Return _aapDokumentNot
        End Get
    End Property

    ''' <summary>
    ''' Zalaczniki transakcji
    ''' </summary>
    Friend ReadOnly Property aapZalaczniki() As ArrayList
        Get
            ' Returns the live list rather than a copy, so a caller that changes it changes this
            ' form's state.
            Return _aapZalaczniki
        End Get
    End Property

    Friend Sub New()
        InitializeComponent()
    End Sub

#Region "Procedury"

    Private Sub aafFrmLoad(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            'Domyslna ikona formatki
            Dim objAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
            ' The icon is loaded from an embedded resource that is looked up relative to this
            ' form's type namespace.
            Me.Icon = New Icon(objAssembly.GetManifestResourceStream(Me.GetType, "icoTray1.ico"))

            'Domyslny tytul formatki
            Me.Text = "appRennenexSign"

            'Opcja oczekiwanie
            Me.SuspendLayout()
            ' Dalej stays disabled until aafDokumentNotWybierz accepts a document, and nothing in
            ' this form disables it again afterwards.
            cbtDalej.Enabled = False
            cbtDalej.BackColor = Color.LightGray

            'Formatka
            pnlZalaczniki.Visible = False
            pnlDokumentNot.Visible = True
            ' Button positions are hard-coded for each step; aafWstecz and aafDokumentNotWybierz
            ' restore these same coordinates when returning to the first step.
            cbtAnuluj.Location = New Point(418, 9)
            cbtWstecz.Visible = False

            Me.ResumeLayout()

        Catch ex As Exception
            ' Each handler routes exceptions to aafBlad with the form name and the handler name,
            ' so a failure is reported instead of crashing the dialog.
            aafBlad(ex, 0, Me.Name, "aafFrmLoad")
        End Try
    End Sub
    Private Sub aafShown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Try

            ' Clears TopMost once the form is visible, so the dialog no longer stays above other
            ' windows.
            Me.TopMost = False
            'Uruchom timer timeout
            aapTimerTimeout.Interval = 180000
            ' An interval of 180000 ms is 180 seconds, or three minutes; when it elapses, the Tick
            ' handler cancels the dialog.
            aapTimerTimeout.Start()

        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "aafShown")
        End Try
    End Sub
    ''' <summary>
    ''' Zatwierdz wybrane opcje i przejdz dalej, zwrocic wybrane parametry
    ''' </summary>
    Private Sub aafDalej(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbtDalej.Click
        ' Each click advances one step: DokumentNot to Zalaczniki, then Zalaczniki to
        ' Podsumowanie, and in Podsumowanie it closes with OK.
        Try

            'Blokada timera
            aapTimerTimeout.Stop()

            'Focus
            cbtFocus.Focus()
            ' Moves keyboard focus off the clicked button onto cbtFocus; the other button handlers
            ' do the same.
            cbtFocus.Select()

            'Nastepny krok
            Select Case aapWidok
                Case enuWidok.DokumentNot
                    ' Second guard besides the disabled button: a whitespace-only path counts as
                    ' no document.
                    If _aapDokumentNot.Trim.Length > 0 Then
                        aapWidok = enuWidok.Zalaczniki

                        'Przerysowanie formatki
                        Me.SuspendLayout()
                        ' The document picker is hidden while attachments are edited; aafWstecz
                        ' shows it again and puts it back at its first-step position.
                        cbtDokumentNotWybierz.Visible = False
                        cbtAnuluj.Location = New Point(445, 9)
                        cbtWstecz.Visible = True
                        cbtWstecz.Enabled = True
                        cbtWstecz.Location = New Point(558, 9)
                        pnlDokumentNot.Visible = False
                        pnlZalaczniki.Visible = True
                        lblZalacznikiInfo.Text = "Użyj klawisza Dodaj / Usuń, aby załączyć lub usunąć wybrane pliki."
                        cbtZalacznikiDodaj.Visible = True
                        cbtZalacznikiUsun.Visible = True
                        ' Rebuilds the list view from _aapZalaczniki so that any attachments added
                        ' earlier reappear when the user comes back to this step.
                        aafFillZalaczniki()
                        Me.ResumeLayout()
                        Me.Refresh()

                    Else
                        MessageBox.Show("Nie wybrano pliku zawierającego treść dokumentu notarialnego!" & vbCrLf & vbCrLf &
                                         "Wybierz właściwy plik i spróbuj jeszcze raz ...", "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If

                ' Moving to the summary reuses pnlZalaczniki and lsvZalaczniki; only the labels,
                ' the button visibility and the list contents change.
                Case enuWidok.Zalaczniki
                    aapWidok = enuWidok.Podsumowanie
                    lblZalacznikiWybor.Text = "Podsumowanie - lista załączonych plików:"
                    lblZalacznikiInfo.Text = "Proszę się upewnić, że zawartość plików jest prawidłowa."
                    cbtZalacznikiDodaj.Visible = False
                    cbtZalacznikiUsun.Visible = False
                    ' Builds the summary list, in which every row's Tag holds a file path that
                    ' lsvZalaczniki_MouseClick opens.
                    aafFillPodsumowanie()

                Case enuWidok.Podsumowanie
                    ' The document is checked again here because the summary can only be reached
                    ' after it was set, but a blank path must still never close with OK.
                    If _aapDokumentNot.Trim.Length = 0 Then
                        MessageBox.Show("Nie wybrano pliku zawierającego treść dokumentu notarialnego!" & vbCrLf & vbCrLf &
                                        "Aby kontynuować, wróc do poprzedniego kroku i wybierz właściwy plik ...", "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        'Zakoncz zwracajac wybrane pliki
                        Me.DialogResult = DialogResult.OK
                    End If

            End Select

        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "aafDalej")
        End Try
    End Sub

    ''' <summary>
    ''' Reverses one step of aafDalej; clicking it on the first step does nothing, because Wstecz is
    ''' hidden there and has no Case.
    ''' </summary>
    Private Sub aafWstecz(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbtWstecz.Click
        Try

            cbtFocus.Focus()
            cbtFocus.Select()
            Me.SuspendLayout()

            Select Case aapWidok

                Case enuWidok.Zalaczniki
                    ' Going back to the first step keeps _aapDokumentNot and the attachments, so
                    ' the user can change the document without losing the list.
                    aapWidok = enuWidok.DokumentNot
                    cbtWstecz.Visible = False
                    cbtDokumentNotWybierz.Visible = True
                    cbtDokumentNotWybierz.Location = New Point(526, 9)
                    cbtAnuluj.Location = New Point(418, 9)
                    pnlZalaczniki.Visible = False
                    pnlDokumentNot.Visible = True

                Case enuWidok.Podsumowanie
                    ' Restores the editing labels and the Dodaj and Usuń buttons that aafDalej hid
                    ' for the summary, then reloads the editable list without the document row.
                    aapWidok = enuWidok.Zalaczniki
                    lblZalacznikiWybor.Text = "Opcjonalne załączniki przekazywane wraz z dokumentem notarialnym:"
                    lblZalacznikiInfo.Text = "Użyj klawisza Dodaj / Usuń, aby załączyć lub usunąć wybrane pliki."
                    cbtZalacznikiDodaj.Visible = True
                    cbtZalacznikiUsun.Visible = True
                    aafFillZalaczniki()

            End Select

            Me.ResumeLayout()

        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "aafWstecz")
        End Try
    End Sub

    Private Sub aafFillZalaczniki()
        Try

            ' Clear removes both the items and the columns, so the columns must be added again on
            ' every refill; otherwise the summary's extra column would remain.
            lsvZalaczniki.Clear()
            lsvZalaczniki.SmallImageList = imgIkony
            ' The Plik column takes the remaining width after the 100-pixel Rozmiar column plus a
            ' 22-pixel margin; for a 600-pixel list it gets 478 pixels.
            lsvZalaczniki.Columns.Add("Plik", lsvZalaczniki.Width - 122, HorizontalAlignment.Left)
            lsvZalaczniki.Columns.Add("Rozmiar", 100, HorizontalAlignment.Left)
            lsvZalaczniki.BackColor = SystemColors.Info
            lsvZalaczniki.HotTracking = False
            lsvZalaczniki.HoverSelection = False
            ' MultiSelect is on here so that cbtUsun_Click can remove several selected attachments
            ' at once.
            lsvZalaczniki.MultiSelect = True

            'Wczytanie plikow
            For i = 0 To _aapZalaczniki.Count - 1
                ' The item text is the stored lowercase path, and cbtUsun_Click uses this exact
                ' text as the key to remove it.
                Dim objLvi As ListViewItem = lsvZalaczniki.Items.Add(_aapZalaczniki(i).ToString)
                objLvi.ImageIndex = aafGetImageIndex(_aapZalaczniki(i).ToString)
                ' The size column is filled only for files that still exist; a missing file keeps
                ' its row but shows no size.
                If File.Exists(_aapZalaczniki(i)) Then
                    Dim objFile As New FileInfo(_aapZalaczniki(i).ToString)
                    objLvi.SubItems.Add(aafGetPlikRozmiar(objFile.Length))
                End If
            Next

        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "aafFillZalaczniki")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the read-only summary: the document comes first, then each attachment, and each row
    ''' gets a "pokaż" cell when the file exists.
    ''' </summary>
    Private Sub aafFillPodsumowanie()

        lsvZalaczniki.Clear()
        lsvZalaczniki.SmallImageList = imgIkony
        ' The width is reduced by 202 to make room for both the 100-pixel Rozmiar column and the
        ' 80-pixel link column.
        lsvZalaczniki.Columns.Add("Plik", lsvZalaczniki.Width - 202, HorizontalAlignment.Left)
        lsvZalaczniki.Columns.Add("Rozmiar", 100, HorizontalAlignment.Left)
        lsvZalaczniki.Columns.Add("", 80, HorizontalAlignment.Left)
        lsvZalaczniki.BackColor = SystemColors.Info
        ' Single selection matches lsvZalaczniki_MouseClick, which opens only SelectedItems(0).
        lsvZalaczniki.MultiSelect = False
        lsvZalaczniki.HotTracking = True

        'Pierwszy jest zawsze dokument notarialna
        Dim objLvi_DokumentNot As ListViewItem = lsvZalaczniki.Items.Add(_aapDokumentNot & "    (dokument notarialny)")
        objLvi_DokumentNot.ForeColor = Color.Brown
        ' Tag holds the path without the label; lsvZalaczniki_MouseClick passes it to the shell.
        objLvi_DokumentNot.Tag = _aapDokumentNot
        objLvi_DokumentNot.ImageIndex = aafGetImageIndex(_aapDokumentNot)

        If File.Exists(_aapDokumentNot) Then
            Dim objFile As New FileInfo(_aapDokumentNot)
            objLvi_DokumentNot.SubItems.Add(aafGetPlikRozmiar(objFile.Length))
            objLvi_DokumentNot.SubItems.Add("pokaż")
        End If

        'Plikki zalacznikow
        For i = 0 To _aapZalaczniki.Count - 1
            Dim objLvi As ListViewItem = lsvZalaczniki.Items.Add(_aapZalaczniki(i).ToString)

            ' Attachment rows also carry their path in Tag, so a click on any row opens the
            ' matching file.
            objLvi.Tag = _aapZalaczniki(i).ToString
            objLvi.ImageIndex = aafGetImageIndex(_aapZalaczniki(i).ToString)

            If File.Exists(_aapZalaczniki(i)) Then
                Dim objFile As New FileInfo(_aapZalaczniki(i).ToString)
                objLvi.SubItems.Add(aafGetPlikRozmiar(objFile.Length))
                ' A separate subitem object lets only the "pokaż" cell be coloured blue, which
                ' works only if UseItemStyleForSubItems is off for the item.
                Dim objSubItem As New ListViewItem.ListViewSubItem
                objSubItem.Text = "pokaż"
                objSubItem.ForeColor = Color.Blue
                objLvi.SubItems.Add(objSubItem)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Maps a path to an image index in imgIkony by its lowercased extension; for example
    ''' "C:\dir\Raport.v2.PDF" gives the file name "Raport.v2.PDF", the text after the last dot,
    ''' "pdf", and the Pdf icon.
    ''' </summary>
    Private Function aafGetImageIndex(strSciezka As String) As Integer
        Dim intImageIndex As Integer = 0
        ' Only the file name is inspected, so a dot in a folder name such as "C:\a.b\plik" does
        ' not count as an extension and the unknown icon is used.
        Dim strPlik As String = Path.GetFileName(strSciezka)
        If strPlik.IndexOf(".") >= 0 Then
            ' LastIndexOf takes the final extension, so "archiwum.tar.gz" maps to "gz" and the Zip
            ' icon.
            Dim strFileExt As String = strPlik.Substring(strPlik.LastIndexOf(".") + 1).ToLower
            Select Case strFileExt
                Case "bat"
                    intImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Bat.png")
                Case "bmp"
                    intImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Bmp.png")
                Case "crt", "pem", "pfx", "cert"
                    intImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Crt.png")
                Case "dll"
                    intImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Dll.png")
                Case "doc", "docx", "rtf"
                    intImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Doc.png")
                Case "exe", "com"
                    intImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_exe.png")
                Case "htm", "html"
                    intImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Htm.png")
                Case "pdf"
                    intImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Pdf.png")
                Case "jpg", "jpeg", "png", "gif"
                    intImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Pic.png")
                Case "reg"
                    intImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Reg.png")
                Case "txt"
                    intImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Txt.png")
                Case "xls", "xlsx", "csv"
                    intImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Xls.png")
                Case "xml"
                    intImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Xml.png")
                Case "zip", "rar", "7z", "gz", "tar", "arj", "ace"
                    intImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Zip.png")
                Case Else
                    ' IndexOfKey returns -1 if the key is not in imgIkony, and that index is
                    ' returned unchanged.
                    intImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Nieznany.png")
            End Select
        Else
            intImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Nieznany.png")
        End If

        Return intImageIndex
    End Function

#End Region

#Region "Dokument Notarialny"

    ''' <summary>
    ''' Lets the user pick the document, checks its extension and minimum size, shows its dates and
    ''' size, stores the path and enables Dalej.
    ''' </summary>
    Private Sub aafDokumentNotWybierz(ByVal sender As Object, ByVal e As EventArgs) Handles cbtDokumentNotWybierz.Click
        Try

            cbtFocus.Focus()
            cbtFocus.Select()

            'Wybór pliku
            Dim objOpenFileDialog As New OpenFileDialog
            objOpenFileDialog.Title = "Wybierz plik zawierający edytowalną postać dokumentu notarialnego"
            ' The filter limits the choice to the four allowed types, but the extension is checked
            ' again below because the user can still type any file name.
            objOpenFileDialog.Filter = "Pliki tekstowe sformatowane (*.rtf, *.odt, *.doc, *.docx)|*.rtf;*.odt;*.doc;*.docx"
            objOpenFileDialog.InitialDirectory = "::{20D04FE0-3AEA-1069-A2D8-08002B30309D}"
            ' Cancelling the dialog leaves the current document and the form unchanged.
            If objOpenFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                If (objOpenFileDialog.FileName.ToLower.EndsWith(".doc") OrElse
                    objOpenFileDialog.FileName.ToLower.EndsWith(".docx") OrElse
                    objOpenFileDialog.FileName.ToLower.EndsWith(".odt") OrElse
                    objOpenFileDialog.FileName.ToLower.EndsWith(".rtf")) Then

                    'Rozmiar pliku
                    Dim objFile As New FileInfo(objOpenFileDialog.FileName)
                    ' Files at or below the application-wide minimum size are rejected, and any
                    ' earlier choice stays in place.
                    If objFile.Length <= aapAplikacja.aapDokNotarialnyRozmiarMin Then
                        MessageBox.Show("Wybrany plik jest mniejszy niż 1KB!" & vbCrLf & vbCrLf &
                                        "Wybierz plik zawierający edytowalną postać dokumentu notarialnego i spróbuj jeszcze raz ...", "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        lblDokumentNotPlikNazwa.ForeColor = Color.CornflowerBlue
                        lblDokumentNotPlikNazwa.Font = New Font("Arial", 10, FontStyle.Bold)
                        lblDokumentNotPlikNazwa.Text = objOpenFileDialog.FileName
                        Me.Refresh()

                        'Informacje dodatkowe
                        Me.SuspendLayout()
                        lblPlikDataModyfikacji.Visible = True
                        lblPlikDataModyfikacjiValue.Visible = True
                        ' Format applies the .NET pattern to the DateTime, giving for example
                        ' "2020-01-31  14:05" with two spaces between the date and the time.
                        lblPlikDataModyfikacjiValue.Text = Format(objFile.LastWriteTime, "yyyy-MM-dd  HH:mm").Trim
                        lblPlikDataUtworzenia.Visible = True
                        lblPlikDataUtworzeniaValue.Visible = True
                        lblPlikDataUtworzeniaValue.Text = Format(objFile.CreationTime, "yyyy-MM-dd  HH:mm").Trim
                        lblPlikRozmiar.Visible = True
                        lblPlikRozmiarValue.Visible = True
                        lblPlikRozmiarValue.Text = aafGetPlikRozmiar(objFile.Length)
                        objFile = Nothing

                        'Przypisanie wybranego pliku
                        _aapDokumentNot = objOpenFileDialog.FileName

                        'Formatka
                        cbtDalej.Enabled = True
                        cbtDalej.BackColor = Color.PaleGreen
                        ' After the first pick the button becomes "Zmień plik" and moves to the
                        ' position that aafWstecz also uses.
                        cbtDokumentNotWybierz.Text = "Zmień plik"
                        cbtDokumentNotWybierz.Location = New Point(526, 9)
                        cbtDokumentNotWybierz.Width = 137
                        cbtAnuluj.Location = New Point(418, 9)
                        Me.ResumeLayout()
                        Me.Refresh()

                    End If
                Else
                    MessageBox.Show("Wybrane rozszerzenie pliku nie jest dozwolone w załączniku nr 2 do rozporządzenia dotyczącego Krajowych Ram Interoperacyjności, minimalnych wymagań dla rejestrów publicznych " &
                            "i wymiany informacji w postaci elektronicznej i wymagań dla systemów teleinformatycznych." & vbCrLf &
                            vbCrLf &
                            "Dopuszczalne rozszerzenia pliku to: rtf, odt, doc i docx.", "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If
        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "aafDokumentNotWybierz")
        End Try
    End Sub

#End Region

#Region "Zalaczniki"

    Private Sub cbtAnuluj_Click(sender As Object, e As EventArgs) Handles cbtAnuluj.Click
        Try

            aapTimerTimeout.Stop()
            ' Setting DialogResult on a modal form closes it; the caller then gets Cancel, and the
            ' chosen files should be ignored.
            Me.DialogResult = Windows.Forms.DialogResult.Cancel

        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "cbtAnuluj_Click")
        End Try
    End Sub
    ''' <summary>
    ''' Adds the selected files to _aapZalaczniki after the checks below, then refreshes the list
    ''' once for the whole batch.
    ''' </summary>
    Private Sub cbtDodaj_Click(sender As Object, e As EventArgs) Handles cbtZalacznikiDodaj.Click
        Try

            cbtFocus.Focus()
            cbtFocus.Select()

            'Wybór pliku
            Dim objOpenFileDialog As New OpenFileDialog
            objOpenFileDialog.InitialDirectory = "::{20D04FE0-3AEA-1069-A2D8-08002B30309D}"
            objOpenFileDialog.Multiselect = True
            objOpenFileDialog.Title = "Wybierz załączniki"

            If objOpenFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Dim arrPliki As String() = objOpenFileDialog.FileNames
                For i = 0 To arrPliki.Count - 1

                    ' The document itself cannot also be an attachment; the comparison is trimmed
                    ' and ignores case.
                    If arrPliki(i).Trim.ToUpper = _aapDokumentNot.Trim.ToUpper Then

                        MessageBox.Show("Plik " & Path.GetFileName(arrPliki(i)) & " został już wskazany jako Dokument Notarialny. " &
                                        "Dodanie tego samego pliku jako załącznika nie jest możliwe.", "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)

                    Else
                        Dim blnAktywny As Boolean = True
                        ' PDF files need an explicit Yes; answering No skips only that file and
                        ' the loop continues with the rest.
                        If arrPliki(i).ToLower.EndsWith(".pdf") Then
                            If MessageBox.Show("Wybrano plik z rozszerzeniem .pdf." & vbCrLf &
                                               "Zgodnie z postanowieniami art. 84a §3 ustawy Ordynacja podatkowa oraz postanowieniami rozporządzenia w sprawie Krajowych Ram Interoperacyjności, dokumenty skanowane powinny być ograniczone do " &
                                           "niezbędnego minimum (mapy, decyzje administracyjne)." & vbCrLf & vbCrLf & "Czy na pewno chcesz dołączyć plik w formacie PDF?",
                                           "appRennenexSign", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = MsgBoxResult.No Then
                                blnAktywny = False
                            End If
                        ElseIf arrPliki(i).ToLower.EndsWith(".ods") OrElse arrPliki(i).ToLower.EndsWith(".xls") OrElse arrPliki(i).ToLower.EndsWith(".xlsx") Then
                            blnAktywny = True
                        ElseIf arrPliki(i).ToLower.EndsWith(".odt") OrElse arrPliki(i).ToLower.EndsWith(".rtf") OrElse arrPliki(i).ToLower.EndsWith(".doc") OrElse arrPliki(i).ToLower.EndsWith(".docx") Then
                            blnAktywny = True
                        Else
                            MessageBox.Show("Wybrane rozszerzenie pliku nie jest dozwolone w załączniku nr 2 do rozporządzenia dotyczącego " &
                            "Krajowych Ram Interoperacyjności, minimalnych wymagań dla rejestrów publicznych i wymiany informacji w postaci elektronicznej " &
                            "i wymagań dla systemów teleinformatycznych.", "appRenneNexSign", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            blnAktywny = False
                        End If

                        If blnAktywny Then
                            ' Paths are lowercased before the duplicate check and before storage,
                            ' so "A.DOC" and "a.doc" count as the same attachment and the second
                            ' is skipped silently.
                            If Not _aapZalaczniki.Contains(arrPliki(i).ToLower) Then

                                'Rozmiar pliku
                                Dim objFile As New FileInfo(arrPliki(i))
                                ' Files under 100 bytes are rejected one by one with a message,
                                ' and the other selected files are still processed.
                                If objFile.Length < 100 Then
                                    MessageBox.Show("Wybrany plik jest mniejszy niż 1KB! Nazwa pliku: " & Path.GetFileName(arrPliki(i)), "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                Else

                                    _aapZalaczniki.Add(arrPliki(i).ToLower)
                                End If

                            End If
                        End If
                    End If
                Next

                'Wypelnij kontrolke dany
                aafFillZalaczniki()

            End If
            objOpenFileDialog = Nothing

        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "cbtDodaj_Click")
        End Try
    End Sub
    Private Sub cbtUsun_Click(sender As Object, e As EventArgs) Handles cbtZalacznikiUsun.Click
        Try


            cbtFocus.Focus()
            cbtFocus.Select()

            ' Removal requires a selection and a Yes answer; with nothing selected the user only
            ' gets a hint.
            If lsvZalaczniki.SelectedItems.Count > 0 Then
                If MessageBox.Show("Czy chcesz usunąć zaznaczony plik z listy?", "appRennenexSign", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = vbYes Then
                    For i = 0 To lsvZalaczniki.SelectedItems.Count - 1
                        ' Removes by the displayed text, which is the same lowercase string stored
                        ' in the list; the list view is not changed until aafFillZalaczniki
                        ' rebuilds it.
                        _aapZalaczniki.Remove(lsvZalaczniki.SelectedItems(i).Text)
                    Next
                    aafFillZalaczniki()
                End If
            Else
                MessageBox.Show("Wybierz załącznik który chcesz usunąć!", "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "cbtUsun_Click")
        End Try
    End Sub
    Private Sub lsvZalaczniki_MouseClick(sender As Object, e As MouseEventArgs) Handles lsvZalaczniki.MouseClick

        Try

            ' Opening files works only in the summary step; in the Zalaczniki step clicks just
            ' select rows for removal.
            If aapWidok = enuWidok.Podsumowanie Then

                Application.DoEvents()
                If lsvZalaczniki.SelectedItems.Count > 0 Then
                    Dim crtProcess As New Process
                    ' The row's Tag path goes to the shell (UseShellExecute), which opens the file
                    ' in the program associated with its extension.
                    Dim crtProcessStart As New ProcessStartInfo(lsvZalaczniki.SelectedItems(0).Tag)
                    crtProcessStart.WindowStyle = ProcessWindowStyle.Maximized
                    crtProcessStart.UseShellExecute = True
                    crtProcessStart.RedirectStandardError = False
                    crtProcess.StartInfo = crtProcessStart
                    crtProcess.Start()
                    ' Dispose releases only this Process object; the program that was started
                    ' keeps running.
                    crtProcess.Dispose()
                End If

            End If

        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "lsvZalaczniki_MouseClick")
        End Try
    End Sub

#End Region

#Region "Zdarzenia sterujące długością oczekiwania"

    ''' <summary>
    ''' Fires once after the interval set in aafShown if it has not been stopped before then.
    ''' </summary>
    Private Sub aapTimerTimeout_Tick(sender As Object, e As EventArgs) Handles aapTimerTimeout.Tick
        Try

            'Zatrzymaj timer
            aapTimerTimeout.Stop()

            'Automatycznie kliknij Anuluj
            cbtAnuluj.PerformClick()

        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "aapTimerTimeout_Tick")
        End Try
    End Sub

#End Region

End Class
