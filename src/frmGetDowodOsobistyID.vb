' Shows a modal dialog that reads the signing certificate from an identity card through a PKCS#11
' driver and keeps that certificate's CN. The caller runs aafGetDowodOsobistyID, which moves
' itself onto the UI thread if needed. It then enables continue only when the driver file exists
' and shows the form. Continue loads the driver into a Pkcs11X509Store, stores the CN in
' _aapCertyfikatDane and closes the dialog. Whether that field is non-empty decides the caller's
' outcome.
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports Net.Pkcs11Interop.X509Store

Public Class frmGetDowodOsobistyID
    ''' <summary>
    ''' Only aafKontynuuj sets this; the property and the final check in aafGetDowodOsobistyID read
    ''' it.
    ''' </summary>
    Private _aapCertyfikatDane As String

    Friend ReadOnly Property aapCertyfikatDane() As String
        Get
            Return _aapCertyfikatDane
        End Get
    End Property

    ''' <summary>
    ''' OK only when a non-empty CN was read, Blad when showing the dialog throws, Anuluj otherwise.
    ''' </summary>
    Public Enum enuWynik
        OK
        Blad
        Anuluj
    End Enum

    ''' <summary>
    ''' Parameterless delegate used to re-enter aafGetDowodOsobistyID on the form's own thread.
    ''' </summary>
    Private Delegate Sub aafGetDowodOsobistyIDCallback()

    Friend Sub New()
        MyBase.New()
        ' Starting from an empty string rather than Nothing lets the later Trim check run without
        ' a null reference when no certificate was read.
        _aapCertyfikatDane = ""
        'Wywołanie wymagane przez Projektanta.
        InitializeComponent()
        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        ' Loads the icon from an embedded resource scoped to the form type's namespace.
        Me.Icon = New System.Drawing.Icon(asm.GetManifestResourceStream(Me.[GetType](), "icoTray1.ico"))
        Me.Text = "Dowód Osobisty ID"
        'Dodać funkcje inicjujące po wywołaniu funkcji InitializeComponent().
    End Sub

    Friend Function aafGetDowodOsobistyID() As enuWynik
        Try
            If Me.InvokeRequired Then
                Dim d = New aafGetDowodOsobistyIDCallback(Sub()
                                                              aafGetDowodOsobistyID()
                                                          End Sub)
                ' The marshaled call's return value is discarded; after Invoke returns, execution
                ' falls through to the field check below, which derives the result from what the
                ' dialog stored.
                Me.Invoke(d, Nothing) ' tutaj jest funkcja wywoływana
            Else
                Dim _64Bit = Environment.Is64BitOperatingSystem
                ' The driver path follows the operating system's bitness, not the process's.
                Dim strNazwaPliku = "C:\Program Files\PWPW\e-dowod\64\e-dowod-pkcs11-64.dll"
                If _64Bit = False Then
                    strNazwaPliku = "C:\Program Files\PWPW\e-dowod\32\e-dowod-pkcs11-32.dll"
                End If
                ' Without the driver the download hint is shown and continue is disabled, so the
                ' dialog can only end by cancelling.
                If Not IO.File.Exists(strNazwaPliku) Then
                    lblInfo3.Visible = True
                    lnkOprogramowanie.Visible = True
                    lblPodpisOsobistyInfo1.Visible = False
                    cbtKontynuuj.Enabled = False

                Else
                    lblInfo3.Visible = False
                    lnkOprogramowanie.Visible = False
                    lblPodpisOsobistyInfo1.Visible = True
                    cbtKontynuuj.Enabled = True
                End If
                If Me.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                    aafGetDowodOsobistyID = enuWynik.Anuluj
                    Exit Function
                End If
            End If
        Catch ex As Exception
            aafGetDowodOsobistyID = enuWynik.Blad
            Exit Function
        End Try

        ' Reached after OK or after the marshaled call; closing with OK but without a certificate
        ' leaves the field empty and gives Anuluj.
        If _aapCertyfikatDane.Trim.Length > 0 Then
            aafGetDowodOsobistyID = enuWynik.OK
        Else
            aafGetDowodOsobistyID = enuWynik.Anuluj
        End If
    End Function

    Private Sub lnkOprogramowanie_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkOprogramowanie.LinkClicked
        modTools.aafShell("https://www.gov.pl/web/mswia/oprogramowanie-do-pobrania", "", "", False, ProcessWindowStyle.Maximized)
    End Sub

    Private Sub aafKontynuuj(sender As Object, e As EventArgs) Handles cbtKontynuuj.Click
        Try


            Dim cert As X509Certificate2 = aafGetDowodCertyfikat()
            If IsNothing(cert) = False Then
                ' When no certificate came back the field keeps its previous value, yet the dialog
                ' still closes with OK.
                _aapCertyfikatDane = aafCertyfikatGetCN(cert)
            End If
            DialogResult = Windows.Forms.DialogResult.OK
        Catch ex As Exception
            ' If CN extraction throws, DialogResult is not set, so the dialog stays open.
            modTools.aafBlad(ex, 0, Me.Name, "aafKontynuuj")
        End Try

    End Sub

    Private Function aafCertyfikatGetCN(cert As X509Certificate2) As String
        aafCertyfikatGetCN = ""

        Dim lstSubject() As String = cert.Subject.Split(","c)
        For i As Integer = 0 To lstSubject.Length - 1
            If lstSubject(i).Trim.Length > 0 Then

                Dim c = lstSubject(i).Trim
                Dim p = c.IndexOf("=")
                ' Example: for the part "CN=ABC", p is 2, the substring is "=ABC", and removing
                ' "=" leaves "ABC".
                Dim v = c.Substring(p, c.Length - p)
                v = v.Replace("=", "")
                ' The first part containing "CN=" wins and stops the loop; the result stays empty
                ' if no part does.
                If c.Contains("CN=") Then
                    aafCertyfikatGetCN = v
                    Exit For
                End If
            End If
        Next
    End Function

    Private Function aafGetDowodCertyfikat() As X509Certificate2
        Dim certDowod As X509Certificate2 = Nothing
        Try

            Dim _64Bit = Environment.Is64BitOperatingSystem
            Dim strNazwaPliku = "C:\Program Files\PWPW\e-dowod\64\e-dowod-pkcs11-64.dll"
            If _64Bit = False Then
                strNazwaPliku = "C:\Program Files\PWPW\e-dowod\32\e-dowod-pkcs11-32.dll"
            End If
            ' The file is checked again at the moment of reading; a missing driver throws into the
            ' local catch, so the user sees the message and Nothing is returned.
            If Not IO.File.Exists(strNazwaPliku) Then
                Throw New Exception("Nie odnaleziono sterownika dla czytnika dowodu osobistego. Upewnij się, że oprogramowanie e-Dowód manager jest zainstalowane.")
            End If

            Using store = New Pkcs11X509Store(strNazwaPliku, New ConstPinProvider(""))



                If IsNothing(store.Slots(2).Token) Then
                    Throw New Exception("Dowód osobisty nie zawiera certyfikatu podpisu osobistego lub wystąpił błąd podczas komunikacji czytnika z dowodem osobistym. Wyjmij dowód z czytnika i powtórz operację.")
                Else
                    ' Takes only the slot at index 2 and, of its token, only the first
                    ' certificate.
                    certDowod = store.Slots(2).Token.Certificates(0).Info.ParsedCertificate
                End If
            End Using


        Catch ex As Exception
            ' Every failure is reported here and becomes a Nothing return, which aafKontynuuj
            ' treats as no certificate.
            MessageBox.Show("Wystąpił błąd podczas identyfikacji za pomocą e-Dowodu. Szczegóły błędu: " & vbNewLine & ex.Message, "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return certDowod
    End Function

    Private Sub cbtAnuluj_Click(sender As Object, e As EventArgs) Handles cbtAnuluj.Click
        ' Closing with Cancel makes aafGetDowodOsobistyID return Anuluj at once, without checking
        ' the field.
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

End Class
