<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPodpis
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPodpis))
        Me.pnlTytul = New System.Windows.Forms.Panel()
        Me.lblNaglowek = New System.Windows.Forms.Label()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.lblWybor = New System.Windows.Forms.Label()
        Me.lsvCertyfikaty = New System.Windows.Forms.ListView()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.lblEPodpisInfo4 = New System.Windows.Forms.Label()
        Me.lblEPodpisInfo1 = New System.Windows.Forms.Label()
        Me.lblEPodpisInfo3 = New System.Windows.Forms.Label()
        Me.lblEPodpisInfo2 = New System.Windows.Forms.Label()
        Me.cbtPodpisz = New System.Windows.Forms.Button()
        Me.cbtAnuluj = New System.Windows.Forms.Button()
        Me.lblProces = New System.Windows.Forms.Label()
        Me.cbtCertyfikatSzczegoly = New System.Windows.Forms.Button()
        Me.chkWazne = New System.Windows.Forms.CheckBox()
        Me.lblWersja = New System.Windows.Forms.Label()
        Me.imgIkony = New System.Windows.Forms.ImageList(Me.components)
        Me.mnuCertyfikaty = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuShowCertyfikat = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnlPodpisOsobisty = New System.Windows.Forms.Panel()
        Me.lblPodpisOsobistyInfo1 = New System.Windows.Forms.Label()
        Me.pnlPodpisOsobistyPin = New System.Windows.Forms.Panel()
        Me.lnlPin = New System.Windows.Forms.Label()
        Me.txtPin = New System.Windows.Forms.TextBox()
        Me.lblInfo2 = New System.Windows.Forms.Label()
        Me.pnlPodpisOsobistyBrakSterownika = New System.Windows.Forms.Panel()
        Me.lnkOprogramowanie = New System.Windows.Forms.LinkLabel()
        Me.lblInfo3 = New System.Windows.Forms.Label()
        Me.pnlTytul.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.mnuCertyfikaty.SuspendLayout()
        Me.pnlPodpisOsobisty.SuspendLayout()
        Me.pnlPodpisOsobistyPin.SuspendLayout()
        Me.pnlPodpisOsobistyBrakSterownika.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlTytul
        '
        Me.pnlTytul.BackColor = System.Drawing.Color.AntiqueWhite
        Me.pnlTytul.Controls.Add(Me.lblNaglowek)
        Me.pnlTytul.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTytul.Location = New System.Drawing.Point(0, 0)
        Me.pnlTytul.Name = "pnlTytul"
        Me.pnlTytul.Size = New System.Drawing.Size(780, 97)
        Me.pnlTytul.TabIndex = 0
        '
        'lblNaglowek
        '
        Me.lblNaglowek.BackColor = System.Drawing.Color.Transparent
        Me.lblNaglowek.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblNaglowek.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblNaglowek.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblNaglowek.Location = New System.Drawing.Point(0, 0)
        Me.lblNaglowek.Name = "lblNaglowek"
        Me.lblNaglowek.Size = New System.Drawing.Size(780, 97)
        Me.lblNaglowek.TabIndex = 0
        Me.lblNaglowek.Text = "Label1"
        Me.lblNaglowek.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.lblWybor)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 97)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(780, 32)
        Me.Panel2.TabIndex = 1
        '
        'lblWybor
        '
        Me.lblWybor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblWybor.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblWybor.Location = New System.Drawing.Point(0, 0)
        Me.lblWybor.Name = "lblWybor"
        Me.lblWybor.Size = New System.Drawing.Size(780, 32)
        Me.lblWybor.TabIndex = 0
        Me.lblWybor.Text = "Wybór certyfikatu podpisu elektronicznego:"
        Me.lblWybor.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lsvCertyfikaty
        '
        Me.lsvCertyfikaty.BackColor = System.Drawing.Color.LightYellow
        Me.lsvCertyfikaty.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lsvCertyfikaty.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lsvCertyfikaty.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lsvCertyfikaty.FullRowSelect = True
        Me.lsvCertyfikaty.GridLines = True
        Me.lsvCertyfikaty.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lsvCertyfikaty.HideSelection = False
        Me.lsvCertyfikaty.Location = New System.Drawing.Point(0, 129)
        Me.lsvCertyfikaty.MultiSelect = False
        Me.lsvCertyfikaty.Name = "lsvCertyfikaty"
        Me.lsvCertyfikaty.Size = New System.Drawing.Size(780, 229)
        Me.lsvCertyfikaty.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lsvCertyfikaty.TabIndex = 2
        Me.lsvCertyfikaty.UseCompatibleStateImageBehavior = False
        Me.lsvCertyfikaty.View = System.Windows.Forms.View.Details
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.lblEPodpisInfo4)
        Me.Panel3.Controls.Add(Me.lblEPodpisInfo1)
        Me.Panel3.Controls.Add(Me.lblEPodpisInfo3)
        Me.Panel3.Controls.Add(Me.lblEPodpisInfo2)
        Me.Panel3.Controls.Add(Me.cbtPodpisz)
        Me.Panel3.Controls.Add(Me.cbtAnuluj)
        Me.Panel3.Controls.Add(Me.lblProces)
        Me.Panel3.Controls.Add(Me.cbtCertyfikatSzczegoly)
        Me.Panel3.Controls.Add(Me.chkWazne)
        Me.Panel3.Controls.Add(Me.lblWersja)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel3.Location = New System.Drawing.Point(0, 358)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(780, 167)
        Me.Panel3.TabIndex = 3
        '
        'lblEPodpisInfo4
        '
        Me.lblEPodpisInfo4.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblEPodpisInfo4.ForeColor = System.Drawing.Color.DodgerBlue
        Me.lblEPodpisInfo4.Location = New System.Drawing.Point(48, 84)
        Me.lblEPodpisInfo4.Name = "lblEPodpisInfo4"
        Me.lblEPodpisInfo4.Size = New System.Drawing.Size(697, 18)
        Me.lblEPodpisInfo4.TabIndex = 20
        Me.lblEPodpisInfo4.Text = "oraz identyfikacji elektronicznej."
        Me.lblEPodpisInfo4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblEPodpisInfo1
        '
        Me.lblEPodpisInfo1.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblEPodpisInfo1.ForeColor = System.Drawing.Color.DodgerBlue
        Me.lblEPodpisInfo1.Location = New System.Drawing.Point(48, 30)
        Me.lblEPodpisInfo1.Name = "lblEPodpisInfo1"
        Me.lblEPodpisInfo1.Size = New System.Drawing.Size(697, 18)
        Me.lblEPodpisInfo1.TabIndex = 17
        Me.lblEPodpisInfo1.Text = "Podpis elektroniczny złożony za pomocą tego oprogramowania i ważnego certyfikatu"
        Me.lblEPodpisInfo1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblEPodpisInfo3
        '
        Me.lblEPodpisInfo3.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblEPodpisInfo3.ForeColor = System.Drawing.Color.DodgerBlue
        Me.lblEPodpisInfo3.Location = New System.Drawing.Point(48, 66)
        Me.lblEPodpisInfo3.Name = "lblEPodpisInfo3"
        Me.lblEPodpisInfo3.Size = New System.Drawing.Size(697, 18)
        Me.lblEPodpisInfo3.TabIndex = 19
        Me.lblEPodpisInfo3.Text = "zgodnie z ustawą z dnia 5 września 2016 o usługach zaufania"
        Me.lblEPodpisInfo3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblEPodpisInfo2
        '
        Me.lblEPodpisInfo2.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblEPodpisInfo2.ForeColor = System.Drawing.Color.DodgerBlue
        Me.lblEPodpisInfo2.Location = New System.Drawing.Point(48, 48)
        Me.lblEPodpisInfo2.Name = "lblEPodpisInfo2"
        Me.lblEPodpisInfo2.Size = New System.Drawing.Size(697, 18)
        Me.lblEPodpisInfo2.TabIndex = 18
        Me.lblEPodpisInfo2.Text = "kwalifikowanego będzie wywoływał skutki prawne równoważne podpisowi własnoręcznemu" & _
    ""
        Me.lblEPodpisInfo2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cbtPodpisz
        '
        Me.cbtPodpisz.BackColor = System.Drawing.Color.PaleGreen
        Me.cbtPodpisz.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbtPodpisz.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.cbtPodpisz.Location = New System.Drawing.Point(615, 111)
        Me.cbtPodpisz.Name = "cbtPodpisz"
        Me.cbtPodpisz.Size = New System.Drawing.Size(153, 45)
        Me.cbtPodpisz.TabIndex = 15
        Me.cbtPodpisz.Text = "Podpisz"
        Me.cbtPodpisz.UseVisualStyleBackColor = False
        '
        'cbtAnuluj
        '
        Me.cbtAnuluj.BackColor = System.Drawing.Color.AntiqueWhite
        Me.cbtAnuluj.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbtAnuluj.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.cbtAnuluj.Location = New System.Drawing.Point(509, 111)
        Me.cbtAnuluj.Name = "cbtAnuluj"
        Me.cbtAnuluj.Size = New System.Drawing.Size(100, 45)
        Me.cbtAnuluj.TabIndex = 14
        Me.cbtAnuluj.Text = "Anuluj"
        Me.cbtAnuluj.UseVisualStyleBackColor = False
        '
        'lblProces
        '
        Me.lblProces.BackColor = System.Drawing.Color.Red
        Me.lblProces.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblProces.ForeColor = System.Drawing.Color.White
        Me.lblProces.Location = New System.Drawing.Point(8, 135)
        Me.lblProces.Name = "lblProces"
        Me.lblProces.Size = New System.Drawing.Size(453, 23)
        Me.lblProces.TabIndex = 10
        Me.lblProces.Text = "Trwa podpisywanie i szyfrowanie danych. Proszę czekać ..."
        Me.lblProces.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblProces.Visible = False
        '
        'cbtCertyfikatSzczegoly
        '
        Me.cbtCertyfikatSzczegoly.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cbtCertyfikatSzczegoly.FlatAppearance.BorderSize = 0
        Me.cbtCertyfikatSzczegoly.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbtCertyfikatSzczegoly.Location = New System.Drawing.Point(281, 0)
        Me.cbtCertyfikatSzczegoly.Name = "cbtCertyfikatSzczegoly"
        Me.cbtCertyfikatSzczegoly.Size = New System.Drawing.Size(180, 23)
        Me.cbtCertyfikatSzczegoly.TabIndex = 9
        Me.cbtCertyfikatSzczegoly.Text = "Wyświetl szczegóły certyfikatu ..."
        Me.cbtCertyfikatSzczegoly.UseVisualStyleBackColor = True
        '
        'chkWazne
        '
        Me.chkWazne.AutoSize = True
        Me.chkWazne.Checked = True
        Me.chkWazne.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkWazne.Location = New System.Drawing.Point(12, 3)
        Me.chkWazne.Name = "chkWazne"
        Me.chkWazne.Size = New System.Drawing.Size(190, 17)
        Me.chkWazne.TabIndex = 7
        Me.chkWazne.Text = "Wyświetl tylko ważne certyfikaty ..."
        Me.chkWazne.UseVisualStyleBackColor = True
        '
        'lblWersja
        '
        Me.lblWersja.Font = New System.Drawing.Font("Arial", 12.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Pixel, CType(238, Byte))
        Me.lblWersja.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblWersja.Location = New System.Drawing.Point(567, 0)
        Me.lblWersja.Name = "lblWersja"
        Me.lblWersja.Size = New System.Drawing.Size(118, 20)
        Me.lblWersja.TabIndex = 8
        Me.lblWersja.Text = "Ver: "
        Me.lblWersja.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'imgIkony
        '
        Me.imgIkony.ImageStream = CType(resources.GetObject("imgIkony.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgIkony.TransparentColor = System.Drawing.Color.Transparent
        Me.imgIkony.Images.SetKeyName(0, "16-Certyfikat.ico")
        '
        'mnuCertyfikaty
        '
        Me.mnuCertyfikaty.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuShowCertyfikat})
        Me.mnuCertyfikaty.Name = "mnuCertyfikaty"
        Me.mnuCertyfikaty.Size = New System.Drawing.Size(158, 26)
        '
        'mnuShowCertyfikat
        '
        Me.mnuShowCertyfikat.Name = "mnuShowCertyfikat"
        Me.mnuShowCertyfikat.Size = New System.Drawing.Size(157, 22)
        Me.mnuShowCertyfikat.Text = "Pokaż certyfikat"
        '
        'pnlPodpisOsobisty
        '
        Me.pnlPodpisOsobisty.Controls.Add(Me.lblPodpisOsobistyInfo1)
        Me.pnlPodpisOsobisty.Location = New System.Drawing.Point(4, 130)
        Me.pnlPodpisOsobisty.Name = "pnlPodpisOsobisty"
        Me.pnlPodpisOsobisty.Size = New System.Drawing.Size(756, 219)
        Me.pnlPodpisOsobisty.TabIndex = 4
        Me.pnlPodpisOsobisty.Visible = False
        '
        'lblPodpisOsobistyInfo1
        '
        Me.lblPodpisOsobistyInfo1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPodpisOsobistyInfo1.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblPodpisOsobistyInfo1.Location = New System.Drawing.Point(17, 17)
        Me.lblPodpisOsobistyInfo1.Name = "lblPodpisOsobistyInfo1"
        Me.lblPodpisOsobistyInfo1.Size = New System.Drawing.Size(724, 150)
        Me.lblPodpisOsobistyInfo1.TabIndex = 0
        Me.lblPodpisOsobistyInfo1.Text = resources.GetString("lblPodpisOsobistyInfo1.Text")
        '
        'pnlPodpisOsobistyPin
        '
        Me.pnlPodpisOsobistyPin.Controls.Add(Me.lnlPin)
        Me.pnlPodpisOsobistyPin.Controls.Add(Me.txtPin)
        Me.pnlPodpisOsobistyPin.Controls.Add(Me.lblInfo2)
        Me.pnlPodpisOsobistyPin.Location = New System.Drawing.Point(11, 133)
        Me.pnlPodpisOsobistyPin.Name = "pnlPodpisOsobistyPin"
        Me.pnlPodpisOsobistyPin.Size = New System.Drawing.Size(756, 219)
        Me.pnlPodpisOsobistyPin.TabIndex = 5
        Me.pnlPodpisOsobistyPin.Visible = False
        '
        'lnlPin
        '
        Me.lnlPin.AutoSize = True
        Me.lnlPin.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lnlPin.Location = New System.Drawing.Point(133, 174)
        Me.lnlPin.Name = "lnlPin"
        Me.lnlPin.Size = New System.Drawing.Size(221, 16)
        Me.lnlPin.TabIndex = 3
        Me.lnlPin.Text = "Podaj PIN do podpisu osobistego:"
        '
        'txtPin
        '
        Me.txtPin.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.txtPin.Location = New System.Drawing.Point(360, 168)
        Me.txtPin.MaxLength = 6
        Me.txtPin.Name = "txtPin"
        Me.txtPin.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPin.Size = New System.Drawing.Size(173, 26)
        Me.txtPin.TabIndex = 1
        '
        'lblInfo2
        '
        Me.lblInfo2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblInfo2.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblInfo2.Location = New System.Drawing.Point(17, 11)
        Me.lblInfo2.Name = "lblInfo2"
        Me.lblInfo2.Size = New System.Drawing.Size(724, 126)
        Me.lblInfo2.TabIndex = 0
        Me.lblInfo2.Text = resources.GetString("lblInfo2.Text")
        '
        'pnlPodpisOsobistyBrakSterownika
        '
        Me.pnlPodpisOsobistyBrakSterownika.Controls.Add(Me.lnkOprogramowanie)
        Me.pnlPodpisOsobistyBrakSterownika.Controls.Add(Me.lblInfo3)
        Me.pnlPodpisOsobistyBrakSterownika.Location = New System.Drawing.Point(14, 130)
        Me.pnlPodpisOsobistyBrakSterownika.Name = "pnlPodpisOsobistyBrakSterownika"
        Me.pnlPodpisOsobistyBrakSterownika.Size = New System.Drawing.Size(756, 219)
        Me.pnlPodpisOsobistyBrakSterownika.TabIndex = 6
        Me.pnlPodpisOsobistyBrakSterownika.Visible = False
        '
        'lnkOprogramowanie
        '
        Me.lnkOprogramowanie.AutoSize = True
        Me.lnkOprogramowanie.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lnkOprogramowanie.Location = New System.Drawing.Point(267, 59)
        Me.lnkOprogramowanie.Name = "lnkOprogramowanie"
        Me.lnkOprogramowanie.Size = New System.Drawing.Size(337, 15)
        Me.lnkOprogramowanie.TabIndex = 1
        Me.lnkOprogramowanie.TabStop = True
        Me.lnkOprogramowanie.Text = "https://www.gov.pl/web/mswia/oprogramowanie-do-pobrania"
        '
        'lblInfo3
        '
        Me.lblInfo3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblInfo3.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblInfo3.Location = New System.Drawing.Point(17, 11)
        Me.lblInfo3.Name = "lblInfo3"
        Me.lblInfo3.Size = New System.Drawing.Size(724, 70)
        Me.lblInfo3.TabIndex = 0
        Me.lblInfo3.Text = "Nie odnaleziono oprogramowania wymaganego do złożenia podpisu za pomocą dowodu osob" & _
    "istego." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Zainstaluj aplikację e-Dowód Menadżer i spróbuj ponownie." & _
    Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "L" & _
    "ink do strony z oprogramowaniem: "
        '
        'frmPodpis
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(780, 525)
        Me.Controls.Add(Me.pnlPodpisOsobistyBrakSterownika)
        Me.Controls.Add(Me.pnlPodpisOsobisty)
        Me.Controls.Add(Me.pnlPodpisOsobistyPin)
        Me.Controls.Add(Me.lsvCertyfikaty)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.pnlTytul)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPodpis"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Składanie podpisu elektronicznego"
        Me.pnlTytul.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.mnuCertyfikaty.ResumeLayout(False)
        Me.pnlPodpisOsobisty.ResumeLayout(False)
        Me.pnlPodpisOsobistyPin.ResumeLayout(False)
        Me.pnlPodpisOsobistyPin.PerformLayout()
        Me.pnlPodpisOsobistyBrakSterownika.ResumeLayout(False)
        Me.pnlPodpisOsobistyBrakSterownika.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlTytul As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents lsvCertyfikaty As System.Windows.Forms.ListView
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents cbtCertyfikatSzczegoly As System.Windows.Forms.Button
    Friend WithEvents chkWazne As System.Windows.Forms.CheckBox
    Friend WithEvents lblWersja As System.Windows.Forms.Label
    Friend WithEvents imgIkony As System.Windows.Forms.ImageList
    Friend WithEvents mnuCertyfikaty As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuShowCertyfikat As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblWybor As System.Windows.Forms.Label
    Friend WithEvents lblProces As System.Windows.Forms.Label
    Friend WithEvents cbtPodpisz As System.Windows.Forms.Button
    Friend WithEvents cbtAnuluj As System.Windows.Forms.Button
    Friend WithEvents lblNaglowek As System.Windows.Forms.Label
    Friend WithEvents lblEPodpisInfo4 As System.Windows.Forms.Label
    Friend WithEvents lblEPodpisInfo1 As System.Windows.Forms.Label
    Friend WithEvents lblEPodpisInfo3 As System.Windows.Forms.Label
    Friend WithEvents lblEPodpisInfo2 As System.Windows.Forms.Label
    Friend WithEvents pnlPodpisOsobisty As System.Windows.Forms.Panel
    Friend WithEvents lblPodpisOsobistyInfo1 As System.Windows.Forms.Label
    Friend WithEvents pnlPodpisOsobistyPin As System.Windows.Forms.Panel
    Friend WithEvents lnlPin As System.Windows.Forms.Label
    Friend WithEvents txtPin As System.Windows.Forms.TextBox
    Friend WithEvents lblInfo2 As System.Windows.Forms.Label
    Friend WithEvents pnlPodpisOsobistyBrakSterownika As System.Windows.Forms.Panel
    Friend WithEvents lblInfo3 As System.Windows.Forms.Label
    Friend WithEvents lnkOprogramowanie As System.Windows.Forms.LinkLabel

End Class
