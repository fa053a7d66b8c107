<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmZalaczniki
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmZalaczniki))
        Me.cbtAnuluj = New System.Windows.Forms.Button()
        Me.cbtDalej = New System.Windows.Forms.Button()
        Me.imgIkony = New System.Windows.Forms.ImageList(Me.components)
        Me.pnlBanerTop = New System.Windows.Forms.Panel()
        Me.cbtDokumentNotWybierz = New System.Windows.Forms.Button()
        Me.picBanerTop = New System.Windows.Forms.PictureBox()
        Me.cbtWstecz = New System.Windows.Forms.Button()
        Me.pnlZalaczniki = New System.Windows.Forms.Panel()
        Me.cbtZalacznikiDodaj = New System.Windows.Forms.Button()
        Me.cbtZalacznikiUsun = New System.Windows.Forms.Button()
        Me.lsvZalaczniki = New System.Windows.Forms.ListView()
        Me.lblZalacznikiWybor = New System.Windows.Forms.Label()
        Me.lblZalacznikiInfo = New System.Windows.Forms.Label()
        Me.pnlDokumentNot = New System.Windows.Forms.Panel()
        Me.lblPlikRozmiarValue = New System.Windows.Forms.Label()
        Me.lblPlikDataModyfikacjiValue = New System.Windows.Forms.Label()
        Me.lblPlikDataUtworzeniaValue = New System.Windows.Forms.Label()
        Me.lblPlikDataModyfikacji = New System.Windows.Forms.Label()
        Me.lblPlikDataUtworzenia = New System.Windows.Forms.Label()
        Me.lblPlikRozmiar = New System.Windows.Forms.Label()
        Me.cbtFocus = New System.Windows.Forms.Button()
        Me.lblDokumentNotPlikNazwa = New System.Windows.Forms.Label()
        Me.pnlDokumentNotInfo = New System.Windows.Forms.Panel()
        Me.lblDokumentNotPouczenie = New System.Windows.Forms.Label()
        Me.lblDokumentNotWybierz = New System.Windows.Forms.Label()
        Me.lblDokumentNotPlik = New System.Windows.Forms.Label()
        Me.pnlBanerTop.SuspendLayout()
        CType(Me.picBanerTop, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlZalaczniki.SuspendLayout()
        Me.pnlDokumentNot.SuspendLayout()
        Me.pnlDokumentNotInfo.SuspendLayout()
        Me.SuspendLayout()
        '
        'cbtAnuluj
        '
        Me.cbtAnuluj.BackColor = System.Drawing.Color.AntiqueWhite
        Me.cbtAnuluj.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cbtAnuluj.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbtAnuluj.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.cbtAnuluj.Location = New System.Drawing.Point(418, 9)
        Me.cbtAnuluj.Margin = New System.Windows.Forms.Padding(0)
        Me.cbtAnuluj.Name = "cbtAnuluj"
        Me.cbtAnuluj.Size = New System.Drawing.Size(100, 45)
        Me.cbtAnuluj.TabIndex = 17
        Me.cbtAnuluj.TabStop = False
        Me.cbtAnuluj.Text = "Anuluj"
        Me.cbtAnuluj.UseVisualStyleBackColor = False
        '
        'cbtDalej
        '
        Me.cbtDalej.BackColor = System.Drawing.Color.PaleGreen
        Me.cbtDalej.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cbtDalej.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbtDalej.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.cbtDalej.Location = New System.Drawing.Point(671, 9)
        Me.cbtDalej.Margin = New System.Windows.Forms.Padding(0)
        Me.cbtDalej.Name = "cbtDalej"
        Me.cbtDalej.Size = New System.Drawing.Size(100, 45)
        Me.cbtDalej.TabIndex = 19
        Me.cbtDalej.TabStop = False
        Me.cbtDalej.Text = "Dalej"
        Me.cbtDalej.UseVisualStyleBackColor = False
        '
        'imgIkony
        '
        Me.imgIkony.ImageStream = CType(resources.GetObject("imgIkony.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgIkony.TransparentColor = System.Drawing.Color.Transparent
        Me.imgIkony.Images.SetKeyName(0, "Zalaczniki_16_Bat.png")
        Me.imgIkony.Images.SetKeyName(1, "Zalaczniki_16_Bmp.png")
        Me.imgIkony.Images.SetKeyName(2, "Zalaczniki_16_Crt.png")
        Me.imgIkony.Images.SetKeyName(3, "Zalaczniki_16_Dll.png")
        Me.imgIkony.Images.SetKeyName(4, "Zalaczniki_16_Doc.png")
        Me.imgIkony.Images.SetKeyName(5, "Zalaczniki_16_exe.png")
        Me.imgIkony.Images.SetKeyName(6, "Zalaczniki_16_Htm.png")
        Me.imgIkony.Images.SetKeyName(7, "Zalaczniki_16_Nieznany.png")
        Me.imgIkony.Images.SetKeyName(8, "Zalaczniki_16_Pdf.png")
        Me.imgIkony.Images.SetKeyName(9, "Zalaczniki_16_Pic.png")
        Me.imgIkony.Images.SetKeyName(10, "Zalaczniki_16_Reg.png")
        Me.imgIkony.Images.SetKeyName(11, "Zalaczniki_16_Save.png")
        Me.imgIkony.Images.SetKeyName(12, "Zalaczniki_16_Txt.png")
        Me.imgIkony.Images.SetKeyName(13, "Zalaczniki_16_Xls.png")
        Me.imgIkony.Images.SetKeyName(14, "Zalaczniki_16_Xml.png")
        Me.imgIkony.Images.SetKeyName(15, "Zalaczniki_16_Zip.png")
        '
        'pnlBanerTop
        '
        Me.pnlBanerTop.Controls.Add(Me.cbtDokumentNotWybierz)
        Me.pnlBanerTop.Controls.Add(Me.cbtWstecz)
        Me.pnlBanerTop.Controls.Add(Me.cbtDalej)
        Me.pnlBanerTop.Controls.Add(Me.cbtAnuluj)
        Me.pnlBanerTop.Controls.Add(Me.picBanerTop)
        Me.pnlBanerTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlBanerTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlBanerTop.Name = "pnlBanerTop"
        Me.pnlBanerTop.Size = New System.Drawing.Size(780, 100)
        Me.pnlBanerTop.TabIndex = 23
        '
        'cbtDokumentNotWybierz
        '
        Me.cbtDokumentNotWybierz.BackColor = System.Drawing.Color.AliceBlue
        Me.cbtDokumentNotWybierz.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cbtDokumentNotWybierz.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbtDokumentNotWybierz.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.cbtDokumentNotWybierz.ForeColor = System.Drawing.Color.Black
        Me.cbtDokumentNotWybierz.Location = New System.Drawing.Point(526, 9)
        Me.cbtDokumentNotWybierz.Margin = New System.Windows.Forms.Padding(0)
        Me.cbtDokumentNotWybierz.Name = "cbtDokumentNotWybierz"
        Me.cbtDokumentNotWybierz.Size = New System.Drawing.Size(245, 45)
        Me.cbtDokumentNotWybierz.TabIndex = 20
        Me.cbtDokumentNotWybierz.TabStop = False
        Me.cbtDokumentNotWybierz.Text = "Wybierz wypis, wyciąg, ..."
        Me.cbtDokumentNotWybierz.UseVisualStyleBackColor = False
        '
        'picBanerTop
        '
        Me.picBanerTop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picBanerTop.Image = CType(resources.GetObject("picBanerTop.Image"), System.Drawing.Image)
        Me.picBanerTop.Location = New System.Drawing.Point(0, 0)
        Me.picBanerTop.Margin = New System.Windows.Forms.Padding(0)
        Me.picBanerTop.Name = "picBanerTop"
        Me.picBanerTop.Size = New System.Drawing.Size(780, 100)
        Me.picBanerTop.TabIndex = 0
        Me.picBanerTop.TabStop = False
        '
        'cbtWstecz
        '
        Me.cbtWstecz.BackColor = System.Drawing.Color.AntiqueWhite
        Me.cbtWstecz.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cbtWstecz.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbtWstecz.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.cbtWstecz.Location = New System.Drawing.Point(558, 9)
        Me.cbtWstecz.Margin = New System.Windows.Forms.Padding(0)
        Me.cbtWstecz.Name = "cbtWstecz"
        Me.cbtWstecz.Size = New System.Drawing.Size(100, 45)
        Me.cbtWstecz.TabIndex = 21
        Me.cbtWstecz.TabStop = False
        Me.cbtWstecz.Text = "Wstecz"
        Me.cbtWstecz.UseVisualStyleBackColor = False
        Me.cbtWstecz.Visible = False
        '
        'pnlZalaczniki
        '
        Me.pnlZalaczniki.Controls.Add(Me.cbtZalacznikiDodaj)
        Me.pnlZalaczniki.Controls.Add(Me.cbtZalacznikiUsun)
        Me.pnlZalaczniki.Controls.Add(Me.lsvZalaczniki)
        Me.pnlZalaczniki.Controls.Add(Me.lblZalacznikiWybor)
        Me.pnlZalaczniki.Controls.Add(Me.lblZalacznikiInfo)
        Me.pnlZalaczniki.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlZalaczniki.Location = New System.Drawing.Point(0, 100)
        Me.pnlZalaczniki.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlZalaczniki.Name = "pnlZalaczniki"
        Me.pnlZalaczniki.Size = New System.Drawing.Size(780, 425)
        Me.pnlZalaczniki.TabIndex = 26
        '
        'cbtZalacznikiDodaj
        '
        Me.cbtZalacznikiDodaj.BackColor = System.Drawing.Color.AliceBlue
        Me.cbtZalacznikiDodaj.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cbtZalacznikiDodaj.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbtZalacznikiDodaj.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.cbtZalacznikiDodaj.ForeColor = System.Drawing.Color.RoyalBlue
        Me.cbtZalacznikiDodaj.Location = New System.Drawing.Point(558, 2)
        Me.cbtZalacznikiDodaj.Margin = New System.Windows.Forms.Padding(0)
        Me.cbtZalacznikiDodaj.Name = "cbtZalacznikiDodaj"
        Me.cbtZalacznikiDodaj.Size = New System.Drawing.Size(100, 28)
        Me.cbtZalacznikiDodaj.TabIndex = 31
        Me.cbtZalacznikiDodaj.TabStop = False
        Me.cbtZalacznikiDodaj.Text = "Dodaj"
        Me.cbtZalacznikiDodaj.UseVisualStyleBackColor = False
        '
        'cbtZalacznikiUsun
        '
        Me.cbtZalacznikiUsun.BackColor = System.Drawing.Color.AliceBlue
        Me.cbtZalacznikiUsun.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cbtZalacznikiUsun.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbtZalacznikiUsun.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.cbtZalacznikiUsun.ForeColor = System.Drawing.Color.Maroon
        Me.cbtZalacznikiUsun.Location = New System.Drawing.Point(671, 2)
        Me.cbtZalacznikiUsun.Margin = New System.Windows.Forms.Padding(0)
        Me.cbtZalacznikiUsun.Name = "cbtZalacznikiUsun"
        Me.cbtZalacznikiUsun.Size = New System.Drawing.Size(100, 28)
        Me.cbtZalacznikiUsun.TabIndex = 32
        Me.cbtZalacznikiUsun.TabStop = False
        Me.cbtZalacznikiUsun.Text = "Usuń"
        Me.cbtZalacznikiUsun.UseVisualStyleBackColor = False
        '
        'lsvZalaczniki
        '
        Me.lsvZalaczniki.BackColor = System.Drawing.SystemColors.Info
        Me.lsvZalaczniki.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lsvZalaczniki.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lsvZalaczniki.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lsvZalaczniki.FullRowSelect = True
        Me.lsvZalaczniki.GridLines = True
        Me.lsvZalaczniki.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lsvZalaczniki.HideSelection = False
        Me.lsvZalaczniki.Location = New System.Drawing.Point(0, 32)
        Me.lsvZalaczniki.Name = "lsvZalaczniki"
        Me.lsvZalaczniki.Size = New System.Drawing.Size(780, 336)
        Me.lsvZalaczniki.TabIndex = 29
        Me.lsvZalaczniki.TabStop = False
        Me.lsvZalaczniki.UseCompatibleStateImageBehavior = False
        Me.lsvZalaczniki.View = System.Windows.Forms.View.Details
        '
        'lblZalacznikiWybor
        '
        Me.lblZalacznikiWybor.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblZalacznikiWybor.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblZalacznikiWybor.Location = New System.Drawing.Point(0, 0)
        Me.lblZalacznikiWybor.Name = "lblZalacznikiWybor"
        Me.lblZalacznikiWybor.Size = New System.Drawing.Size(780, 32)
        Me.lblZalacznikiWybor.TabIndex = 30
        Me.lblZalacznikiWybor.Text = "Opcjonalne załączniki przekazywane wraz z dokumentem notarialnym:"
        Me.lblZalacznikiWybor.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblZalacznikiInfo
        '
        Me.lblZalacznikiInfo.BackColor = System.Drawing.SystemColors.Control
        Me.lblZalacznikiInfo.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblZalacznikiInfo.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblZalacznikiInfo.ForeColor = System.Drawing.Color.DodgerBlue
        Me.lblZalacznikiInfo.Location = New System.Drawing.Point(0, 368)
        Me.lblZalacznikiInfo.Name = "lblZalacznikiInfo"
        Me.lblZalacznikiInfo.Size = New System.Drawing.Size(780, 57)
        Me.lblZalacznikiInfo.TabIndex = 28
        Me.lblZalacznikiInfo.Text = "Użyj klawisza Dodaj / Usuń, aby załączyć lub usunąć wybrane pliki. "
        Me.lblZalacznikiInfo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlDokumentNot
        '
        Me.pnlDokumentNot.Controls.Add(Me.lblPlikRozmiarValue)
        Me.pnlDokumentNot.Controls.Add(Me.lblPlikDataModyfikacjiValue)
        Me.pnlDokumentNot.Controls.Add(Me.lblPlikDataUtworzeniaValue)
        Me.pnlDokumentNot.Controls.Add(Me.lblPlikDataModyfikacji)
        Me.pnlDokumentNot.Controls.Add(Me.lblPlikDataUtworzenia)
        Me.pnlDokumentNot.Controls.Add(Me.lblPlikRozmiar)
        Me.pnlDokumentNot.Controls.Add(Me.cbtFocus)
        Me.pnlDokumentNot.Controls.Add(Me.lblDokumentNotPlikNazwa)
        Me.pnlDokumentNot.Controls.Add(Me.pnlDokumentNotInfo)
        Me.pnlDokumentNot.Controls.Add(Me.lblDokumentNotPlik)
        Me.pnlDokumentNot.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlDokumentNot.Location = New System.Drawing.Point(0, 100)
        Me.pnlDokumentNot.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlDokumentNot.Name = "pnlDokumentNot"
        Me.pnlDokumentNot.Size = New System.Drawing.Size(780, 425)
        Me.pnlDokumentNot.TabIndex = 35
        '
        'lblPlikRozmiarValue
        '
        Me.lblPlikRozmiarValue.AutoSize = True
        Me.lblPlikRozmiarValue.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblPlikRozmiarValue.ForeColor = System.Drawing.Color.Gray
        Me.lblPlikRozmiarValue.Location = New System.Drawing.Point(199, 268)
        Me.lblPlikRozmiarValue.Margin = New System.Windows.Forms.Padding(3)
        Me.lblPlikRozmiarValue.Name = "lblPlikRozmiarValue"
        Me.lblPlikRozmiarValue.Size = New System.Drawing.Size(28, 15)
        Me.lblPlikRozmiarValue.TabIndex = 30
        Me.lblPlikRozmiarValue.Text = "???"
        Me.lblPlikRozmiarValue.Visible = False
        '
        'lblPlikDataModyfikacjiValue
        '
        Me.lblPlikDataModyfikacjiValue.AutoSize = True
        Me.lblPlikDataModyfikacjiValue.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblPlikDataModyfikacjiValue.ForeColor = System.Drawing.Color.Gray
        Me.lblPlikDataModyfikacjiValue.Location = New System.Drawing.Point(199, 247)
        Me.lblPlikDataModyfikacjiValue.Margin = New System.Windows.Forms.Padding(3)
        Me.lblPlikDataModyfikacjiValue.Name = "lblPlikDataModyfikacjiValue"
        Me.lblPlikDataModyfikacjiValue.Size = New System.Drawing.Size(28, 15)
        Me.lblPlikDataModyfikacjiValue.TabIndex = 29
        Me.lblPlikDataModyfikacjiValue.Text = "???"
        Me.lblPlikDataModyfikacjiValue.Visible = False
        '
        'lblPlikDataUtworzeniaValue
        '
        Me.lblPlikDataUtworzeniaValue.AutoSize = True
        Me.lblPlikDataUtworzeniaValue.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblPlikDataUtworzeniaValue.ForeColor = System.Drawing.Color.Gray
        Me.lblPlikDataUtworzeniaValue.Location = New System.Drawing.Point(199, 226)
        Me.lblPlikDataUtworzeniaValue.Margin = New System.Windows.Forms.Padding(3)
        Me.lblPlikDataUtworzeniaValue.Name = "lblPlikDataUtworzeniaValue"
        Me.lblPlikDataUtworzeniaValue.Size = New System.Drawing.Size(28, 15)
        Me.lblPlikDataUtworzeniaValue.TabIndex = 28
        Me.lblPlikDataUtworzeniaValue.Text = "???"
        Me.lblPlikDataUtworzeniaValue.Visible = False
        '
        'lblPlikDataModyfikacji
        '
        Me.lblPlikDataModyfikacji.AutoSize = True
        Me.lblPlikDataModyfikacji.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblPlikDataModyfikacji.ForeColor = System.Drawing.Color.Gray
        Me.lblPlikDataModyfikacji.Location = New System.Drawing.Point(50, 247)
        Me.lblPlikDataModyfikacji.Margin = New System.Windows.Forms.Padding(3)
        Me.lblPlikDataModyfikacji.Name = "lblPlikDataModyfikacji"
        Me.lblPlikDataModyfikacji.Size = New System.Drawing.Size(104, 15)
        Me.lblPlikDataModyfikacji.TabIndex = 27
        Me.lblPlikDataModyfikacji.Text = "Data modyfikacji:"
        Me.lblPlikDataModyfikacji.Visible = False
        '
        'lblPlikDataUtworzenia
        '
        Me.lblPlikDataUtworzenia.AutoSize = True
        Me.lblPlikDataUtworzenia.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblPlikDataUtworzenia.ForeColor = System.Drawing.Color.Gray
        Me.lblPlikDataUtworzenia.Location = New System.Drawing.Point(50, 226)
        Me.lblPlikDataUtworzenia.Margin = New System.Windows.Forms.Padding(3)
        Me.lblPlikDataUtworzenia.Name = "lblPlikDataUtworzenia"
        Me.lblPlikDataUtworzenia.Size = New System.Drawing.Size(102, 15)
        Me.lblPlikDataUtworzenia.TabIndex = 26
        Me.lblPlikDataUtworzenia.Text = "Data utworzenia:"
        Me.lblPlikDataUtworzenia.Visible = False
        '
        'lblPlikRozmiar
        '
        Me.lblPlikRozmiar.AutoSize = True
        Me.lblPlikRozmiar.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblPlikRozmiar.ForeColor = System.Drawing.Color.Gray
        Me.lblPlikRozmiar.Location = New System.Drawing.Point(50, 268)
        Me.lblPlikRozmiar.Margin = New System.Windows.Forms.Padding(3)
        Me.lblPlikRozmiar.Name = "lblPlikRozmiar"
        Me.lblPlikRozmiar.Size = New System.Drawing.Size(57, 15)
        Me.lblPlikRozmiar.TabIndex = 25
        Me.lblPlikRozmiar.Text = "Rozmiar:"
        Me.lblPlikRozmiar.Visible = False
        '
        'cbtFocus
        '
        Me.cbtFocus.Location = New System.Drawing.Point(671, 374)
        Me.cbtFocus.Name = "cbtFocus"
        Me.cbtFocus.Size = New System.Drawing.Size(75, 23)
        Me.cbtFocus.TabIndex = 24
        Me.cbtFocus.UseVisualStyleBackColor = True
        Me.cbtFocus.Visible = False
        '
        'lblDokumentNotPlikNazwa
        '
        Me.lblDokumentNotPlikNazwa.Font = New System.Drawing.Font("Arial", 11.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblDokumentNotPlikNazwa.ForeColor = System.Drawing.Color.Gray
        Me.lblDokumentNotPlikNazwa.Location = New System.Drawing.Point(50, 170)
        Me.lblDokumentNotPlikNazwa.Name = "lblDokumentNotPlikNazwa"
        Me.lblDokumentNotPlikNazwa.Size = New System.Drawing.Size(673, 53)
        Me.lblDokumentNotPlikNazwa.TabIndex = 23
        Me.lblDokumentNotPlikNazwa.Text = "Nie wybrano pliku zawierającego treść dokumentu notarialnego ..."
        '
        'pnlDokumentNotInfo
        '
        Me.pnlDokumentNotInfo.BackColor = System.Drawing.SystemColors.Info
        Me.pnlDokumentNotInfo.Controls.Add(Me.lblDokumentNotPouczenie)
        Me.pnlDokumentNotInfo.Controls.Add(Me.lblDokumentNotWybierz)
        Me.pnlDokumentNotInfo.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlDokumentNotInfo.Location = New System.Drawing.Point(0, 0)
        Me.pnlDokumentNotInfo.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlDokumentNotInfo.Name = "pnlDokumentNotInfo"
        Me.pnlDokumentNotInfo.Size = New System.Drawing.Size(780, 119)
        Me.pnlDokumentNotInfo.TabIndex = 22
        '
        'lblDokumentNotPouczenie
        '
        Me.lblDokumentNotPouczenie.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblDokumentNotPouczenie.ForeColor = System.Drawing.Color.DarkRed
        Me.lblDokumentNotPouczenie.Location = New System.Drawing.Point(12, 51)
        Me.lblDokumentNotPouczenie.Name = "lblDokumentNotPouczenie"
        Me.lblDokumentNotPouczenie.Size = New System.Drawing.Size(756, 56)
        Me.lblDokumentNotPouczenie.TabIndex = 1
        Me.lblDokumentNotPouczenie.Text = resources.GetString("lblDokumentNotPouczenie.Text")
        '
        'lblDokumentNotWybierz
        '
        Me.lblDokumentNotWybierz.AutoSize = True
        Me.lblDokumentNotWybierz.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblDokumentNotWybierz.ForeColor = System.Drawing.Color.CornflowerBlue
        Me.lblDokumentNotWybierz.Location = New System.Drawing.Point(137, 14)
        Me.lblDokumentNotWybierz.Name = "lblDokumentNotWybierz"
        Me.lblDokumentNotWybierz.Size = New System.Drawing.Size(506, 22)
        Me.lblDokumentNotWybierz.TabIndex = 0
        Me.lblDokumentNotWybierz.Text = "Wskaż plik zawierający treść dokumentu notarialnego"
        '
        'lblDokumentNotPlik
        '
        Me.lblDokumentNotPlik.AutoSize = True
        Me.lblDokumentNotPlik.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblDokumentNotPlik.Location = New System.Drawing.Point(31, 139)
        Me.lblDokumentNotPlik.Name = "lblDokumentNotPlik"
        Me.lblDokumentNotPlik.Size = New System.Drawing.Size(114, 19)
        Me.lblDokumentNotPlik.TabIndex = 21
        Me.lblDokumentNotPlik.Text = "Wybrany plik:"
        '
        'frmZalaczniki
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(780, 525)
        Me.Controls.Add(Me.pnlDokumentNot)
        Me.Controls.Add(Me.pnlZalaczniki)
        Me.Controls.Add(Me.pnlBanerTop)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmZalaczniki"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmZalaczniki"
        Me.pnlBanerTop.ResumeLayout(False)
        CType(Me.picBanerTop, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlZalaczniki.ResumeLayout(False)
        Me.pnlDokumentNot.ResumeLayout(False)
        Me.pnlDokumentNot.PerformLayout()
        Me.pnlDokumentNotInfo.ResumeLayout(False)
        Me.pnlDokumentNotInfo.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cbtAnuluj As System.Windows.Forms.Button
    Friend WithEvents imgIkony As System.Windows.Forms.ImageList
    Friend WithEvents cbtDalej As System.Windows.Forms.Button
    Friend WithEvents pnlBanerTop As System.Windows.Forms.Panel
    Friend WithEvents picBanerTop As System.Windows.Forms.PictureBox
    Friend WithEvents pnlZalaczniki As System.Windows.Forms.Panel
    Friend WithEvents cbtZalacznikiDodaj As System.Windows.Forms.Button
    Friend WithEvents cbtZalacznikiUsun As System.Windows.Forms.Button
    Friend WithEvents lsvZalaczniki As System.Windows.Forms.ListView
    Friend WithEvents lblZalacznikiWybor As System.Windows.Forms.Label
    Friend WithEvents lblZalacznikiInfo As System.Windows.Forms.Label
    Friend WithEvents pnlDokumentNot As System.Windows.Forms.Panel
    Friend WithEvents cbtDokumentNotWybierz As System.Windows.Forms.Button
    Friend WithEvents lblDokumentNotPouczenie As System.Windows.Forms.Label
    Friend WithEvents lblDokumentNotWybierz As System.Windows.Forms.Label
    Friend WithEvents lblDokumentNotPlikNazwa As System.Windows.Forms.Label
    Friend WithEvents pnlDokumentNotInfo As System.Windows.Forms.Panel
    Friend WithEvents lblDokumentNotPlik As System.Windows.Forms.Label
    Friend WithEvents lblPlikRozmiar As System.Windows.Forms.Label
    Friend WithEvents lblPlikRozmiarValue As System.Windows.Forms.Label
    Friend WithEvents lblPlikDataModyfikacjiValue As System.Windows.Forms.Label
    Friend WithEvents lblPlikDataUtworzeniaValue As System.Windows.Forms.Label
    Friend WithEvents lblPlikDataModyfikacji As System.Windows.Forms.Label
    Friend WithEvents lblPlikDataUtworzenia As System.Windows.Forms.Label
    Friend WithEvents cbtFocus As System.Windows.Forms.Button
    Friend WithEvents cbtWstecz As System.Windows.Forms.Button
End Class
