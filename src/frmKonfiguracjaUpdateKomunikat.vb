''' <summary>
''' Dialog that hands a choice back to its caller through DialogResult. cbtKontynuuj_Click sets OK
''' and cbtAnuluj_Click sets Cancel, which closes a modal form and becomes the value ShowDialog
''' returns. An exception in either handler goes to aafBlad with the form name and the handler name.
''' </summary>
Public Class frmKonfiguracjaUpdateKomunikat

    Friend Sub New()
        InitializeComponent()
        Me.Text = "appRennenexSign"
    End Sub

    Private Sub cbtAnuluj_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "cbtAnuluj_Click")
        End Try
    End Sub

    Private Sub cbtKontynuuj_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cbtKontynuuj.Click
        Try
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Catch ex As Exception
            aafBlad(ex, 0, Me.Name, "cbtKontynuuj_Click")
        End Try
    End Sub
End Class
