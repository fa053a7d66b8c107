' Runs a modal three-step wizard. In the first step the user picks a PDF file as the notarial
' document, in the second an optional list of attachment files, and the third shows a summary. The
' step is held in aapWidok. cbtDalej and cbtWstecz move between the steps, and both the attachment
' step and the summary reuse one ListView, lsvZalaczniki, refilled by aafFillZalaczniki or
' aafFillPodsumowanie. Accepting the summary sets DialogResult to OK. Cancelling, or an idle
' timeout that clicks Cancel, sets it to Cancel. The caller then reads the chosen paths through
' aapDokumentNot and aapZalaczniki.
Imports System.IO

Public Class frmZalaczniki
    ''' <summary>
    ''' Wizard steps in the order Next walks them. Back walks them in reverse, and Next from
    ''' Podsumowanie closes the form.
    ''' </summary>
    Private Enum enuWidok
        DokumentNot
        Zalaczniki
        Podsumowanie
    End Enum
    ''' <summary>
    ''' Idle timeout started when the form is first shown. On Tick it presses Cancel, and no shown
    ''' code restarts it once it has stopped.
    ''' </summary>
    Private WithEvents aapTimerTimeout As New Timer
    ''' <summary>
    ''' Full path of the accepted notarial PDF. It stays empty until aafDokumentNotWybierz has
    ''' checked the extension and size.
    ''' </summary>
    Friend ReadOnly Property aapDokumentNot As String
        Get
            Return _aapDokumentNot
        End Get
    End Property
    Private _aapDokumentNot As String = ""
    ''' <summary>
    ''' Returns the field's own ArrayList instance, so the caller sees and can change the same list
    ''' this form fills. It holds attachment paths as strings, in the order they were added.
    ''' </summary>
    Friend ReadOnly Property aapZalaczniki As ArrayList
        Get
            Return _aapZalaczniki
        End Get
    End Property
    Private _aapZalaczniki As New ArrayList
    ''' <summary>
    ''' Starts at the document step, matching the panels that aafFrmLoad makes visible.
    ''' </summary>
    Private aapWidok As enuWidok = enuWidok.DokumentNot
    Friend Sub New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call.
    End Sub
    Private Sub aafFrmLoad(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Dim objAssembly As Reflection.Assembly
            objAssembly = Reflection.Assembly.GetExecutingAssembly()
            ' Loads the icon from an embedded resource whose name is scoped by the form type's
            ' namespace. If the resource is missing, the error goes to aafBlad and the rest of the
            ' setup in this Try block is skipped.
            Me.Icon = New Icon(objAssembly.GetManifestResourceStream(Me.GetType(), "icoTray1.ico"))
            Me.Text = "appRennenexSign"
            Me.SuspendLayout()
            '------------------------------------------------------------------------------------------------------------------
            'Inicjalizacja kontrolek
            '------------------------------------------------------------------------------------------------------------------
            cbtDalej.Enabled = False
            ' Next stays disabled and grey until aafDokumentNotWybierz accepts a document, so the
            ' wizard cannot leave the first step with an empty path.
            cbtDalej.BackColor = Color.LightGray
            pnlZalaczniki.Visible = False
            pnlDokumentNot.Visible = True
            ' Cancel position used while Back is hidden; aafDalej moves it to 445 when Back
            ' appears at 558.
            cbtAnuluj.Location = New Point(418, 9)
            cbtWstecz.Visible = False
            Me.ResumeLayout()
        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "aafFrmLoad")
        End Try
    End Sub
    Private Sub aafShown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Try
            Me.TopMost = False
            ' 180000 ms is 3 minutes. The count starts at Shown, not Load, so it runs from when
            ' the window first appears.
            aapTimerTimeout.Interval = 180000
            aapTimerTimeout.Start()
        Catch exc As Exception
            aafBlad(exc, 0, Me.Name, "aafShown")
        End Try
    End Sub
    ''' <summary>
    ''' Advances the wizard one step according to aapWidok. From the summary it closes the form with
    ''' OK if a document path is set.
    ''' </summary>
    Private Sub aafDalej(sender As Object, e As EventArgs) Handles cbtDalej.Click
        Try
            ' Any Next click ends the timeout for the rest of the dialog's life, including a click
            ' that fails validation.
            aapTimerTimeout.Stop()
            cbtFocus.Focus()
            cbtFocus.Select()
            Select Case aapWidok
                Case enuWidok.DokumentNot
                    'Wybrałes dokument do podpisu - przechodzimy do procesu ładowania załączników
                    If _aapDokumentNot.Trim.Length > 0 Then
                        ' The step changes only when a document path is set. Otherwise the message
                        ' below is shown and the view stays as it is.
                        aapWidok = enuWidok.Zalaczniki
                        Me.SuspendLayout()
                        cbtDokumentNotWybierz.Visible = False
                        cbtAnuluj.Location = New Point(445, 9)
                        cbtWstecz.Visible = True
                        cbtWstecz.Enabled = True
                        cbtWstecz.Location = New Point(558, 9)
                        pnlDokumentNot.Visible = False
                        pnlZalaczniki.Visible = True
                        lblZalacznikiWybor.Text = "Opcjonalne załączniki przekazywane wraz z dokumentem notarialnym:"
                        lblZalacznikiInfo.Text = "Użyj klawisza Dodaj / Usuń, aby załączyć lub usunąć wybrane pliki."
                        cbtZalacznikiDodaj.Visible = True
                        cbtZalacznikiUsun.Visible = True
                        ' Rebuilds the attachment list from _aapZalaczniki, so attachments added
                        ' earlier reappear after going back and forward.
                        aafFillZalaczniki()
                        Me.ResumeLayout()
                        Me.Refresh()
                    Else
                        ' Normally unreachable because Next is disabled until a document is
                        ' accepted. It still guards an empty or whitespace path.
                        MessageBox.Show("Nie wybrano pliku zawierającego treść dokumentu notarialnego!" & vbCrLf & vbCrLf &
                                        "Wybierz właściwy plik i spróbuj jeszcze raz ...",
                                        "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    '------------------------------------------------------------------------------------------------------------------
                Case enuWidok.Zalaczniki
                    'Doładowanie załączników - przechodzimy do podsumowania
                    aapWidok = enuWidok.Podsumowanie
                    ' The summary reuses the attachment panel and ListView. Only the labels
                    ' change, the add and remove buttons are hidden, and the list contents are
                    ' replaced.
                    lblZalacznikiWybor.Text = "Podsumowanie - lista załączonych plików:"
                    lblZalacznikiInfo.Text = "Proszę się upewnić, że zawartość plików jest prawidłowa."
                    cbtZalacznikiDodaj.Visible = False
                    cbtZalacznikiUsun.Visible = False
                    ' Hiding Add and Remove here means cbtUsun_Click never sees the summary rows,
                    ' whose Text carries a suffix that would not match a stored path.
                    aafFillPodsumowanie()
                Case enuWidok.Podsumowanie
                    'Naciśnęliśmy przycisk DALEJ będąc w sekcji Podsumownie. Stąd wychodzimy.
                    'Poniżej jeszcze raz jest sprawdzenie czy na pewno wybrano jakiś plik jako dokument notarialny.
                    'Powinien być już sprawdzony ale na wszelki wypadek ...
                    If _aapDokumentNot.Trim.Length = 0 Then
                        ' Second check of the document path, because the summary can be reached
                        ' only through the first step but the path field is what the caller will
                        ' use.
                        MessageBox.Show("Nie wybrano pliku zawierającego treść dokumentu notarialnego!" & vbCrLf & vbCrLf &
                                        "Aby kontynuować, wróc do poprzedniego kroku i wybierz właściwy plik ...",
                                        "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        ' Setting DialogResult on a form shown with ShowDialog closes it and
                        ' returns OK to the caller.
                        DialogResult = DialogResult.OK
                    End If
            End Select
        Catch exc As Exception
            aafBlad(exc, 0, Me.Name, "aafDalej")
        End Try
    End Sub
    ''' <summary>
    ''' Moves one step back. From the document step nothing happens, since Back is hidden there.
    ''' </summary>
    Private Sub aafWstecz(sender As Object, e As EventArgs) Handles cbtWstecz.Click
        Try
            cbtFocus.Focus()
            cbtFocus.Select()
            Me.SuspendLayout()
            Select Case aapWidok
                Case enuWidok.Zalaczniki
                    ' Restores the first-step layout. The chosen document and attachments are
                    ' kept, so Next can be pressed again without re-picking.
                    aapWidok = enuWidok.DokumentNot
                    cbtWstecz.Visible = False
                    cbtDokumentNotWybierz.Visible = True
                    cbtDokumentNotWybierz.Location = New Point(526, 9)
                    cbtAnuluj.Location = New Point(418, 9)
                    pnlZalaczniki.Visible = False
                    pnlDokumentNot.Visible = True
                Case enuWidok.Podsumowanie
                    ' Leaves the summary and refills the ListView in attachment form, so rows show
                    ' plain paths again for Remove to match on.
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
    ''' <summary>
    ''' Fills lsvZalaczniki for the attachment step. It shows one row per entry in _aapZalaczniki
    ''' with an icon, and a size column for files that currently exist.
    ''' </summary>
    Private Sub aafFillZalaczniki()
        Try
            ' ListView.Clear removes columns as well as items, so the columns are added again on
            ' every refill.
            lsvZalaczniki.Clear()
            lsvZalaczniki.SmallImageList = imgIkony
            ' The Plik column gets the list width minus 122. With a width of 622 that gives 500
            ' plus 100 for the size column, leaving 22 pixels spare.
            lsvZalaczniki.Columns.Add("Plik", lsvZalaczniki.Width - 122, HorizontalAlignment.Left)
            lsvZalaczniki.Columns.Add("Rozmiar", 100, HorizontalAlignment.Left)
            lsvZalaczniki.BackColor = SystemColors.Info
            lsvZalaczniki.HotTracking = False
            lsvZalaczniki.HoverSelection = False
            lsvZalaczniki.MultiSelect = True
            Dim i As Integer = 0
            For i = 0 To _aapZalaczniki.Count - 1
                Dim objLvi As ListViewItem
                objLvi = lsvZalaczniki.Items.Add(_aapZalaczniki(i).ToString)
                ' The row text is the full stored path. cbtUsun_Click relies on this text to find
                ' the entry to remove.
                objLvi.ImageIndex = aafGetImageIndex(_aapZalaczniki(i).ToString)
                ' A path whose file has since disappeared still gets a row, but without a size
                ' sub-item.
                If File.Exists(_aapZalaczniki(i)) Then
                    Dim objFile As FileInfo = New FileInfo(_aapZalaczniki(i).ToString)
                    objLvi.SubItems.Add(aafGetPlikRozmiar(objFile.Length))
                End If
            Next
        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "aafFillZalaczniki")
        End Try
    End Sub
    ''' <summary>
    ''' Fills the summary. The document is the first row, followed by the attachments. Each row's
    ''' Tag holds the bare path that lsvZalaczniki_MouseClick opens.
    ''' </summary>
    Private Sub aafFillPodsumowanie()
        lsvZalaczniki.Clear()
        lsvZalaczniki.SmallImageList = imgIkony
        ' Width minus 202 plus 100 plus 80 again leaves 22 pixels spare, as in aafFillZalaczniki.
        lsvZalaczniki.Columns.Add("Plik", lsvZalaczniki.Width - 202, HorizontalAlignment.Left)
        lsvZalaczniki.Columns.Add("Rozmiar", 100, HorizontalAlignment.Left)
        lsvZalaczniki.Columns.Add("", 80, HorizontalAlignment.Left)
        lsvZalaczniki.BackColor = SystemColors.Info
        lsvZalaczniki.MultiSelect = False
        lsvZalaczniki.HotTracking = True
        Dim objLvi_DokumentNot As ListViewItem
        ' The visible text gets a label suffix, while Tag keeps the plain path so the file can
        ' still be opened.
        objLvi_DokumentNot = lsvZalaczniki.Items.Add(_aapDokumentNot & "    (dokument notarialny)")
        objLvi_DokumentNot.ForeColor = Color.Brown
        objLvi_DokumentNot.Tag = _aapDokumentNot
        objLvi_DokumentNot.ImageIndex = aafGetImageIndex(_aapDokumentNot)
        ' Size and the open link appear only if the file still exists. The document's link uses
        ' the default colour because it is added as a plain string.
        If File.Exists(_aapDokumentNot) Then
            Dim objFile As FileInfo = New FileInfo(_aapDokumentNot)
            objLvi_DokumentNot.SubItems.Add(aafGetPlikRozmiar(objFile.Length))
            objLvi_DokumentNot.SubItems.Add("pokaż")
        End If
        Dim i As Integer = 0
        ' Attachment rows follow in list order. Each one gets a blue open link when the file
        ' exists.
        For i = 0 To _aapZalaczniki.Count - 1
            Dim objLvi As ListViewItem
            objLvi = lsvZalaczniki.Items.Add(_aapZalaczniki(i).ToString)
            objLvi.Tag = _aapZalaczniki(i).ToString
            objLvi.ImageIndex = aafGetImageIndex(_aapZalaczniki(i).ToString)
            If File.Exists(_aapZalaczniki(i)) Then
                Dim objFile As FileInfo = New FileInfo(_aapZalaczniki(i).ToString)
                objLvi.SubItems.Add(aafGetPlikRozmiar(objFile.Length))
                Dim objSubItem As New ListViewItem.ListViewSubItem
                objSubItem.Text = "pokaż"
                objSubItem.ForeColor = Color.Blue
                objLvi.SubItems.Add(objSubItem)

            End If
        Next
    End Sub
    ''' <summary>
    ''' Picks an icon index in imgIkony from the file extension. The extension is the text after the
    ''' last dot of the file name, lowercased.
    ''' </summary>
    Private Function aafGetImageIndex(strSciezka As String) As Integer
        aafGetImageIndex = 0
        Dim strPlik As String = Path.GetFileName(strSciezka)
        ' Only the file name is examined, so a dot in a folder name does not count. A path like
        ' C:\dir.x\plik has no dot in plik and gets the unknown icon.
        If strPlik.IndexOf(".") >= 0 Then
            'Zawiera kropkę
            Dim strExt As String = strPlik.Substring(strPlik.LastIndexOf(".") + 1).ToLower
            ' Example: raport.tar.GZ gives gz and the archive icon. If a key is missing from
            ' imgIkony, IndexOfKey returns -1 and the row shows no icon.
            Select Case strExt
                Case "bat"    'batch
                    aafGetImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Bat.png")
                Case "bmp"    'bitmap
                    aafGetImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Bmp.png")
                Case "crt", "pem", "pfx", "cert"
                    aafGetImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Crt.png")
                Case "dll"
                    aafGetImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Dll.png")
                Case "doc", "docx", "rtf"    'dokument worda
                    aafGetImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Doc.png")
                Case "exe", "com"    'plik wykonywalny
                    aafGetImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_exe.png")
                Case "htm", "html"    'plik html
                    aafGetImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Htm.png")
                Case "pdf"    'plik adobe
                    aafGetImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Pdf.png")
                Case "jpg", "jpeg", "png", "gif"    'grafika
                    aafGetImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Pic.png")
                Case "reg"    'rejestry
                    aafGetImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Reg.png")
                Case "txt"    'plik tekstowy
                    aafGetImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Txt.png")
                Case "xls", "xlsx", "csv"    'arkusz kalkulacyjny
                    aafGetImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Xls.png")
                Case "xml"    'xml
                    aafGetImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Xml.png")
                Case "zip", "rar", "7z", "gz", "tar", "arj", "ace"    'archiwum
                    aafGetImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Zip.png")
                Case Else
                    ' Any extension not listed, including an empty one from a name ending in a
                    ' dot, gets the unknown icon.
                    aafGetImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Nieznany.png")
            End Select
        Else
            'Nie zawiera kropki
            aafGetImageIndex = imgIkony.Images.IndexOfKey("Zalaczniki_16_Nieznany.png")
        End If
    End Function
    ''' <summary>
    ''' Stops the timer so a later Tick cannot click Cancel again. Setting DialogResult to Cancel
    ''' closes the modal form.
    ''' </summary>
    Private Sub cbtAnuluj_Click(sender As Object, e As EventArgs) Handles cbtAnuluj.Click
        Try
            aapTimerTimeout.Stop()
            DialogResult = DialogResult.Cancel
        Catch exc As Exception
            aafBlad(exc, 0, Me.Name, "cbtAnuluj_Click")
        End Try
    End Sub
    ''' <summary>
    ''' Adds files from a multi-select dialog to _aapZalaczniki. The whole list is redrawn once
    ''' after the loop.
    ''' </summary>
    Private Sub cbtDodaj_Click(sender As Object, e As EventArgs) Handles cbtZalacznikiDodaj.Click
        Try
            cbtFocus.Focus()
            cbtFocus.Select()
            Dim objOpenFileDialog As OpenFileDialog
            objOpenFileDialog = New OpenFileDialog()
            objOpenFileDialog.InitialDirectory = "::{20D04FE0-3AEA-1069-A2D8-08002B30309D}"
            objOpenFileDialog.Multiselect = True
            objOpenFileDialog.Title = "Wybierz załączniki"
            If objOpenFileDialog.ShowDialog() = DialogResult.OK Then
                Dim arrPliki() As String
                arrPliki = objOpenFileDialog.FileNames
                Dim i As Integer
                For i = 0 To arrPliki.Count - 1
                    ' The document match ignores case and surrounding spaces. The duplicate check
                    ' below uses ArrayList.Contains, an exact and case-sensitive string match, and
                    ' skips a duplicate without a message.
                    If arrPliki(i).Trim.ToUpper = _aapDokumentNot.Trim.ToUpper Then
                        MessageBox.Show("Plik " & Path.GetFileName(arrPliki(i)) & " został już wskazany jako Dokument Notarialny. " &
                                        "Dodanie tego samego pliku jako załącznika nie jest możliwe.",
                            "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ElseIf _aapZalaczniki.Contains(arrPliki(i)) Then
                        'Wskazany plik został już wcześniej dodany jako załącznik
                    Else
                        ' FileInfo.Length throws if the file is gone. The catch then ends the
                        ' loop, so later files in the same selection are not added and the list is
                        ' not redrawn.
                        Dim objFile As New FileInfo(arrPliki(i))
                        ' Files shorter than 100 bytes are refused with a message; larger ones are
                        ' added.
                        If objFile.Length < 100 Then
                            MessageBox.Show("Wybrany plik jest mniejszy niż 1KB! Nazwa pliku: " & Path.GetFileName(arrPliki(i)),
                                            "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Else
                            _aapZalaczniki.Add(arrPliki(i))
                        End If
                    End If
                Next
                ' Redraws the list after all picks, so accepted files appear even if some were
                ' refused.
                aafFillZalaczniki()
            End If
            objOpenFileDialog = Nothing
        Catch exc As Exception
            aafBlad(exc, 0, Me.Name, "cbtDodaj_Click")
        End Try
    End Sub
    ''' <summary>
    ''' Removes every selected row's path from _aapZalaczniki after a Yes answer, then redraws.
    ''' </summary>
    Private Sub cbtUsun_Click(sender As Object, e As EventArgs) Handles cbtZalacznikiUsun.Click
        Try
            cbtFocus.Focus()
            cbtFocus.Select()
            If lsvZalaczniki.SelectedItems.Count > 0 Then
                If MessageBox.Show("Czy chcesz usunąć zaznaczony plik z listy?", "appRennenexSign", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    Dim i As Integer
                    For i = 0 To lsvZalaczniki.SelectedItems.Count - 1
                        ' Removes by the row text, which aafFillZalaczniki sets to the stored
                        ' path. ArrayList.Remove drops the first equal entry and does nothing if
                        ' none matches.
                        _aapZalaczniki.Remove(lsvZalaczniki.SelectedItems(i).Text)
                    Next
                    aafFillZalaczniki()
                End If
            Else
                ' Shown when nothing is selected; the list stays unchanged.
                MessageBox.Show("Wybierz załącznik który chcesz usunąć!", "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch exc As Exception
            aafBlad(exc, 0, Me.Name, "cbtUsun_Click")
        End Try
    End Sub
    ''' <summary>
    ''' Lets the user pick the notarial PDF. The file is accepted only with a .pdf ending and a size
    ''' above aapAplikacja.aapDokNotarialnyRozmiarMin, which unlocks Next.
    ''' </summary>
    Private Sub aafDokumentNotWybierz(sender As Object, e As EventArgs) Handles cbtDokumentNotWybierz.Click
        Try
            cbtFocus.Focus()
            cbtFocus.Select()
            Dim objOpenFileDialog As OpenFileDialog
            objOpenFileDialog = New OpenFileDialog()
            objOpenFileDialog.Title = "Wybierz plik zawierający dokument notarialny"
            objOpenFileDialog.Filter = "Pliki programu Adobe Reader(*.pdf)|*.pdf"
            objOpenFileDialog.InitialDirectory = "::{20D04FE0-3AEA-1069-A2D8-08002B30309D}"
            If objOpenFileDialog.ShowDialog() = DialogResult.OK Then
                ' The dialog filter can be bypassed by typing a name, so the extension is checked
                ' again here, ignoring case.
                If objOpenFileDialog.FileName.ToLower.EndsWith(".pdf") Then
                    Dim objFile As New FileInfo(objOpenFileDialog.FileName)
                    ' A file whose size is at or below the minimum is refused, and the previously
                    ' accepted document, if any, stays in place.
                    If objFile.Length <= aapAplikacja.aapDokNotarialnyRozmiarMin Then
                        MessageBox.Show("Wybrany plik jest mniejszy niż 1KB!" & vbCrLf & vbCrLf &
                                        "Wybierz plik pdf zawierający treść dokumentu notarialnego i spróbuj jeszcze raz ...",
                                            "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else

                        lblDokumentNotPlikNazwa.ForeColor = Color.CornflowerBlue
                        lblDokumentNotPlikNazwa.Font = New Font("Arial", 10, FontStyle.Bold)
                        lblDokumentNotPlikNazwa.Text = objOpenFileDialog.FileName
                        Me.Refresh()
                        Me.SuspendLayout()
                        lblPlikDataModyfikacji.Visible = True
                        lblPlikDataModyfikacjiValue.Visible = True
                        ' The dates are shown as year-month-day, two spaces, then 24-hour time,
                        ' for example 2020-01-31  14:05.
                        lblPlikDataModyfikacjiValue.Text = Format(objFile.LastWriteTime, "yyyy-MM-dd  HH:mm").Trim
                        lblPlikDataUtworzenia.Visible = True
                        lblPlikDataUtworzeniaValue.Visible = True
                        lblPlikDataUtworzeniaValue.Text = Format(objFile.CreationTime, "yyyy-MM-dd  HH:mm").Trim
                        lblPlikRozmiar.Visible = True
                        lblPlikRozmiarValue.Visible = True
                        lblPlikRozmiarValue.Text = aafGetPlikRozmiar(objFile.Length)
                        objFile = Nothing
                        ' The path is stored only after all checks pass, so _aapDokumentNot is
                        ' either empty or an accepted PDF.
                        _aapDokumentNot = objOpenFileDialog.FileName
                        cbtDalej.Enabled = True
                        cbtDalej.BackColor = Color.PaleGreen
                        ' After the first pick the button reads as a change action and is resized
                        ' and moved beside Cancel.
                        cbtDokumentNotWybierz.Text = "Zmień plik"
                        cbtDokumentNotWybierz.Location = New Point(526, 9)
                        cbtDokumentNotWybierz.Width = 137
                        cbtAnuluj.Location = New Point(418, 9)
                        Me.ResumeLayout()
                    End If
                Else
                    MessageBox.Show("Wybrany plik nie posiada rozszerzenia pdf!" & vbCrLf & vbCrLf &
                                    "Wybierz plik pdf zawierający treść dokumentu notarialnego i spróbuj jeszcze raz ...",
                                    "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If
        Catch exc As Exception
            aafBlad(exc, 0, Me.Name, "aafDokumentNotWybierz")
        End Try
    End Sub
    ''' <summary>
    ''' In the summary only, clicking a row opens the file in its Tag. The click may land anywhere
    ''' on the row, not only on the open link.
    ''' </summary>
    Private Sub lsvZalaczniki_MouseClick(sender As Object, e As MouseEventArgs) Handles lsvZalaczniki.MouseClick
        Try
            If aapWidok = enuWidok.Podsumowanie Then
                ' Lets the ListView finish updating its selection before SelectedItems is read.
                ' MultiSelect is off in the summary, so item 0 is the clicked row.
                System.Windows.Forms.Application.DoEvents()
                If lsvZalaczniki.SelectedItems.Count > 0 Then
                    Dim objProces As Process = New Process()
                    ' Tag is set for every summary row by aafFillPodsumowanie, so the CStr
                    ' conversion gets a path.
                    Dim objProcesInfo As ProcessStartInfo = New ProcessStartInfo(CStr(lsvZalaczniki.SelectedItems(0).Tag))
                    objProcesInfo.WindowStyle = ProcessWindowStyle.Maximized
                    ' Shell execution opens the file with whatever program the system associates
                    ' with its extension, in a maximized window.
                    objProcesInfo.UseShellExecute = True
                    objProcesInfo.RedirectStandardError = False
                    objProces.StartInfo = objProcesInfo
                    objProces.Start()
                    ' Dispose frees only this Process object; the program that was started keeps
                    ' running.
                    objProces.Dispose()
                End If
            End If
        Catch exc As Exception
            aafBlad(exc, 0, Me.Name, "aafDokumentNotWybierz")
        End Try
    End Sub
    ''' <summary>
    ''' Fires once, 3 minutes after the form was shown, unless Next or Cancel stopped the timer
    ''' first.
    ''' </summary>
    Private Sub aapTimerTimeout_Tick(sender As Object, e As EventArgs) Handles aapTimerTimeout.Tick
        Try
            aapTimerTimeout.Stop()
            ' Goes through the Cancel button's handler, so a timeout closes the form exactly as a
            ' user cancel would.
            cbtAnuluj.PerformClick()
        Catch exc As Exception
            aafBlad(exc, 0, Me.Name, "aapTimerTimeout_Tick")
        End Try
    End Sub
End Class
