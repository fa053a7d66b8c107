Imports Microsoft.Win32
Imports System.IO
Imports System.Management
Public Class clsAplikacja

    Private ReadOnly _ID As Integer = 1002
    ''' <summary>
    ''' Application name used as the main window title and as the caption of tooltips and warning
    ''' boxes. aafCheckForUpdate compares the update file against its own literal, not against this
    ''' field.
    ''' </summary>
    Private ReadOnly _aapNazwa As String = "appRennenexSign"
    ''' <summary>
    ''' Version string shown in the post-update tooltip. aafCheckForUpdate compares it, with its
    ''' dots removed, against the version in the update XML.
    ''' </summary>
    Private ReadOnly _aapWersja As String = "2024.04.16"
    ''' <summary>
    ''' aafCheckFirewallKrsSoap fetches this address with "?wsdl" appended to confirm that the
    ''' remote web service is reachable.
    ''' </summary>
    Private ReadOnly _aapKrsWebserwisUrl As String = "https://registry-service.example:9001/ws/wsNotariat"
    ''' <summary>
    ''' aafKonfiguracjaPoprawna requires this domain to appear in the hosts file. It is already
    ''' lowercase, so matching it against the lowercased file text is case-insensitive.
    ''' </summary>
    Private ReadOnly _aapAplikacjaDomena As String = "sign.registry-service.example"
    

    ''' <summary>
    ''' Created in aafInit on each pass through the startup state, and disposed in aafInit's Finally
    ''' block so the tray icon goes away however the loop ends.
    ''' </summary>
    Friend WithEvents _aapTray As clsTray = Nothing
    Private WithEvents _aapOknoGlowne As frmStart = Nothing
    ''' <summary>
    ''' Drives the state loop in aafInit: Start, then UruchomienieProgramu, then
    ''' ZakonczenieProgramu, which ends the loop.
    ''' </summary>
    Private _aapStan As enuUruchomienieStan = enuUruchomienieStan.Start
    Private _aapCertyfikatyNadrzedne As New clsCertyfikatyNadrzedne
    Friend aapSoapRozmiarMax As Long = 5000000
    Friend aapDokNotarialnyRozmiarMin As Long = 1000
    ' Timer kontrolujący niezbędne parametry uruchomieniowe aplikacji i inicjujący pierwszy update
    Private WithEvents _aapTimerTest As New System.Windows.Forms.Timer
    ' Timer kontrolujący update co godzinę
    Private WithEvents _aapTimerUpdate As New System.Windows.Forms.Timer
    ' Timer kontrolujący utrzymywanie połączenia funkcją NOOP
    Private WithEvents _aapTimerNoop As New System.Windows.Forms.Timer
    ' Zmienna używana do oznaczania że dany komunikat lub funkcjonalność 
    Friend aapKomunikatVisible As Boolean = False
#Region "Zdarzenia"
    Friend Event aaeCheckForUpdateResult(blnAktualizacjaDostepna As Boolean)
    Public Event aaeCheckFirewallFailed()
#End Region

#Region "Właściwości"

    Friend ReadOnly Property ID As Integer
        Get
            Return _ID
        End Get
    End Property
    Friend ReadOnly Property aapNazwa As String
        Get
            Return _aapNazwa
        End Get
    End Property
    Friend ReadOnly Property aapWersja As String
        Get
            Return _aapWersja
        End Get
    End Property
    Friend ReadOnly Property aapKrsWebserwisUrl As String
        Get
            Return _aapKrsWebserwisUrl
        End Get
    End Property
    Friend ReadOnly Property aapAplikacjaDomena As String
        Get
            Return _aapAplikacjaDomena
        End Get
    End Property
    Friend ReadOnly Property aapTray As clsTray
        Get
            Return _aapTray
        End Get
    End Property
    Friend ReadOnly Property aapOknoGlowne As frmStart
        Get
            Return _aapOknoGlowne
        End Get
    End Property
    Friend ReadOnly Property aapStan As enuUruchomienieStan
        Get
            Return _aapStan
        End Get
    End Property
    Friend ReadOnly Property aapCertyfikatyNadrzedne As clsCertyfikatyNadrzedne
        Get
            Return _aapCertyfikatyNadrzedne
        End Get
    End Property

    ''' <summary>
    ''' Builds the machine key store folder path with a trailing backslash, so callers can append a
    ''' file name directly. For example, a common data folder of C:\ProgramData yields
    ''' C:\ProgramData\Microsoft\Crypto\RSA\MachineKeys\.
    ''' </summary>
    Friend ReadOnly Property aapMachinekeysLocation As String
        Get
            ' Ścieżka do Machinekeys
            Dim strMachinekeys As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            If Not strMachinekeys.EndsWith("\") Then strMachinekeys = strMachinekeys & "\"
            strMachinekeys = strMachinekeys & "Microsoft\Crypto\RSA\MachineKeys\"

            Return strMachinekeys
        End Get
    End Property

#End Region

#Region "Tryby Uruchomienia"
    Friend Enum enuUruchomienieStan
        Start
        ZakonczenieProgramu
        UruchomienieProgramu
    End Enum
#End Region
    ''' <summary>
    ''' Runs the whole application lifetime. It creates the tray and main window, shows a start
    ''' tooltip and swaps in a staged updater file. It repairs the configuration if needed and arms
    ''' the one-shot test timer, then blocks in Application.Run until the message loop ends.
    ''' </summary>
    Friend Sub aafInit()
        Try
            _aapStan = enuUruchomienieStan.Start

            ' The first startup check fires 300000 ms (5 minutes) after launch. The keep-alive
            ' interval is 30000 ms (30 seconds).
            _aapTimerTest.Interval = 300000
            _aapTimerNoop.Interval = 30000

            ' The loop only advances through the enum states. UruchomienieProgramu runs once, and
            ' when Application.Run returns the state becomes ZakonczenieProgramu, which exits the
            ' loop.
            Do While True
                Select Case _aapStan
                    Case enuUruchomienieStan.ZakonczenieProgramu
                        Exit Do
                    Case enuUruchomienieStan.Start
                        _aapStan = enuUruchomienieStan.UruchomienieProgramu
                    Case enuUruchomienieStan.UruchomienieProgramu
                        _aapTray = New clsTray
                        _aapOknoGlowne = New frmStart
                        _aapOknoGlowne.FormBorderStyle = FormBorderStyle.FixedSingle
                        _aapOknoGlowne.Text = _aapNazwa
                        ' The main window is kept out of the taskbar.
                        _aapOknoGlowne.ShowInTaskbar = False

                        ' Tooltip o uruchomieniu aplikacji
                        Dim strArguments As String() = System.Environment.GetCommandLineArgs
                        ' Element 0 is the executable path, so a count above 1 means real
                        ' arguments were passed. "-u" anywhere in the list shows the
                        ' updated-version tooltip, and any other argument list shows no tooltip at
                        ' all.
                        If strArguments.Count > 1 Then
                            For intArgC As Integer = 0 To strArguments.Count - 1
                                Select Case strArguments(intArgC)
                                    Case "-u"
                                        _aapTray.aafShowTooltip(ToolTipIcon.Info, aapAplikacja.aapNazwa, "Aplikacja została zaktualizowana do wersji " & aapWersja, 6000)
                                End Select
                            Next
                        Else
                            ' With no arguments, the ready tooltip is shown for 6000 ms.
                            _aapTray.aafShowTooltip(ToolTipIcon.Info, aapAplikacja.aapNazwa, "Komponent podpisu elektronicznego jest gotowy do użycia.", 6000)
                        End If

                        ' Sprawdzenie i usunięcie appRennenexSignUpdate.exe jeżeli istnieje plik _appRennenexSignUpdate.exe
                        Try
                            ' If an underscore-prefixed copy of the updater executable sits next
                            ' to the current updater, the old file is deleted and the copy is
                            ' renamed into its place. Both files must be present; any I/O error is
                            ' swallowed so startup continues.
                            Dim fiAplikacja As FileInfo = Nothing
                            Dim fiAktualizacja As FileInfo = Nothing
                            Dim diAplikacja As New DirectoryInfo(My.Application.Info.DirectoryPath)
                            For intFileC As Integer = 0 To diAplikacja.GetFiles.Count - 1
                                Dim fiItem As FileInfo = diAplikacja.GetFiles()(intFileC)
                                If fiItem.Name.ToUpper = "_appRennenexSignUpdate.exe".ToUpper Then
                                    fiAktualizacja = fiItem
                                ElseIf fiItem.Name.ToUpper = "appRennenexSignUpdate.exe".ToUpper Then
                                    fiAplikacja = fiItem
                                End If
                            Next
                            If Not IsNothing(fiAplikacja) AndAlso Not IsNothing(fiAktualizacja) Then
                                Dim strFolder As String = fiAplikacja.DirectoryName
                                fiAplikacja.Delete()
                                fiAktualizacja.MoveTo(strFolder & "\appRennenexSignUpdate.exe")
                            End If
                        Catch ex As Exception

                        End Try

                        ' Sprawdzenie poprawności konfiguracji
                        If Not aafKonfiguracjaPoprawna() Then aafKonfiguracjaUpdate()

                        ' Zdefinioanie timerów kontrolnych
                        _aapTimerTest.Start()

                        ' DoEvents flushes pending messages, such as the tooltip, before
                        ' Application.Run. Application.Run starts a message loop with no form, so
                        ' it returns only after Application.Exit; the Windows Forms timers tick on
                        ' this thread.
                        Application.DoEvents()
                        Application.Run()

                        _aapStan = enuUruchomienieStan.ZakonczenieProgramu
                End Select
            Loop

        Catch ex As Exception
            ' Any startup exception is shown as a message box and ends aafInit. The Finally block
            ' below still disposes the tray.
            MessageBox.Show(ex.Message, "BŁĄD", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        Finally
            ' Checks the shared aapAplikacja instance and its tray rather than this instance's
            ' field.
            If Not IsNothing(aapAplikacja) AndAlso Not IsNothing(aapAplikacja.aapTray) Then aapAplikacja.aapTray.dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Asks the user through a dialog and, only on OK, launches the configuration executable from
    ''' the application folder. It does not wait for that process, and launch errors are swallowed.
    ''' </summary>
    Private Sub aafKonfiguracjaUpdate()
        Try
            Dim frmKonf As New frmKonfiguracjaUpdateKomunikat
            If frmKonf.ShowDialog = DialogResult.OK Then
                Dim procKonfig = New Process
                ' IIf adds a trailing backslash only when the application folder path lacks one,
                ' so the file name is joined correctly either way.
                Dim piKonfig As New ProcessStartInfo(IIf(My.Application.Info.DirectoryPath.EndsWith("\"), My.Application.Info.DirectoryPath, My.Application.Info.DirectoryPath & "\") & "appRennenexSignKonfig.exe")
                piKonfig.WindowStyle = ProcessWindowStyle.Hidden
                ' Shell execution is used, which is why standard error redirection stays off; .NET
                ' rejects redirection when UseShellExecute is True.
                piKonfig.UseShellExecute = True
                piKonfig.RedirectStandardError = False
                procKonfig.StartInfo = piKonfig
                procKonfig.Start()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when all three checks pass. The .NET Security registry value
    ''' SignedXmlAllowDetachedSignature must be "1", and the policy value ChromeRootStoreEnabled
    ''' must be "0". A missing key or value fails those two checks. A missing hosts file counts as a
    ''' pass, because blnHostsPoprawny starts True.
    ''' </summary>
    Private Function aafKonfiguracjaPoprawna() As Boolean
        Dim blnKonfiguracjaPoprawna As Boolean = False
        Dim blnDotNetPoprawny As Boolean = False
        Dim blnChromeRootStorePoprawny As Boolean = False
        Dim blnHostsPoprawny As Boolean = True

        ' Sprawdzenie .NET Security ustawień Rejestru
        Dim DotNetSecurity As Microsoft.Win32.RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\.NETFramework\Security", False)
        If Not IsNothing(DotNetSecurity) Then
            Dim value = DotNetSecurity.GetValue("SignedXmlAllowDetachedSignature")
            If Not IsNothing(value) AndAlso value.ToString = "1" Then blnDotNetPoprawny = True
        End If


        ' Sprawdzenie ustawie Chrome
        Dim ChromeGoogle As Microsoft.Win32.RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Policies\Google\Chrome", False)
        If Not IsNothing(ChromeGoogle) Then
            Dim value = ChromeGoogle.GetValue("ChromeRootStoreEnabled")
            If Not IsNothing(value) AndAlso value.ToString = "0" Then blnChromeRootStorePoprawny = True
        End If

        ' Sprawdzenie hosts
        Dim hostsPath As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "drivers\etc\hosts")
        If System.IO.File.Exists(hostsPath) Then
            Dim content As String = System.IO.File.ReadAllText(hostsPath)
            ' The file text is lowercased before the search, so an entry in any letter case is
            ' accepted.
            If Not content.ToLower.Contains(aapAplikacjaDomena) Then blnHostsPoprawny = False
        End If

        ' Na ostatnie przygotowanie wyniku
        If blnDotNetPoprawny Then
            If blnChromeRootStorePoprawny Then
                If blnHostsPoprawny Then
                    blnKonfiguracjaPoprawna = True
                End If
            End If
        End If

        Return blnKonfiguracjaPoprawna
    End Function
    ''' <summary>
    ''' With blnKomunikat True, the user is asked to confirm; False closes without asking. On
    ''' closing, it flags the main window and terminates the process with exit code 0, so a caller
    ''' receives the return value only when the user answers No (False).
    ''' </summary>
    Friend Function aafKoniecPracy(blnKomunikat As Boolean) As Boolean
        Dim blnZamknijAplikacja As Boolean = False
        If blnKomunikat Then
            If MessageBox.Show("Czy na pewno chcesz zakończyć program?" & vbCrLf & vbCrLf & "Po zamknięciu aplikacji appRennenexSign nie będzie możliwe składanie podpisu elektronicznego w usługach Krajowej Rady Notarialnej.", "Zakończ", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                blnZamknijAplikacja = True
            Else
                blnZamknijAplikacja = False
            End If
        Else
            blnZamknijAplikacja = True
        End If

        aafKoniecPracy = blnZamknijAplikacja

        If blnZamknijAplikacja Then
            If Not IsNothing(aapAplikacja.aapOknoGlowne) Then aapAplikacja.aapOknoGlowne.aapKoniecPracy = True
            Application.Exit()
            System.Environment.Exit(0)
        End If
    End Function

    ''' <summary>
    ''' Runs once: it queues the firewall check on a pool thread, then stops and disposes the test
    ''' timer. It checks for updates on the UI thread and arms the recurring update timer with
    ''' aapUpdateInterval. aafCheckForUpdate returns its initial False, so an update is started from
    ''' inside that function rather than from this branch.
    ''' </summary>
    Private Sub aafTimerTick(sender As Object, e As EventArgs) Handles _aapTimerTest.Tick
        Try
            aafCheckFirewallAsync()
            _aapTimerTest.Stop()
            _aapTimerTest.Dispose()
            If aafCheckForUpdate() Then
                aafUpdate()
            End If
            _aapTimerUpdate.Interval = aapUpdateInterval
            _aapTimerUpdate.Start()
        Catch ex As Exception
            ' Errors are passed to aafBlad tagged with this method name.
            aafBlad(ex, 0, "modAplikacja", "aafTimerTick")
        End Try
    End Sub
    ''' <summary>
    ''' Starts the updater executable from the application folder, hidden and without waiting for
    ''' it, then ends this process with exit code 0. Errors from either step go to aafBlad.
    ''' </summary>
    Friend Sub aafUpdate()
        Try
            Try
                Dim procUpdate = New Process
                Dim piUpdate As New ProcessStartInfo(IIf(My.Application.Info.DirectoryPath.EndsWith("\"), My.Application.Info.DirectoryPath, My.Application.Info.DirectoryPath & "\") & "appRennenexSignUpdate.exe")
                piUpdate.WindowStyle = ProcessWindowStyle.Hidden
                piUpdate.UseShellExecute = True
                piUpdate.RedirectStandardError = False
                procUpdate.StartInfo = piUpdate
                procUpdate.Start()

                Environment.Exit(0)
                Application.Exit()
            Catch ex As Exception
                aafBlad(ex, 0, "modAplikacja", "aafUpdate")
            End Try
        Catch ex As Exception
            aafBlad(ex, 0, "modAplikacja", "aafUpdate")
        End Try
    End Sub
    ''' <summary>
    ''' The recurring check is queued on the thread pool so that downloading the update XML does not
    ''' block the UI thread. If an update is found, aafUpdate then runs on that pool thread.
    ''' </summary>
    Private Sub aafTimerUpdateTick(sender As Object, e As EventArgs) Handles _aapTimerUpdate.Tick
        Try
            aafCheckForUpdateAsync()
        Catch ex As Exception
            aafBlad(ex, 0, "modAplikacja", "aafCheckForUpdate")
        End Try
    End Sub

    ''' <summary>
    ''' Fire-and-forget: the integer result of aafUsersLoggedCount is discarded. The warning box it
    ''' may show runs on the pool thread.
    ''' </summary>
    Friend Sub aafUsersLoggedThread()
        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf aafUsersLoggedCount)
    End Sub
    ''' <summary>
    ''' Lists interactive logon sessions through WMI, collects the distinct FullName of each
    ''' session's user, and shows an error box when more than one distinct user is found. The
    ''' returned value is the initial 1. WMI failures are swallowed and show nothing.
    ''' </summary>
    Friend Function aafUsersLoggedCount() As Integer
        Dim intUsersLogged As Integer = 1
        Try
            ' Definiowanie warunku systemu
            Dim LogonType As Integer = 2
            ' LogonType 2 is the interactive logon type in Win32_LogonSession, so service and
            ' network sessions are excluded.
            Dim strQuery As String = "SELECT * FROM Win32_LogonSession WHERE LogonType = " & LogonType
            Dim objMoSs As ManagementObjectSearcher = New ManagementObjectSearcher(strQuery)

            ' Przygotowanie listy zalogowanych użytkowników
            Dim arUsers As New ArrayList

            ' Pobranie aktualnie zalogowanych użytkownikow
            Using colWMILogonSessions As ManagementObjectCollection.ManagementObjectEnumerator = objMoSs.Get().GetEnumerator()
                Do While colWMILogonSessions.MoveNext()
                    Dim strID As String = colWMILogonSessions.Current.Properties("LogonID").Value.ToString()
                    ' Follows the Win32_LoggedOnUser association from the session to its account.
                    ' Role=Dependent selects the account side of that link.
                    Dim strQueryUsers As String = "ASSOCIATORS OF {Win32_LogonSession.LogonId=" & strID & "} WHERE AssocClass=Win32_LoggedOnUser Role=Dependent"
                    Dim objMoSsUsers As ManagementObjectSearcher = New ManagementObjectSearcher(strQueryUsers)
                    Using colWMILoggedOnUsers As ManagementObjectCollection.ManagementObjectEnumerator = objMoSsUsers.Get().GetEnumerator()
                        Do While colWMILoggedOnUsers.MoveNext()
                            Dim strName As String = colWMILoggedOnUsers.Current.Properties("FullName").Value.ToString
                            ' Duplicates are skipped, so one user with two sessions counts once.
                            ' Sessions for users A, A and B give a list of two names, which
                            ' triggers the warning.
                            If Not arUsers.Contains(strName) Then arUsers.Add(strName)
                        Loop
                    End Using
                Loop
            End Using

            If arUsers.Count > 1 Then
                MessageBox.Show("W systemie Windows zalogowanych jest więcej niż 1 użytkownik." & " Dla poprawnej pracy programu appRennenexSign należy wylogować pozostałe sesje z systemu Windows.", "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        Catch ex As Exception

        End Try
        Return intUsersLogged
    End Function

    ''' <summary>
    ''' Queues aafCheckForUpdate on the thread pool; its Boolean result is discarded.
    ''' </summary>
    Public Sub aafCheckForUpdateAsync()
        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf aafCheckForUpdate)
    End Sub
    ''' <summary>
    ''' Downloads the update XML and checks that the first strAplikacja element names this
    ''' application. It compares the first strWersja element with aapWersja after removing the dots,
    ''' so a version written 1.2.3 compares as 123. Any difference, older or newer, calls aafUpdate,
    ''' which ends the process. Download or parse errors are swallowed.
    ''' </summary>
    Public Function aafCheckForUpdate() As Boolean
        Dim blnUpdateAvailable As Boolean = False
        Try
            Dim xmlUpdate As String = "http://updates.software-vendor.example/exe/appRennenexSign/appRennenexSign.xml"
            Dim xmlDocumentUpdate As New Xml.XmlDocument()
            xmlDocumentUpdate.Load(xmlUpdate)
            If xmlDocumentUpdate.GetElementsByTagName("strAplikacja").Count > 0 Then
                If xmlDocumentUpdate.GetElementsByTagName("strAplikacja")(0).InnerText = "appRennenexSign" Then
                    If xmlDocumentUpdate.GetElementsByTagName("strWersja").Count > 0 Then
                        If Not xmlDocumentUpdate.GetElementsByTagName("strWersja")(0).InnerText = aapAplikacja.aapWersja.Replace(".", "") Then aafUpdate()
                    End If
                End If
            End If
            xmlDocumentUpdate = Nothing
        Catch ex As Exception

        End Try
        Return blnUpdateAvailable

    End Function
    ''' <summary>
    ''' Queues a firewall check on the thread pool with the warning box allowed.
    ''' </summary>
    Public Sub aafCheckFirewallAsync()
        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf aafCheckFirewallCall)
    End Sub
    Private Sub aafCheckFirewallCall()
        aafCheckFirewall(True)
    End Sub
    ''' <summary>
    ''' Tests write access to the machine key folder by deleting any old test file, writing a new
    ''' one, checking that it exists and deleting it again. The result is True when the file existed
    ''' after the write, even if the final delete fails. Write and delete failures are shown in
    ''' message boxes rather than thrown.
    ''' </summary>
    Friend Function aafCheckMachinekeysPrzywilej() As Boolean
        Dim blnPrzywilej As Boolean = False
        Dim strMachinekeysTestPath As String = aapMachinekeysLocation & "rennenex-test.txt"
        Try
            ' usunięcie pliku testowego jeżeli istnieje
            If File.Exists(strMachinekeysTestPath) Then
                File.Delete(strMachinekeysTestPath)
            End If

            ' utworzenie pliku testowego
            Try
                File.WriteAllText(strMachinekeysTestPath, "test")
            Catch ex As Exception
                MessageBox.Show("Wystąpił błąd podczas zapisywania pliku: " & ex.Message)
            End Try

            ' sprawdzenie prawidłowości utworzenia pliku testowego
            If File.Exists(strMachinekeysTestPath) Then
                blnPrzywilej = True
            End If

            ' usunięcie pliku testowego
            Try
                If File.Exists(strMachinekeysTestPath) Then
                    File.Delete(strMachinekeysTestPath)
                End If
            Catch ex As Exception
                MessageBox.Show("Wystąpił błąd podczas usuwania pliku: " & ex.Message)
                If Not IsNothing(ex.InnerException) Then MessageBox.Show(ex.InnerException.Message)
            End Try

        Catch ex As Exception
            blnPrzywilej = False
        End Try
        Return blnPrzywilej
    End Function
    ''' <summary>
    ''' Proceeds only if at least one of the three ping addresses from settings answers. It then
    ''' sends a WebSocket upgrade request to the local service on port 9100 over TLS 1.2. The check
    ''' succeeds only on 101 Switching Protocols; any other status, or an exception, leaves it
    ''' False. When blnThread is True, a failure shows the warning box.
    ''' </summary>
    Friend Function aafCheckFirewall(blnThread As Boolean) As Boolean
        Dim blnFirewall As Boolean = False
        Try
            If My.Computer.Network.Ping(My.Settings.aapPingAdres1) OrElse My.Computer.Network.Ping(My.Settings.aapPingAdres2) OrElse My.Computer.Network.Ping(My.Settings.aapPingAdres3) Then
                Dim request As System.Net.HttpWebRequest
                Dim response As System.Net.HttpWebResponse = Nothing
                Dim address As String
                ' Both settings are process-wide on ServicePointManager, so they apply to every
                ' later HttpWebRequest in the process. Each network method sets the same values
                ' again before its own request.
                System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf aafServerRenneNexCertificateValidationCallback
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

                ' Podstawowa Weryfikacja działania zapory sieciowej klienta Rennenex na porcie 9100
                address = "https://127.0.0.1:9100"
                request = System.Net.WebRequest.Create(address)

                request.Credentials = System.Net.CredentialCache.DefaultCredentials
                request.Method = "GET"

                request.Headers.Add("Upgrade: websocket")
                ' The fixed handshake key is sent as given; the response is judged only by its
                ' status code.
                request.Headers.Add("Sec-WebSocket-Key: dGhlIHNhbXBsZSBub25jZQ==")
                request.Headers.Add("Sec-WebSocket-Version: 13")
                request.Headers.Add("Application: test")

                request.ContentLength = 0

                response = request.GetResponse

                If response.StatusCode = System.Net.HttpStatusCode.SwitchingProtocols Then
                    blnFirewall = True
                End If

                ' Abort tears down the request's connection once the status has been read.
                request.Abort()
            End If
        Catch ex As Exception

        End Try

            If Not blnFirewall Then
                ' The box is shown only for threaded calls; a synchronous caller gets just the
                ' False result.
                If blnThread AndAlso Not aapKomunikatVisible Then
                    aapKomunikatVisible = True
                    MessageBox.Show("Wystąpił błąd podczas próby nawiązania połączenia internetowego!" & vbCrLf & vbCrLf &
                                    "Brak łączności sieciowej komponentu appRennenexSign może oznaczać problemy ze składaniem podpisu elektronicznego w serwisach Krajowej Rady Notarialnej." & vbCrLf & vbCrLf &
                                    "Do najczęstszych przyczyn wystąpienia tego błądu należą:" & vbCrLf &
                                    "- ogólny błąd połączenia internetowego." & vbCrLf &
                                    "- program blokujący dostęp do zasobów sieciowych (np. antywirus, zapora sieciowa...)" & vbCrLf &
                                    "- nieprawidłowo zainstalowana aplikacja appRennenexSign" & vbCrLf & vbCrLf &
                                    "Aby rozwiązać problem proszę się skontaktować z osobą odpowiedzialną za obsługę informatyczną kancelarii.", aapAplikacja.aapNazwa, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    aapKomunikatVisible = False
                End If
            End If
        Return blnFirewall
    End Function
    ''' <summary>
    ''' Calls aafPortKnock for six ports on the registry host, in this fixed order, before fetching
    ''' the web service WSDL over TLS 1.2. It returns True only if the WSDL parses and its root
    ''' element is named "wsdl:definitions". Any exception returns False.
    ''' </summary>
    Friend Function aafCheckFirewallKrsSoap()
        Dim blnFirewall As Boolean = False
        Try
            Dim soap As New clsSOAP
            soap.aafPortKnock("registry-service.example", 1631, "")
            soap.aafPortKnock("registry-service.example", 56781, "")
            soap.aafPortKnock("registry-service.example", 46421, "")
            soap.aafPortKnock("registry-service.example", 22134, "")
            soap.aafPortKnock("registry-service.example", 16273, "")
            soap.aafPortKnock("registry-service.example", 32916, "")


            Dim request As System.Net.HttpWebRequest
            Dim response As System.Net.HttpWebResponse = Nothing
            Dim reader As StreamReader
            Dim address As String
            Dim data As String
            System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf aafServerRenneNexCertificateValidationCallback
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12


            ' Weryfikacja połączenia do Webserwisu Krajowej Rady Notarialnej
            address = _aapKrsWebserwisUrl & "?wsdl"
            request = System.Net.WebRequest.Create(address)

            request.Credentials = System.Net.CredentialCache.DefaultCredentials
            request.Method = "GET"

            request.Headers.Add("Application: test")

            request.ContentLength = 0

            response = request.GetResponse
            Dim strStatus As String = response.StatusDescription

            Dim receiveStream As IO.Stream = response.GetResponseStream()
            reader = New StreamReader(receiveStream)
            data = reader.ReadToEnd
            reader.Close()
            receiveStream.Close()
            response.Close()

            Dim xmlKoperta As New System.Xml.XmlDocument
            xmlKoperta.LoadXml(data)

            ' The comparison includes the prefix, so a WSDL whose root is named plain
            ' "definitions" counts as a failure.
            If xmlKoperta.DocumentElement.Name.Trim = "wsdl:definitions" Then
                blnFirewall = True
            End If

        Catch ex As Exception
        End Try
        Return blnFirewall
    End Function
    Private Function aafServerRenneNexCertificateValidationCallback(sender As Object, certificate As Security.Cryptography.X509Certificates.X509Certificate, chain As Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        If sslPolicyErrors = System.Net.Security.SslPolicyErrors.None Then Return True
        ' Lokalne gniazdo podpisu (127.0.0.1) używa własnego certyfikatu
        Dim request As System.Net.HttpWebRequest = TryCast(sender, System.Net.HttpWebRequest)
        If Not IsNothing(request) AndAlso Not IsNothing(request.RequestUri) AndAlso request.RequestUri.IsLoopback Then Return True
        Return False
    End Function

    ' --- Pomiar czasu, miliseundy ---
    Dim lngStart As Long
    ''' <summary>
    ''' A call with True stores the start time in the shared lngStart field and returns 0. A call
    ''' with False returns the milliseconds elapsed since then: ticks are 100 ns, so 25,000,000
    ''' ticks divided by 10000 gives 2500. Because lngStart is shared, a new start call overwrites
    ''' any measurement in progress.
    ''' </summary>
    Friend Function aafMeasureTime(blnStart As Boolean, strOpis As String) As Decimal
        Dim decCzas As Decimal = 0
        If blnStart Then
            lngStart = DateTime.Now.Ticks
        Else
            decCzas = (DateTime.Now.Ticks - lngStart) / 10000
        End If
        aafMeasureTime = decCzas
    End Function

    ''' <summary>
    ''' Keeps pumping window messages until the deadline passes, so the UI stays responsive while
    ''' this method waits. A value of 500 returns after about 500 ms; zero or a negative value
    ''' returns at once.
    ''' </summary>
    Friend Sub aafWait(lngInterwal As Long)
        Dim msEnd As DateTime = DateTime.Now.AddMilliseconds(lngInterwal)
        Do While (DateTime.Compare(DateTime.Now, msEnd) < 0)
            Application.DoEvents()
        Loop
    End Sub

    ''' <summary>
    ''' Creates the file if it is missing, then appends the text exactly as given. No newline is
    ''' added, so callers must supply their own separators.
    ''' </summary>
    Friend Sub aafWriteToFile(strFileName As String, strDane As String)
        If Not File.Exists(strFileName) Then
            Dim fs As FileStream = File.Create(strFileName)
            fs.Close()
        End If
        Dim sw As StreamWriter = File.AppendText(strFileName)
        sw.Write(strDane)
        sw.Close()

    End Sub

    ''' <summary>
    ''' Sends the same WebSocket upgrade request to the local service on port 9100 as
    ''' aafCheckFirewall, but ignores the status and swallows every error. It only exercises the
    ''' connection on each tick.
    ''' </summary>
    Private Sub _aapTimerNoop_Tick(sender As Object, e As EventArgs) Handles _aapTimerNoop.Tick
        Try
            Dim request As System.Net.HttpWebRequest
            Dim response As System.Net.HttpWebResponse = Nothing
            Dim address As String
            System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf aafServerRenneNexCertificateValidationCallback
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

            ' Wywołanie połączenia web socket na porcie 9100, żeby było ono aktywne
            address = "https://127.0.0.1:9100"
            request = System.Net.WebRequest.Create(address)

            request.Credentials = System.Net.CredentialCache.DefaultCredentials
            request.Method = "GET"

            request.Headers.Add("Upgrade: websocket")
            request.Headers.Add("Sec-WebSocket-Key: dGhlIHNhbXBsZSBub25jZQ==")
            request.Headers.Add("Sec-WebSocket-Version: 13")
            request.Headers.Add("Application: test")

            request.ContentLength = 0

            response = request.GetResponse
            Dim enmResult = response.StatusCode
            request.Abort()

        Catch ex As Exception

        End Try
    End Sub


End Class
