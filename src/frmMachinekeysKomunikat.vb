''' <summary>
''' Topmost message form built in one of two enuTryb modes, Diagnostyka or Blad, which only changes
''' the text of lblInfo1. The icon is read from the embedded resource icoTray1.ico, looked up by
''' GetManifestResourceStream relative to this form's type namespace. cbtZamknij returns Cancel.
''' cbtMachinekeysOtworz passes the folder path aapAplikacja.aapMachinekeysLocation to Process.Start
''' and returns OK, but only if that directory exists. Otherwise it shows an error box and the form
''' stays open. Exceptions from the open handler go to aafBlad.
''' </summary>
Public Class frmMachinekeysKomunikat
    Inherits System.Windows.Forms.Form

    Friend Enum enuTryb
        Diagnostyka
        Blad
    End Enum

    Friend Sub New(ByVal intTryb As enuTryb)
        MyBase.New()
        InitializeComponent()
        Me.TopMost = True
        Me.Text = "Komunikat"
        Dim curAssembly As System.Reflection.Assembly
        curAssembly = System.Reflection.Assembly.GetExecutingAssembly
        Me.Icon = New System.Drawing.Icon(curAssembly.GetManifestResourceStream(Me.GetType(), "icoTray1.ico"))
        Select Case intTryb
            Case enuTryb.Diagnostyka
                lblInfo1.Text = "Diagnostyka programu appRennenexSign"
            Case enuTryb.Blad
                lblInfo1.Text = "Wystąpił błąd podczas nawiązywania połączenia."
        End Select
    End Sub


    Private Sub cbtZamknij_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cbtZamknij.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub cbtMachinekeysOtworz_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cbtMachinekeysOtworz.Click
        Try
            If System.IO.Directory.Exists(aapAplikacja.aapMachinekeysLocation) Then
                System.Diagnostics.Process.Start(aapAplikacja.aapMachinekeysLocation)
                DialogResult = Windows.Forms.DialogResult.OK
            Else
                MessageBox.Show("Nie odnaleziono foldera MachineKeys w jego domyślnej lokalizacji.", "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "cbtMachinekeysOtworz_Click")
        End Try
    End Sub

End Class
