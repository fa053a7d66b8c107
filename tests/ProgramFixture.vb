Imports System.Threading

''' <summary>
''' Starts the program once for all tests, as modAplikacja.Main does: the WebSocket thread, then
''' clsAplikacja.aafInit on an STA thread of its own. Records the start's configuration dialog and
''' continues it.
''' </summary>
Public Class ProgramFixture
    Implements IDisposable
    Public ReadOnly KonfiguracjaDialogShown As Boolean
    ''' <summary>The official time servers' stand-in (stubs/SntpServer), answering as on a notary's machine.</summary>
    Public Ntp As New SntpServer.SntpResponder()

    Public Sub New()
        ' The addresses that aafCheckFirewall pings (the program's app.config) point at this machine.
        For Each name As String In {"aapPingAdres1", "aapPingAdres2", "aapPingAdres3"}
            Global.appRennenexSign.My.MySettings.Default(name) = "127.0.0.1"
        Next
        Dim mainThread As New Thread(AddressOf modAplikacja.Main)
        mainThread.SetApartmentState(ApartmentState.STA)
        mainThread.IsBackground = True
        mainThread.Start()
        Dim konf As frmKonfiguracjaUpdateKomunikat = WaitForForm(Of frmKonfiguracjaUpdateKomunikat)(20000)
        If konf IsNot Nothing Then
            KonfiguracjaDialogShown = True
            Click(konf, "cbtKontynuuj")
        End If
        WaitUntil(Function() aapAplikacja.aapTray IsNot Nothing AndAlso PortOpen(), 20000)
    End Sub

    ''' <summary>The WebSocket thread is a foreground thread: let the runner end without it.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If modAplikacja.threadWebSocket IsNot Nothing Then modAplikacja.threadWebSocket.IsBackground = True
    End Sub

    Public Shared Function PortOpen() As Boolean
        Try
            ' A whole WebSocket upgrade and close: a bare connect would fail the program's TLS handshake.
            Using c As New PageClient.PageClient.Connection()
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function

    Public Shared Function WaitUntil(condition As Func(Of Boolean), timeoutMs As Integer) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do Until condition()
            If sw.ElapsedMilliseconds > timeoutMs Then Return False
            Thread.Sleep(100)
        Loop
        Return True
    End Function

    ''' <summary>The first open form of type T, waiting for it to show.</summary>
    Public Shared Function WaitForForm(Of T As Form)(timeoutMs As Integer) As T
        Dim found As T = Nothing
        WaitUntil(Function()
                      found = FindForm(Of T)()
                      Return found IsNot Nothing
                  End Function, timeoutMs)
        Return found
    End Function

    ''' <summary>The open forms, listed under the lock that Mono's Application takes to add or remove one: the program's
    ''' threads open and close forms while a test lists them ("Collection was modified").</summary>
    Public Shared Function OpenForms() As Form()
        SyncLock Application.OpenForms
            Return Application.OpenForms.Cast(Of Form)().ToArray()
        End SyncLock
    End Function

    Public Shared Function FindForm(Of T As Form)() As T
        For Each f As Form In OpenForms()
            If TypeOf f Is T AndAlso f.Visible Then Return CType(f, T)
        Next
        Return Nothing
    End Function

    ''' <summary>frmPodpis once its Shown has run. The constructor (chkWazne.Checked) fills the certificate list, Shown fills it
    ''' again and starts the timeout timer last: a choice made before then is lost ("Wybierz certyfikat !!!").</summary>
    Public Shared Function WaitForPodpis() As frmPodpis
        Dim form As frmPodpis = WaitForForm(Of frmPodpis)(20000)
        Assert.NotNull(form)
        Dim timer As Windows.Forms.Timer = CType(GetType(frmPodpis).GetProperty("aapTimerTimeout", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form), Windows.Forms.Timer)
        Dim shown As Boolean = False
        Assert.True(WaitUntil(Function()
                                  OnUi(form, Sub() shown = timer.Enabled)
                                  Return shown
                              End Function, 20000))
        Return form
    End Function

    ''' <summary>A page request (dokument/info, dokument/zapytanie/dane) as the page sends it.</summary>
    Public Shared Function Request(modul As String, operacja As String, dane As String) As String
        Dim xml As String = "<dokument><info><strTyp>Z</strTyp><strModul>" & modul & "</strModul><strOperacja>" & operacja &
            "</strOperacja><intOchronaPoziom>0</intOchronaPoziom><intOchronaKlucz>0</intOchronaKlucz></info><zapytanie><dane>" &
            dane & "</dane></zapytanie></dokument>"
        Return PageClient.PageClient.Envelope("xml", System.Text.Encoding.UTF8.GetBytes(xml))
    End Function

    ''' <summary>Sends a request on a worker thread, as the page does while the user works with the program's forms.</summary>
    Public Shared Function Send(request As String) As Task(Of XDocument)
        Return Task.Run(Function() XDocument.Parse(PageClient.PageClient.DecodeReply(PageClient.PageClient.Exchange(request))))
    End Function

    Public Shared Function B64(text As String) As String
        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(text))
    End Function

    ''' <summary>The text of the next message box (Mono's MessageBoxForm), which is then closed.</summary>
    Public Shared Function TakeMessage(timeoutMs As Integer) As String
        Dim box As Form = Nothing
        WaitUntil(Function()
                      box = OpenForms().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible)
                      Return box IsNot Nothing
                  End Function, timeoutMs)
        If box Is Nothing Then Return Nothing
        Dim text As String = CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
        box.BeginInvoke(New Action(AddressOf box.Close))
        WaitUntil(Function() Not box.Visible, 5000)
        Return text
    End Function

    ''' <summary>The tray icon's window (Mono's NotifyIcon), made on the program's main thread.</summary>
    Public Shared Function TrayWindow() As Control
        Dim hidden As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim tray As NotifyIcon = CType(GetType(clsTray).GetProperty("_aapTray", hidden).GetValue(aapAplikacja.aapTray), NotifyIcon)
        Return CType(GetType(NotifyIcon).GetField("window", hidden).GetValue(tray), Control)
    End Function

    ''' <summary>Runs an action on the form's own thread.</summary>
    Public Shared Sub OnUi(form As Control, action As Action)
        form.Invoke(action)
    End Sub

    ''' <summary>Clicks the named button of the form, on its thread, without waiting for what follows.</summary>
    Public Shared Sub Click(form As Form, buttonName As String)
        Dim button As Button = CType(form.Controls.Find(buttonName, True)(0), Button)
        form.BeginInvoke(New Action(Sub() button.PerformClick()))
    End Sub
End Class

''' <summary>After each test, passed or failed: closes the message boxes, file dialogs and the program's windows it left open, the newest first.</summary>
Public Class CloseFormsAttribute
    Inherits Sdk.BeforeAfterTestAttribute
    Public Overrides Sub After(methodUnderTest As Reflection.MethodInfo)
        ProgramFixture.WaitUntil(Function()
                                     Dim open As Form = Nothing
                                     Try
                                         open = ProgramFixture.OpenForms().LastOrDefault(Function(f) f.Visible AndAlso
                                             (f.GetType().Assembly Is GetType(frmPodpis).Assembly OrElse {"MessageBoxForm", "DialogForm"}.Contains(f.GetType().Name)))
                                         If open Is Nothing Then Return True
                                         open.BeginInvoke(New Action(AddressOf open.Close))
                                     Catch ex As InvalidOperationException
                                         Return False ' this one closed (its handle went)
                                     End Try
                                     ProgramFixture.WaitUntil(Function() Not open.Visible, 5000)
                                     Return False
                                 End Function, 30000)
    End Sub
End Class

<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class
