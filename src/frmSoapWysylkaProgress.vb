''' <summary>
''' Shows a small window that reports the stages of a file upload and lets the user cancel or close
''' it. The owner calls the Friend methods to switch the window between connecting, sending, waiting
''' for the reply and error states. Each method rewrites the labels, progress bar and button it
''' needs, so the display depends only on the last call. Clicking the button raises aaeAnulujClick,
''' which tells the owner to act before the window hides.
''' </summary>
Public Class frmSoapWysylkaProgress

    ''' <summary>
    ''' Raised with no arguments from the button handler, whichever caption the button currently
    ''' shows.
    ''' </summary>
    Friend Delegate Sub aaeAnulujClickEventHandler()
    Friend Event aaeAnulujClick As aaeAnulujClickEventHandler

    Private _aapBlad As Boolean = False

    Friend Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Text = "appRennenexSign"

    End Sub

    Private Sub aafFrmLoad(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            Dim oAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
            ' The icon is read from an embedded resource scoped to this form's namespace. If
            ' loading fails, the Catch skips the title change below, so the window keeps the title
            ' set in the constructor.
            Me.Icon = New Drawing.Icon(oAssembly.GetManifestResourceStream(Me.GetType(), "icoTray1.ico"))
            Me.Text = "Przesyłanie pliku"
        Catch ex As Exception

        End Try
    End Sub

#Region "Aktualizacja informacji na formatce"

    Friend Sub aafStart()
        Try
            Me.TopMost = False
            Me.Height = 350

            Me.lblEProgressInfo1.Text = "Trwa nawiązywanie połączenia z usługą Repozytorium Wypisów, proszę czekać..."
            Me.pbProgress.Enabled = False
            Me.pbProgress.Visible = True
            Me.lblBladOpis.Visible = False
            Me.cbtAnuluj.Text = "Anuluj"
            ' DoEvents followed by Refresh repaints the changes at once, even while the caller
            ' keeps the UI thread busy with the transfer.
            Application.DoEvents()
            Me.Refresh()

        Catch ex As Exception

        End Try
    End Sub

    Friend Sub aafProgress(ByVal intProgress As Integer)
        Try
            Me.TopMost = False
            Me.Height = 350

            Me.lblEProgressInfo1.Text = "Trwa przesyłanie danych do systemu Rejestry Notarialne. Czas wymagany na przesłanie danych jest uzależniony od prędkości łącza internetowego."
            Me.pbProgress.Enabled = True
            ' Below 100 the bar runs backwards, so an input of 30 gives 70. An input of 100 or
            ' more is shown as given.
            If intProgress < 100 Then
                Me.pbProgress.Value = 100 - intProgress
            Else
                Me.pbProgress.Value = intProgress
            End If
            Application.DoEvents()
            Me.Refresh()

        Catch ex As Exception

        End Try
    End Sub

    Friend Sub aafResponseWait()
        Try
            Me.TopMost = False
            Me.Height = 350

            Me.lblEProgressInfo1.Text = "Trwa oczekiwanie na odpowiedź serwera Rejestry Notarialne." & vbNewLine & "W zależności od rozmiaru przesłanego pliku może to potrwać nawet kilka minut."
            ' The bar ends at 99 instead of full.
            Me.pbProgress.Value = 100
            Me.pbProgress.Value = 99
            Me.cbtAnuluj.BackColor = System.Drawing.Color.LightGray
            ' The button stays disabled until aafBlad enables it again. aafStart does not
            ' re-enable it.
            Me.cbtAnuluj.Enabled = False
            Application.DoEvents()
            Me.Refresh()

        Catch ex As Exception

        End Try
    End Sub

    Friend Sub aafBlad(ByVal strBlad As String, ByVal strBladRed As String)
        Try
            Me.TopMost = False
            Me.Height = 450

            Me.lblEProgressInfo1.Text = "Wystąpił błąd podczas przesyłania danych do systemu Rejestry Notarialne."
            Me.pbProgress.Enabled = False
            Me.pbProgress.Visible = False
            Me.lblBladOpis.Visible = True
            Me.lblBladOpisRed.Visible = True
            ' When the red text is blank, the red label is hidden and the main label grows 45
            ' pixels into its space. This growth adds up over repeated calls.
            If strBladRed.Trim.Length = 0 Then
                Me.lblBladOpis.Height = Me.lblBladOpis.Height + 45
                Me.lblBladOpisRed.Visible = False
            End If
            Me.lblBladOpis.Text = "Opis błędu:" & vbNewLine & vbNewLine & strBlad
            Me.lblBladOpisRed.Text = strBladRed
            Me.cbtAnuluj.Text = "Zamknij"
            Me.cbtAnuluj.Enabled = True
            Application.DoEvents()
            Me.Refresh()

        Catch ex As Exception

        End Try
    End Sub

#End Region

    Private Sub cbtAnuluj_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbtAnuluj.Click
        ' Handlers run before DialogResult is set, so the owner reacts while the window is still
        ' shown.
        RaiseEvent aaeAnulujClick()
        Me.DialogResult = Windows.Forms.DialogResult.OK
        ' The form is only hidden, not disposed, so the same instance can be shown again.
        Me.Hide()
    End Sub

End Class
