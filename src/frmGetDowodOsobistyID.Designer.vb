<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGetDowodOsobistyID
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmGetDowodOsobistyID))
        Me.lblNaglowek = New System.Windows.Forms.Label()
        Me.lblPodpisOsobistyInfo1 = New System.Windows.Forms.Label()
        Me.cbtKontynuuj = New System.Windows.Forms.Button()
        Me.cbtAnuluj = New System.Windows.Forms.Button()
        Me.lblInfo3 = New System.Windows.Forms.Label()
        Me.lnkOprogramowanie = New System.Windows.Forms.LinkLabel()
        Me.SuspendLayout()
        '
        'lblNaglowek
        '
        Me.lblNaglowek.BackColor = System.Drawing.Color.AntiqueWhite
        Me.lblNaglowek.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblNaglowek.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblNaglowek.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblNaglowek.Location = New System.Drawing.Point(0, 0)
        Me.lblNaglowek.Name = "lblNaglowek"
        Me.lblNaglowek.Size = New System.Drawing.Size(638, 97)
        Me.lblNaglowek.TabIndex = 1
        Me.lblNaglowek.Text = "Identyfikacja posiadacza dowodu osobistego z warstwą elektroniczną"
        Me.lblNaglowek.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblPodpisOsobistyInfo1
        '
        Me.lblPodpisOsobistyInfo1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPodpisOsobistyInfo1.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblPodpisOsobistyInfo1.Location = New System.Drawing.Point(12, 108)
        Me.lblPodpisOsobistyInfo1.Name = "lblPodpisOsobistyInfo1"
        Me.lblPodpisOsobistyInfo1.Size = New System.Drawing.Size(614, 150)
        Me.lblPodpisOsobistyInfo1.TabIndex = 2
        Me.lblPodpisOsobistyInfo1.Text = resources.GetString("lblPodpisOsobistyInfo1.Text")
        '
        'cbtKontynuuj
        '
        Me.cbtKontynuuj.BackColor = System.Drawing.Color.PaleGreen
        Me.cbtKontynuuj.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbtKontynuuj.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.cbtKontynuuj.Location = New System.Drawing.Point(317, 261)
        Me.cbtKontynuuj.Name = "cbtKontynuuj"
        Me.cbtKontynuuj.Size = New System.Drawing.Size(153, 45)
        Me.cbtKontynuuj.TabIndex = 17
        Me.cbtKontynuuj.Text = "Kontynuuj"
        Me.cbtKontynuuj.UseVisualStyleBackColor = False
        '
        'cbtAnuluj
        '
        Me.cbtAnuluj.BackColor = System.Drawing.Color.AntiqueWhite
        Me.cbtAnuluj.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbtAnuluj.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.cbtAnuluj.Location = New System.Drawing.Point(161, 261)
        Me.cbtAnuluj.Name = "cbtAnuluj"
        Me.cbtAnuluj.Size = New System.Drawing.Size(100, 45)
        Me.cbtAnuluj.TabIndex = 16
        Me.cbtAnuluj.Text = "Anuluj"
        Me.cbtAnuluj.UseVisualStyleBackColor = False
        '
        'lblInfo3
        '
        Me.lblInfo3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblInfo3.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblInfo3.Location = New System.Drawing.Point(12, 108)
        Me.lblInfo3.Name = "lblInfo3"
        Me.lblInfo3.Size = New System.Drawing.Size(614, 91)
        Me.lblInfo3.TabIndex = 18
        Me.lblInfo3.Text = "Nie odnaleziono oprogramowania wymaganego do złożenia podpisu za pomocą dowodu os" & _
    "obistego." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Zainstaluj aplikację e-Dowód Menadżer i spróbuj ponownie." & _
    Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Link do strony z oprogramowaniem: "
        Me.lblInfo3.Visible = False
        '
        'lnkOprogramowanie
        '
        Me.lnkOprogramowanie.AutoSize = True
        Me.lnkOprogramowanie.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lnkOprogramowanie.Location = New System.Drawing.Point(248, 171)
        Me.lnkOprogramowanie.Name = "lnkOprogramowanie"
        Me.lnkOprogramowanie.Size = New System.Drawing.Size(337, 15)
        Me.lnkOprogramowanie.TabIndex = 19
        Me.lnkOprogramowanie.TabStop = True
        Me.lnkOprogramowanie.Text = "https://www.gov.pl/web/mswia/oprogramowanie-do-pobrania"
        Me.lnkOprogramowanie.Visible = False
        '
        'frmGetDowodOsobistyID
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(638, 342)
        Me.Controls.Add(Me.lnkOprogramowanie)
        Me.Controls.Add(Me.lblInfo3)
        Me.Controls.Add(Me.cbtKontynuuj)
        Me.Controls.Add(Me.cbtAnuluj)
        Me.Controls.Add(Me.lblPodpisOsobistyInfo1)
        Me.Controls.Add(Me.lblNaglowek)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmGetDowodOsobistyID"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmGetDowodOsobistyID"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblNaglowek As Label
    Friend WithEvents lblPodpisOsobistyInfo1 As Label
    Friend WithEvents cbtKontynuuj As Button
    Friend WithEvents cbtAnuluj As Button
    Friend WithEvents lblInfo3 As Label
    Friend WithEvents lnkOprogramowanie As LinkLabel
End Class
