<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmStart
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmStart))
        Me.cbtPomocZdalna = New System.Windows.Forms.Button()
        Me.cbtTest = New System.Windows.Forms.Button()
        Me.objTooltip = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnWylacz = New System.Windows.Forms.Button()
        Me.cbtOAplikacji = New System.Windows.Forms.Button()
        Me.lblWersja = New System.Windows.Forms.Label()
        Me.cbtAktualizacja = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cbtPomocZdalna
        '
        Me.cbtPomocZdalna.BackColor = System.Drawing.Color.LightSkyBlue
        Me.cbtPomocZdalna.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cbtPomocZdalna.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbtPomocZdalna.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.cbtPomocZdalna.Location = New System.Drawing.Point(12, 65)
        Me.cbtPomocZdalna.Name = "cbtPomocZdalna"
        Me.cbtPomocZdalna.Size = New System.Drawing.Size(176, 47)
        Me.cbtPomocZdalna.TabIndex = 1
        Me.cbtPomocZdalna.Text = "Pomoc zdalna"
        Me.objTooltip.SetToolTip(Me.cbtPomocZdalna, "Pomoc zdalna firmy RenneNex")
        Me.cbtPomocZdalna.UseVisualStyleBackColor = False
        '
        'cbtTest
        '
        Me.cbtTest.BackColor = System.Drawing.Color.LightSkyBlue
        Me.cbtTest.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cbtTest.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbtTest.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.cbtTest.Location = New System.Drawing.Point(12, 12)
        Me.cbtTest.Name = "cbtTest"
        Me.cbtTest.Size = New System.Drawing.Size(176, 47)
        Me.cbtTest.TabIndex = 2
        Me.cbtTest.Text = "Test"
        Me.objTooltip.SetToolTip(Me.cbtTest, "Kontrola konfiguracji komputera w zakresie współpracy z aplikacją RennenexSign")
        Me.cbtTest.UseVisualStyleBackColor = False
        '
        'btnWylacz
        '
        Me.btnWylacz.BackColor = System.Drawing.Color.Transparent
        Me.btnWylacz.BackgroundImage = CType(resources.GetObject("btnWylacz.BackgroundImage"), System.Drawing.Image)
        Me.btnWylacz.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnWylacz.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnWylacz.FlatAppearance.BorderSize = 0
        Me.btnWylacz.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.btnWylacz.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.btnWylacz.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnWylacz.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.btnWylacz.Location = New System.Drawing.Point(562, 24)
        Me.btnWylacz.Name = "btnWylacz"
        Me.btnWylacz.Size = New System.Drawing.Size(48, 48)
        Me.btnWylacz.TabIndex = 3
        Me.objTooltip.SetToolTip(Me.btnWylacz, "Zakończenie aplikacji appRennenexSign")
        Me.btnWylacz.UseVisualStyleBackColor = False
        '
        'cbtOAplikacji
        '
        Me.cbtOAplikacji.BackColor = System.Drawing.Color.LightSkyBlue
        Me.cbtOAplikacji.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cbtOAplikacji.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbtOAplikacji.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.cbtOAplikacji.Location = New System.Drawing.Point(12, 118)
        Me.cbtOAplikacji.Name = "cbtOAplikacji"
        Me.cbtOAplikacji.Size = New System.Drawing.Size(176, 47)
        Me.cbtOAplikacji.TabIndex = 4
        Me.cbtOAplikacji.Text = "O aplikacji ..."
        Me.cbtOAplikacji.UseVisualStyleBackColor = False
        '
        'lblWersja
        '
        Me.lblWersja.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblWersja.AutoSize = True
        Me.lblWersja.BackColor = System.Drawing.Color.White
        Me.lblWersja.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblWersja.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblWersja.Location = New System.Drawing.Point(592, 201)
        Me.lblWersja.Name = "lblWersja"
        Me.lblWersja.Size = New System.Drawing.Size(136, 17)
        Me.lblWersja.TabIndex = 5
        Me.lblWersja.Text = "Wersja:  2016.01.01"
        Me.lblWersja.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cbtAktualizacja
        '
        Me.cbtAktualizacja.BackColor = System.Drawing.Color.LightSkyBlue
        Me.cbtAktualizacja.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cbtAktualizacja.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbtAktualizacja.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.cbtAktualizacja.Location = New System.Drawing.Point(12, 171)
        Me.cbtAktualizacja.Name = "cbtAktualizacja"
        Me.cbtAktualizacja.Size = New System.Drawing.Size(176, 47)
        Me.cbtAktualizacja.TabIndex = 6
        Me.cbtAktualizacja.Text = "Sprawdź aktualizacje"
        Me.cbtAktualizacja.UseVisualStyleBackColor = False
        '
        'frmStart
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(740, 227)
        Me.Controls.Add(Me.cbtAktualizacja)
        Me.Controls.Add(Me.lblWersja)
        Me.Controls.Add(Me.cbtOAplikacji)
        Me.Controls.Add(Me.btnWylacz)
        Me.Controls.Add(Me.cbtTest)
        Me.Controls.Add(Me.cbtPomocZdalna)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmStart"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RennenexSign: składanie i weryfikacja podpisu elektronicznego"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cbtPomocZdalna As Button
    Friend WithEvents cbtTest As Button
    Friend WithEvents objTooltip As ToolTip
    Friend WithEvents btnWylacz As Button
    Friend WithEvents cbtOAplikacji As Button
    Friend WithEvents lblWersja As Label
    Friend WithEvents cbtAktualizacja As Button
End Class
