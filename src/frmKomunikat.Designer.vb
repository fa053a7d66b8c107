<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmKomunikat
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmKomunikat))
        Me.picWysylkaSoapTop = New System.Windows.Forms.PictureBox()
        Me.lblKomunikat = New System.Windows.Forms.Label()
        Me.cbtZamknij = New System.Windows.Forms.Button()
        CType(Me.picWysylkaSoapTop, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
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
        Me.picWysylkaSoapTop.TabIndex = 22
        Me.picWysylkaSoapTop.TabStop = False
        '
        'lblKomunikat
        '
        Me.lblKomunikat.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblKomunikat.Location = New System.Drawing.Point(12, 83)
        Me.lblKomunikat.Name = "lblKomunikat"
        Me.lblKomunikat.Size = New System.Drawing.Size(506, 211)
        Me.lblKomunikat.TabIndex = 23
        Me.lblKomunikat.Text = "Opis błędu:"
        '
        'cbtZamknij
        '
        Me.cbtZamknij.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cbtZamknij.BackColor = System.Drawing.Color.AntiqueWhite
        Me.cbtZamknij.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbtZamknij.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.cbtZamknij.Location = New System.Drawing.Point(179, 308)
        Me.cbtZamknij.Name = "cbtZamknij"
        Me.cbtZamknij.Size = New System.Drawing.Size(172, 45)
        Me.cbtZamknij.TabIndex = 24
        Me.cbtZamknij.Text = "Zamknij"
        Me.cbtZamknij.UseVisualStyleBackColor = False
        '
        'frmKomunikat
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(530, 365)
        Me.Controls.Add(Me.cbtZamknij)
        Me.Controls.Add(Me.lblKomunikat)
        Me.Controls.Add(Me.picWysylkaSoapTop)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmKomunikat"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmKomunikat"
        CType(Me.picWysylkaSoapTop, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents picWysylkaSoapTop As PictureBox
    Friend WithEvents lblKomunikat As Label
    Friend WithEvents cbtZamknij As Button
End Class
