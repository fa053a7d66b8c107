<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMtomOdbiorKomunikat
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.cbtAnuluj = New System.Windows.Forms.Button()
        Me.lblEPodpisInfo1 = New System.Windows.Forms.Label()
        Me.lblEPodpisInfo3 = New System.Windows.Forms.Label()
        Me.lblEPodpisInfo2 = New System.Windows.Forms.Label()
        Me.lblEPodpisInfo4 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'cbtAnuluj
        '
        Me.cbtAnuluj.BackColor = System.Drawing.Color.AntiqueWhite
        Me.cbtAnuluj.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbtAnuluj.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.cbtAnuluj.Location = New System.Drawing.Point(190, 209)
        Me.cbtAnuluj.Name = "cbtAnuluj"
        Me.cbtAnuluj.Size = New System.Drawing.Size(172, 45)
        Me.cbtAnuluj.TabIndex = 15
        Me.cbtAnuluj.Text = "Anuluj"
        Me.cbtAnuluj.UseVisualStyleBackColor = False
        '
        'lblEPodpisInfo1
        '
        Me.lblEPodpisInfo1.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblEPodpisInfo1.ForeColor = System.Drawing.Color.DodgerBlue
        Me.lblEPodpisInfo1.Location = New System.Drawing.Point(12, 44)
        Me.lblEPodpisInfo1.Name = "lblEPodpisInfo1"
        Me.lblEPodpisInfo1.Size = New System.Drawing.Size(528, 18)
        Me.lblEPodpisInfo1.TabIndex = 16
        Me.lblEPodpisInfo1.Text = "Trwa przygotowywanie danych do złożenia bezpiecznego"
        Me.lblEPodpisInfo1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblEPodpisInfo3
        '
        Me.lblEPodpisInfo3.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblEPodpisInfo3.ForeColor = System.Drawing.Color.DodgerBlue
        Me.lblEPodpisInfo3.Location = New System.Drawing.Point(12, 80)
        Me.lblEPodpisInfo3.Name = "lblEPodpisInfo3"
        Me.lblEPodpisInfo3.Size = New System.Drawing.Size(528, 18)
        Me.lblEPodpisInfo3.TabIndex = 18
        Me.lblEPodpisInfo3.Text = "proces ten może potrwać nawet kilka minut."
        Me.lblEPodpisInfo3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblEPodpisInfo2
        '
        Me.lblEPodpisInfo2.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblEPodpisInfo2.ForeColor = System.Drawing.Color.DodgerBlue
        Me.lblEPodpisInfo2.Location = New System.Drawing.Point(12, 62)
        Me.lblEPodpisInfo2.Name = "lblEPodpisInfo2"
        Me.lblEPodpisInfo2.Size = New System.Drawing.Size(528, 18)
        Me.lblEPodpisInfo2.TabIndex = 17
        Me.lblEPodpisInfo2.Text = "podpisu elektronicznego. W zależności od ilości wybranych plików"
        Me.lblEPodpisInfo2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblEPodpisInfo4
        '
        Me.lblEPodpisInfo4.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblEPodpisInfo4.ForeColor = System.Drawing.Color.DodgerBlue
        Me.lblEPodpisInfo4.Location = New System.Drawing.Point(12, 138)
        Me.lblEPodpisInfo4.Name = "lblEPodpisInfo4"
        Me.lblEPodpisInfo4.Size = New System.Drawing.Size(528, 18)
        Me.lblEPodpisInfo4.TabIndex = 19
        Me.lblEPodpisInfo4.Text = "proszę czekać..."
        Me.lblEPodpisInfo4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'frmMtomOdbiorKomunikat
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(552, 295)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblEPodpisInfo4)
        Me.Controls.Add(Me.lblEPodpisInfo1)
        Me.Controls.Add(Me.lblEPodpisInfo3)
        Me.Controls.Add(Me.lblEPodpisInfo2)
        Me.Controls.Add(Me.cbtAnuluj)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMtomOdbiorKomunikat"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "appRennenexSign"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cbtAnuluj As Button
    Friend WithEvents lblEPodpisInfo1 As Label
    Friend WithEvents lblEPodpisInfo3 As Label
    Friend WithEvents lblEPodpisInfo2 As Label
    Friend WithEvents lblEPodpisInfo4 As Label
End Class
