Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml

Public Class frmStart

    Private _aapKoniecPracy As Boolean = False
    Friend Property aapKoniecPracy() As Boolean
        Get
            Return _aapKoniecPracy
        End Get
        Set(ByVal value As Boolean)
            _aapKoniecPracy = value
        End Set
    End Property

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        Call InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.lblWersja.Text = "Wersja: " & aapAplikacja.aapWersja

    End Sub

    Private Sub aafFrmLoad(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim objAsm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Me.Icon = New System.Drawing.Icon(objAsm.GetManifestResourceStream(Me.GetType(), "icoTray1.ico"))
    End Sub

    Private Sub frmStart_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown

        Me.cbtOAplikacji.Focus()
        Me.TopMost = False

    End Sub

    Private Sub frmTray_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        If e.CloseReason = CloseReason.UserClosing OrElse e.CloseReason = CloseReason.None Then
            If _aapKoniecPracy Then
                Return
            End If
            ' Rezygnacja z zamknięcia okna
            e.Cancel = True
            ' Usunięcie okna z ekranu
            Me.Hide()
        End If

        Return

    End Sub

    Private Sub objTray_DoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        If Not e.Button = MouseButtons.Left Then Exit Sub

        If Me.WindowState = FormWindowState.Minimized Then
            Me.Visible = True
            Me.WindowState = FormWindowState.Normal
        Else
            Me.WindowState() = FormWindowState.Minimized
            Me.Visible = False
        End If

    End Sub

    Friend Event aaeCheckForUpdateResult(ByVal blnUpdate As Boolean)

    Private Sub mnuTrayPokazUkryj_Click(sender As Object, e As EventArgs)

        objTray_DoubleClick(Me, (New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 2, 0, 0, 0)))

    End Sub

    Private Sub mnuTrayOProgramie_Click(sender As Object, e As EventArgs) Handles cbtOAplikacji.Click

        MsgBox("RennenexSign: aplikacja do składania i weryfikacji podpisu elektronicznego." & vbCrLf & vbCrLf & _
               "Producent: RenneNex  [ www.vendor.example ]", MsgBoxStyle.Information, "O programie")

    End Sub

    Private Sub aafPomocZdalna(sender As Object, e As EventArgs) Handles cbtPomocZdalna.Click

        Dim crsOld As Cursor = Me.Cursor
        Try
            Call aafShell("http://vendor.example/pomoc", "", "", False, ProcessWindowStyle.Maximized)
        Catch ex As Exception

        End Try
        Me.Cursor = crsOld

    End Sub

    Private Sub btnTest_Click(sender As Object, e As EventArgs) Handles cbtTest.Click

        Dim crsOld As Cursor = Me.Cursor
        Try
            Me.Cursor = Cursors.WaitCursor

            If Not aapAplikacja.aafCheckMachinekeysPrzywilej Then
                Dim frmKomunikat As New frmMachinekeysKomunikat(frmMachinekeysKomunikat.enuTryb.Diagnostyka)
                If frmKomunikat.ShowDialog() = DialogResult.OK Then

                End If
            Else

                Dim blnWynikFirewall As Boolean = aapAplikacja.aafCheckFirewall(False)
                Dim blnWynikKrs As Boolean = CBool(aapAplikacja.aafCheckFirewallKrsSoap)


                If blnWynikFirewall Then
                    If blnWynikKrs Then
                        MessageBox.Show("Aplikacja pracuje poprawnie.", "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End If

                If Not blnWynikFirewall Then
                    MessageBox.Show("Wystąpił błąd podczas próby nawiązania połączenia internetowego!" & vbCrLf & vbCrLf & _
                       "Brak łączności sieciowej komponentu appRennenexSign może oznaczać problemy ze składaniem podpisu elektronicznego w serwisach Krajowej Rady Notarialnej." & vbCrLf & vbCrLf & _
                                    "Do najczęstszych przyczyn wystąpienia tego błądu należą:" & vbCrLf & _
                       "- ogólny błąd połączenia internetowego." & vbCrLf & _
                       "- program blokujący dostęp do zasobów sieciowych (np. antywirus, zapora sieciowa...)" & vbCrLf & _
                                    "- nieprawidłowo zainstalowana aplikacja appRennenexSign" & vbCrLf & vbCrLf & _
                       "Aby rozwiązać problem proszę się skontaktować z osobą odpowiedzialną za obsługę informatyczną kancelarii.", aapAplikacja.aapNazwa, MessageBoxButtons.OK, MessageBoxIcon.Error)
                ElseIf blnWynikFirewall AndAlso Not blnWynikKrs Then
                    MessageBox.Show("Wystąpił błąd podczas próby nawiązania połączenia z serwerem systemu Rejestry Notarialne! (" & aapAplikacja.aapKrsWebserwisUrl & ")" & vbCrLf & vbCrLf & _
                              "Brak możliwości nawiązania połączenia może wynikać z:" & vbCrLf & _
                               "- braku połączenia internetowego" & vbCrLf & _
                               "- zablokowanych połączeń wychodzących do serwerów w domenie rejestry-notarialne.pl" & vbCrLf & _
                               "- zablokowanych połączeń wychodzących na port tcp 9001" & vbCrLf & vbCrLf & _
                              "Aby rozwiązać problem proszę się skontaktować z osobą odpowiedzialną za obsługę informatyczną kancelarii.", aapAplikacja.aapNazwa, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If

            End If
        Catch ex As Exception

        End Try
        Me.Cursor = crsOld

    End Sub

    Private Sub btnWylacz_Click(sender As Object, e As EventArgs) Handles btnWylacz.Click

        If Not aapAplikacja.aafKoniecPracy(True) Then
            Return
        End If

        _aapKoniecPracy = True

    End Sub

    Private Sub cbtAktualizacja_Click(sender As Object, e As EventArgs) Handles cbtAktualizacja.Click

        Call aafCheckForUpdateAsync()

    End Sub

    Friend Sub aafCheckForUpdateAsyncResult(ByVal blnUpdate As Boolean) Handles Me.aaeCheckForUpdateResult

        Try

            If Me.InvokeRequired Then
                Try
                    Dim d As New aafCheckForUpdateAsyncResultCallback(AddressOf aafCheckForUpdateAsyncResultKomunikat)
                    Me.Invoke(d, New Object() {blnUpdate})
                Catch ex As Exception

                End Try
                Exit Sub
            End If

            Call aafCheckForUpdateAsyncResultKomunikat(blnUpdate)

        Catch ex As Exception

        End Try

    End Sub

    Private Sub aafCheckForUpdateAsyncResultKomunikat(ByVal blnUpdate As Boolean)

        Try
            If blnUpdate Then
                If MessageBox.Show("Dostępna jest nowa wersja aplikacji appRennenexSign. Czy chcesz rozpocząc proces aktualizacji?", "appRennenexSign", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    Call aapAplikacja.aafUpdate()
                End If
            Else
                MessageBox.Show("Aplikacja appRennenexSign jest w aktualnej wersji.", "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception

        End Try

    End Sub

    Public Sub aafCheckForUpdateAsync()

        Threading.ThreadPool.QueueUserWorkItem(AddressOf aafCheckForUpdate, Nothing)

    End Sub

    Public Function aafCheckForUpdate() As Boolean
        Dim blnResult As Boolean = False
        Try

            Dim urlAktualizacja As String = "http://www.vendor.example/exe/appRennenexSign/appRennenexSign.xml"

            Dim xmlAktualizacjaInfo As New XmlDocument

            xmlAktualizacjaInfo.Load(urlAktualizacja)

            If xmlAktualizacjaInfo.GetElementsByTagName("strAplikacja").Count > 0 Then
                If xmlAktualizacjaInfo.GetElementsByTagName("strAplikacja")(0).InnerText = "appRennenexSign" Then
                    If xmlAktualizacjaInfo.GetElementsByTagName("strWersja").Count > 0 Then
                        If xmlAktualizacjaInfo.GetElementsByTagName("strWersja")(0).InnerText <> aapAplikacja.aapWersja.Replace(".", "") Then
                            RaiseEvent aaeCheckForUpdateResult(True)
                            Return True

                        End If
                    End If
                End If
            End If

            RaiseEvent aaeCheckForUpdateResult(False)

            xmlAktualizacjaInfo = Nothing
        Catch ex As Exception

        End Try

        Return blnResult

    End Function

    Private Function aafServerRenneNexCertificateValidationCallback(ByVal sender As Object, _
                ByVal certificate As X509Certificate, _
                ByVal chain As X509Chain, _
                ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean

        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None

    End Function

    Private Sub frmStart_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged

        If Me.Visible Then
            Me.TopMost = False
        Else
            Me.TopMost = True
        End If

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs)

        Dim xmlWpis As New XmlDocument

        xmlWpis.Load("C:\Praca\weryfikacja\wpis_eurocert3.xml")

        Dim xmlSign As New System.Security.Cryptography.Xml.SignedXml(xmlWpis)
        Dim xmlNodeSign As XmlNodeList = xmlWpis.GetElementsByTagName("Signature")
        xmlSign.LoadXml(xmlNodeSign(0))


        If xmlSign.CheckSignature Then
            MessageBox.Show("Poprawny")
        Else
            MessageBox.Show("Niepoprawny")

        End If

    End Sub

    Private Sub Button1_Click_1(sender As Object, e As EventArgs)

        Try

            Dim strDirPath As String


            strDirPath = IIf(FileIO.SpecialDirectories.ProgramFiles.EndsWith("\"), FileIO.SpecialDirectories.ProgramFiles, FileIO.SpecialDirectories.ProgramFiles & "\") & "appRennenexSign\nss\"
            If Not IO.Directory.Exists(strDirPath) Then
                strDirPath = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)
                If Not strDirPath.EndsWith("\") Then strDirPath = strDirPath & "\"
                strDirPath = strDirPath & "appRennenexSign\nss\"
            End If


            If My.Computer.FileSystem.DirectoryExists(strDirPath) Then

                Try
                    Try
                        Dim di As IO.DirectoryInfo = New IO.DirectoryInfo("C:\Users\")

                        'Obsluga Windows 2
                        For Each diUsersSub As IO.DirectoryInfo In di.GetDirectories()

                            Dim strUserDir As String = diUsersSub.FullName
                            If Not strUserDir.EndsWith("\") Then strUserDir = strUserDir & "\"

                            If My.Computer.FileSystem.DirectoryExists(strUserDir & "AppData\Roaming\Mozilla\Firefox\Profiles\") Then

                                Dim diProfile As IO.DirectoryInfo = New IO.DirectoryInfo(strUserDir & "AppData\Roaming\Mozilla\Firefox\Profiles\")

                                'Obsluga profili FF
                                For Each diProfileSub As IO.DirectoryInfo In diProfile.GetDirectories()

                                    Dim procCertutil As New Diagnostics.Process()
                                    Dim startpi As New Diagnostics.ProcessStartInfo(strDirPath & "certutil.exe", "-A -n ""Rejestry Notarialne"" -t ""CT,C,C"" -i """ & strDirPath & "ca.crt"" -d ""sql:" & diProfileSub.FullName & """")
                                    startpi.WindowStyle = ProcessWindowStyle.Hidden
                                    startpi.UseShellExecute = True
                                    startpi.RedirectStandardError = False
                                    startpi.Verb = "runas"
                                    procCertutil.StartInfo = startpi
                                    procCertutil.Start()
                                    procCertutil.WaitForExit()

                                    Dim procCertutil2 As New Diagnostics.Process()
                                    Dim startpi2 As New Diagnostics.ProcessStartInfo(strDirPath & "certutil.exe", "-A -n ""localhost"" -t ""P,P,P"" -i """ & strDirPath & "cert.der"" -d ""sql:" & diProfileSub.FullName & """")
                                    startpi2.WindowStyle = ProcessWindowStyle.Hidden
                                    startpi2.UseShellExecute = True
                                    startpi2.RedirectStandardError = False
                                    startpi2.Verb = "runas"
                                    procCertutil2.StartInfo = startpi2
                                    procCertutil2.Start()
                                    procCertutil2.WaitForExit()

                                Next

                            End If

                        Next


                        Dim dtmCzasZak As DateTime = DateTime.Now.AddMilliseconds(3000)
                        Do
                        Loop Until DateTime.Now >= dtmCzasZak


                    Catch ex As Exception

                    End Try
                Finally
                    My.Computer.FileSystem.DeleteDirectory(strDirPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                End Try

            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Public Delegate Sub aafCheckForUpdateAsyncResultCallback(ByVal blnUpdate As Boolean)

End Class
