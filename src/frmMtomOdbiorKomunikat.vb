Public Class frmMtomOdbiorKomunikat

    Friend Event aaeAnulujClick()

    Friend Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Text = "appRennenexSign"
    End Sub

    Private Sub cbtAnuluj_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbtAnuluj.Click
        ' Only raises the event; closing the window is left to the handler.
        RaiseEvent aaeAnulujClick()
    End Sub

End Class
