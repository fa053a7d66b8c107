Imports System.Reflection
Imports System.Threading
Imports Microsoft.Win32

''' <summary>frmStart's Test and Aktualizacja, the timers' checks, the start's configuration check.</summary>
<Collection("Program"), CloseForms>
Public Class DiagnosticsTests
    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
    Private Const Polaczenie As String = "Wystąpił błąd podczas próby nawiązania połączenia internetowego!"

    Public Sub New(program As ProgramFixture)
    End Sub

    ''' <summary>frmStart, shown as the tray menu's Przywróć shows it, on the program's thread (the tray icon's).</summary>
    Private Shared Function ShowStart() As frmStart
        ProgramFixture.TrayWindow().Invoke(New Action(Sub() aapAplikacja.aapTray.mnuMenuClick(New ToolStripMenuItem() With {.Name = "Przywroc"}, EventArgs.Empty)))
        Return ProgramFixture.WaitForForm(Of frmStart)(10000)
    End Function

    ''' <summary>The message boxes showing (Mono's MessageBoxForm) whose text holds part.</summary>
    Private Shared Function Boxes(part As String) As Form()
        Return ProgramFixture.OpenForms().Where(Function(f) f.Visible AndAlso f.GetType().Name = "MessageBoxForm" AndAlso
            CStr(f.GetType().GetField("msgbox_text", Hidden).GetValue(f)).Contains(part)).ToArray()
    End Function

    ''' <summary>Waits for the message box whose text holds part and answers it.</summary>
    Private Shared Sub Answer(part As String, result As DialogResult)
        Dim box As Form = Nothing
        Assert.True(ProgramFixture.WaitUntil(Function()
                                                  box = Boxes(part).FirstOrDefault()
                                                  Return box IsNot Nothing
                                              End Function, 20000), "no message: " & part)
        ' Mono's buttons carry no DialogResult: their texts are its names.
        Dim button As Button = CType(box.GetType().GetField("buttons", Hidden).GetValue(box), Button()).
            First(Function(b) b IsNot Nothing AndAlso b.Text.Replace("&", "") = result.ToString())
        box.BeginInvoke(New Action(Sub() button.PerformClick()))
        Assert.True(ProgramFixture.WaitUntil(Function() Not box.Visible, 5000))
    End Sub

    ''' <summary>Runs the action while nothing answers on 127.0.0.1:9100 (the WebSocket's loop ended), then starts the WebSocket again as Main does.</summary>
    Private Shared Sub WithoutWebSocket(action As Action)
        Dim koniec As FieldInfo = GetType(clsWebSocket).GetField("_aapKoniec", Hidden)
        koniec.SetValue(aapWebSocket, True)
        Try
            Assert.True(threadWebSocket.Join(10000))
            action()
        Finally
            koniec.SetValue(aapWebSocket, False)
            threadWebSocket = New Thread(AddressOf aapWebSocket.aafStart) With {.IsBackground = True}
            threadWebSocket.SetApartmentState(ApartmentState.STA)
            threadWebSocket.Start()
            Assert.True(ProgramFixture.WaitUntil(AddressOf ProgramFixture.PortOpen, 10000))
        End Try
    End Sub

    ''' <summary>The five-minute timer's tick, on the program's thread; returns when it has run.</summary>
    Private Shared Sub TimerTick(start As frmStart)
        Dim tick As MethodInfo = GetType(clsAplikacja).GetMethod("aafTimerTick", Hidden)
        start.Invoke(New Action(Sub() tick.Invoke(aapAplikacja, {Nothing, EventArgs.Empty})))
    End Sub

    <Fact>
    Public Sub Test_ReportsTheRegistryOrTheConnection()
        Dim start As frmStart = ShowStart()
        ' MachineKeys writable, the ping, the WebSocket's test handshake and the registry's WSDL answer.
        Dim certs As String = IO.Path.Combine(Environment.GetEnvironmentVariable("HOME"), ".cache/appRennenexSign-certs")
        Using New RegistryService(IO.Path.Combine(certs, "registry.pfx"), "test", IO.Path.GetTempPath())
            ProgramFixture.Click(start, "cbtTest")
            Answer("Aplikacja pracuje poprawnie.", DialogResult.OK)
        End Using
        ' The registry's service stopped: its message.
        ProgramFixture.Click(start, "cbtTest")
        Answer("serwerem systemu Rejestry Notarialne", DialogResult.OK)

        WithoutWebSocket(
            Sub()
                ProgramFixture.Click(start, "cbtTest")
                Answer(Polaczenie, DialogResult.OK)
                ' The five-minute timer's check (on a worker thread) tells it too, once: answered, the check ends.
                Dim check As Task(Of Boolean) = Task.Run(Function() aapAplikacja.aafCheckFirewall(True))
                Answer(Polaczenie, DialogResult.OK)
                Assert.True(check.Wait(20000))
                Assert.Empty(Boxes(Polaczenie))
            End Sub)
    End Sub

    <Fact>
    Public Sub Aktualizacja_TellsCurrentOrAsks()
        Dim start As frmStart = ShowStart()
        Dim server As System.Net.HttpListener = UpdateServer.Start(aapAplikacja.aapWersja.Replace(".", ""))
        Try
            ' The five-minute timer: all answers and the version is the program's: nothing shows; then hourly.
            TimerTick(start)
            Assert.Empty(Boxes(""))
            Dim update As Windows.Forms.Timer = CType(GetType(clsAplikacja).GetProperty("_aapTimerUpdate", Hidden).GetValue(aapAplikacja), Windows.Forms.Timer)
            Assert.True(update.Enabled)
            Assert.Equal(3600000, update.Interval)

            ProgramFixture.Click(start, "cbtAktualizacja")
            Answer("Aplikacja appRennenexSign jest w aktualnej wersji.", DialogResult.OK)
        Finally
            server.Stop()
        End Try
        ' Another version: it asks (Tak would start the updater and end this process).
        server = UpdateServer.Start("20991231")
        Try
            ProgramFixture.Click(start, "cbtAktualizacja")
            Answer("Dostępna jest nowa wersja aplikacji appRennenexSign.", DialogResult.No)
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub Konfiguracja_CorrectAfterTheConfigurationProgram()
        ' The program starts appRennenexSignKonfig.exe from its own folder (the runner's, in tests): run the one built beside the tests.
        Dim poprawna As MethodInfo = GetType(clsAplikacja).GetMethod("aafKonfiguracjaPoprawna", Hidden)
        Assert.False(CBool(poprawna.Invoke(aapAplikacja, Nothing)))
        Try
            Dim konfig As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(DiagnosticsTests).Assembly.Location), "appRennenexSignKonfig.exe")
            Using proc As Process = Process.Start(New ProcessStartInfo(konfig) With {.UseShellExecute = True})
                Assert.True(proc.WaitForExit(30000))
            End Using
            Assert.True(CBool(poprawna.Invoke(aapAplikacja, Nothing)))
        Finally
            ' The values stay on the machine, and a new start would not ask: remove them.
            For Each wartosc As String() In {New String() {"SOFTWARE\Microsoft\.NETFramework\Security", "SignedXmlAllowDetachedSignature"},
                                             New String() {"SOFTWARE\Policies\Google\Chrome", "ChromeRootStoreEnabled"}}
                Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(wartosc(0), True)
                    If key IsNot Nothing Then key.DeleteValue(wartosc(1), False)
                End Using
            Next
        End Try
        Assert.False(CBool(poprawna.Invoke(aapAplikacja, Nothing)))
    End Sub
End Class
