Imports System.Reflection

Public Class frmKomunikat

    Friend Sub New(strKomunikat As String)

        ' This call is required by the designer.
        InitializeComponent()
        lblKomunikat.Text = strKomunikat
        ' Add any initialization after the InitializeComponent() call.
        Me.Text = "appRennenexSign"
        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        Me.Icon = New System.Drawing.Icon(asm.GetManifestResourceStream(Me.[GetType](), "icoTray1.ico"))
    End Sub

    Private Sub cbtZamknij_Click(sender As Object, e As EventArgs) Handles cbtZamknij.Click
        ' The only button; the result is always Cancel.
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

End Class
