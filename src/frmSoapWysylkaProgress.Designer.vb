<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSoapWysylkaProgress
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSoapWysylkaProgress))
        Me.lblEProgressInfo1 = New System.Windows.Forms.Label()
        Me.pbProgress = New System.Windows.Forms.ProgressBar()
        Me.cbtAnuluj = New System.Windows.Forms.Button()
        Me.lblBladOpis = New System.Windows.Forms.Label()
        Me.picWysylkaSoapTop = New System.Windows.Forms.PictureBox()
        Me.lblBladOpisRed = New System.Windows.Forms.Label()
        CType(Me.picWysylkaSoapTop, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblEProgressInfo1
        '
        Me.lblEProgressInfo1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblEProgressInfo1.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblEProgressInfo1.ForeColor = System.Drawing.Color.DodgerBlue
        Me.lblEProgressInfo1.Location = New System.Drawing.Point(12, 78)
        Me.lblEProgressInfo1.Name = "lblEProgressInfo1"
        Me.lblEProgressInfo1.Size = New System.Drawing.Size(506, 73)
        Me.lblEProgressInfo1.TabIndex = 17
        Me.lblEProgressInfo1.Text = "Trwa nawiązywanie połączenia z usługą Rejestry Notarialne, proszę czekać..."
        Me.lblEProgressInfo1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'pbProgress
        '
        Me.pbProgress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbProgress.Enabled = False
        Me.pbProgress.Location = New System.Drawing.Point(12, 187)
        Me.pbProgress.Name = "pbProgress"
        Me.pbProgress.Size = New System.Drawing.Size(503, 23)
        Me.pbProgress.TabIndex = 18
        '
        'cbtAnuluj
        '
        Me.cbtAnuluj.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cbtAnuluj.BackColor = System.Drawing.Color.AntiqueWhite
        Me.cbtAnuluj.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbtAnuluj.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.cbtAnuluj.Location = New System.Drawing.Point(179, 355)
        Me.cbtAnuluj.Name = "cbtAnuluj"
        Me.cbtAnuluj.Size = New System.Drawing.Size(172, 45)
        Me.cbtAnuluj.TabIndex = 19
        Me.cbtAnuluj.Text = "Anuluj"
        Me.cbtAnuluj.UseVisualStyleBackColor = False
        '
        'lblBladOpis
        '
        Me.lblBladOpis.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblBladOpis.Location = New System.Drawing.Point(12, 151)
        Me.lblBladOpis.Name = "lblBladOpis"
        Me.lblBladOpis.Size = New System.Drawing.Size(506, 138)
        Me.lblBladOpis.TabIndex = 20
        Me.lblBladOpis.Text = "Opis błędu:"
        Me.lblBladOpis.Visible = False
        '
        'picWysylkaSoapTop
        '
        Me.picWysylkaSoapTop.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picWysylkaSoapTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.picWysylkaSoapTop.Image = CType(resources.GetObject("picWysylkaSoapTop.Image"), System.Drawing.Image)
        Me.picWysylkaSoapTop.Location = New System.Drawing.Point(0, 0)
        Me.picWysylkaSoapTop.Name = "picWysylkaSoapTop"
        Me.picWysylkaSoapTop.Size = New System.Drawing.Size(530, 64)
        Me.picWysylkaSoapTop.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picWysylkaSoapTop.TabIndex = 21
        Me.picWysylkaSoapTop.TabStop = False
        '
        'lblBladOpisRed
        '
        Me.lblBladOpisRed.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblBladOpisRed.ForeColor = System.Drawing.Color.Red
        Me.lblBladOpisRed.Location = New System.Drawing.Point(15, 297)
        Me.lblBladOpisRed.Name = "lblBladOpisRed"
        Me.lblBladOpisRed.Size = New System.Drawing.Size(503, 35)
        Me.lblBladOpisRed.TabIndex = 22
        Me.lblBladOpisRed.Text = "Opis błędu:"
        Me.lblBladOpisRed.Visible = False
        '
        'frmSoapWysylkaProgress
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(530, 410)
        Me.Controls.Add(Me.lblBladOpisRed)
        Me.Controls.Add(Me.picWysylkaSoapTop)
        Me.Controls.Add(Me.lblBladOpis)
        Me.Controls.Add(Me.cbtAnuluj)
        Me.Controls.Add(Me.pbProgress)
        Me.Controls.Add(Me.lblEProgressInfo1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSoapWysylkaProgress"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmSoapWysylkaProgress"
        CType(Me.picWysylkaSoapTop, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblEProgressInfo1 As System.Windows.Forms.Label
    Friend WithEvents pbProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents cbtAnuluj As System.Windows.Forms.Button
    Friend WithEvents lblBladOpis As System.Windows.Forms.Label
    Friend WithEvents picWysylkaSoapTop As System.Windows.Forms.PictureBox
    Friend WithEvents lblBladOpisRed As System.Windows.Forms.Label

End Class
