<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMachinekeysKomunikat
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMachinekeysKomunikat))
        Me.lblInfo1 = New System.Windows.Forms.Label()
        Me.cbtMachinekeysOtworz = New System.Windows.Forms.Button()
        Me.cbtZamknij = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblInfo1
        '
        Me.lblInfo1.BackColor = System.Drawing.SystemColors.Info
        Me.lblInfo1.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblInfo1.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblInfo1.ForeColor = System.Drawing.Color.DodgerBlue
        Me.lblInfo1.Location = New System.Drawing.Point(0, 0)
        Me.lblInfo1.Name = "lblInfo1"
        Me.lblInfo1.Size = New System.Drawing.Size(547, 50)
        Me.lblInfo1.TabIndex = 20
        Me.lblInfo1.Text = "Diagnostyka programu appRennenexSign"
        Me.lblInfo1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cbtMachinekeysOtworz
        '
        Me.cbtMachinekeysOtworz.BackColor = System.Drawing.Color.PaleGreen
        Me.cbtMachinekeysOtworz.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbtMachinekeysOtworz.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.cbtMachinekeysOtworz.Location = New System.Drawing.Point(46, 227)
        Me.cbtMachinekeysOtworz.Name = "cbtMachinekeysOtworz"
        Me.cbtMachinekeysOtworz.Size = New System.Drawing.Size(200, 57)
        Me.cbtMachinekeysOtworz.TabIndex = 29
        Me.cbtMachinekeysOtworz.Text = "Otwórz folder MachineKeys"
        Me.cbtMachinekeysOtworz.UseVisualStyleBackColor = False
        '
        'cbtZamknij
        '
        Me.cbtZamknij.BackColor = System.Drawing.Color.AntiqueWhite
        Me.cbtZamknij.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbtZamknij.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.cbtZamknij.Location = New System.Drawing.Point(295, 227)
        Me.cbtZamknij.Name = "cbtZamknij"
        Me.cbtZamknij.Size = New System.Drawing.Size(200, 57)
        Me.cbtZamknij.TabIndex = 30
        Me.cbtZamknij.Text = "Zamknij komunikat"
        Me.cbtZamknij.UseVisualStyleBackColor = False
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.DarkRed
        Me.Label1.Location = New System.Drawing.Point(13, 65)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(524, 40)
        Me.Label1.TabIndex = 31
        Me.Label1.Text = "Program appRennenexSign wykrył brak praw zapisu w folderze specjalnym systemu Windo" & _
    "ws MachineKeys."
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.Black
        Me.Label2.Location = New System.Drawing.Point(13, 112)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(524, 94)
        Me.Label2.TabIndex = 32
        Me.Label2.Text = resources.GetString("Label2.Text")
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'frmMachinekeysKomunikat
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(547, 319)
        Me.ControlBox = False
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cbtZamknij)
        Me.Controls.Add(Me.cbtMachinekeysOtworz)
        Me.Controls.Add(Me.lblInfo1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMachinekeysKomunikat"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmMachinekeysKomunikat"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblInfo1 As System.Windows.Forms.Label
    Friend WithEvents cbtMachinekeysOtworz As System.Windows.Forms.Button
    Friend WithEvents cbtZamknij As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
End Class
