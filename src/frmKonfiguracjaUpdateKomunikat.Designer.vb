<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmKonfiguracjaUpdateKomunikat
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmKonfiguracjaUpdateKomunikat))
        Me.cbtKontynuuj = New System.Windows.Forms.Button()
        Me.lblInfo1 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.picWysylkaSoapTop = New System.Windows.Forms.PictureBox()
        CType(Me.picWysylkaSoapTop, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cbtKontynuuj
        '
        Me.cbtKontynuuj.BackColor = System.Drawing.Color.PaleGreen
        Me.cbtKontynuuj.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbtKontynuuj.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.cbtKontynuuj.Location = New System.Drawing.Point(213, 243)
        Me.cbtKontynuuj.Name = "cbtKontynuuj"
        Me.cbtKontynuuj.Size = New System.Drawing.Size(172, 45)
        Me.cbtKontynuuj.TabIndex = 26
        Me.cbtKontynuuj.Text = "Kontynuuj"
        Me.cbtKontynuuj.UseVisualStyleBackColor = False
        '
        'lblInfo1
        '
        Me.lblInfo1.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblInfo1.ForeColor = System.Drawing.Color.DodgerBlue
        Me.lblInfo1.Location = New System.Drawing.Point(9, 79)
        Me.lblInfo1.Name = "lblInfo1"
        Me.lblInfo1.Size = New System.Drawing.Size(577, 18)
        Me.lblInfo1.TabIndex = 19
        Me.lblInfo1.Text = "Aktualizacja programu appRennenexSign"
        Me.lblInfo1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.DodgerBlue
        Me.Label1.Location = New System.Drawing.Point(6, 127)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(580, 18)
        Me.Label1.TabIndex = 27
        Me.Label1.Text = "Aby ukończyć proces aktualizacji kliknij klawisz Kontynuuj, a następnie"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.Label1.UseCompatibleTextRendering = True
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.DodgerBlue
        Me.Label2.Location = New System.Drawing.Point(6, 147)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(580, 18)
        Me.Label2.TabIndex = 28
        Me.Label2.Text = "zezwól na wprowadzenie zmian w konfiguracji komputera."
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.Label2.UseCompatibleTextRendering = True
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.Brown
        Me.Label3.Location = New System.Drawing.Point(9, 173)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(577, 54)
        Me.Label3.TabIndex = 29
        Me.Label3.Text = "Po zatwierdzeniu zmian w konfiguracji, pamiętaj aby zamknąć, a następnie ponownie " & _
    "uruchomić przeglądarkę internetową."
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.Label3.UseCompatibleTextRendering = True
        '
        'picWysylkaSoapTop
        '
        Me.picWysylkaSoapTop.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picWysylkaSoapTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.picWysylkaSoapTop.Image = CType(resources.GetObject("picWysylkaSoapTop.Image"), System.Drawing.Image)
        Me.picWysylkaSoapTop.Location = New System.Drawing.Point(0, 0)
        Me.picWysylkaSoapTop.Name = "picWysylkaSoapTop"
        Me.picWysylkaSoapTop.Size = New System.Drawing.Size(598, 64)
        Me.picWysylkaSoapTop.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picWysylkaSoapTop.TabIndex = 31
        Me.picWysylkaSoapTop.TabStop = False
        '
        'frmKonfiguracjaUpdateKomunikat
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(598, 314)
        Me.ControlBox = False
        Me.Controls.Add(Me.picWysylkaSoapTop)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cbtKontynuuj)
        Me.Controls.Add(Me.lblInfo1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmKonfiguracjaUpdateKomunikat"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmKonfiguracjaUpdateKomunikat"
        Me.TopMost = True
        CType(Me.picWysylkaSoapTop, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cbtKontynuuj As System.Windows.Forms.Button
    Friend WithEvents lblInfo1 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents picWysylkaSoapTop As System.Windows.Forms.PictureBox
End Class
