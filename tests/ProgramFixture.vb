Imports System.Threading

''' <summary>
''' Starts the program once for all tests, as modAplikacja.Main does: the WebSocket thread, then
''' clsAplikacja.aafInit on an STA thread of its own. Records the start's configuration dialog and
''' continues it.
''' </summary>
Public Class ProgramFixture
    Implements IDisposable
    Public ReadOnly KonfiguracjaDialogShown As Boolean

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
        If modAplikacja.threadMain IsNot Nothing Then modAplikacja.threadMain.IsBackground = True
    End Sub

    Public Shared Function PortOpen() As Boolean
        Try
            Using c As New System.Net.Sockets.TcpClient("127.0.0.1", 9100)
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

    Public Shared Function FindForm(Of T As Form)() As T
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            If TypeOf f Is T AndAlso f.Visible Then Return CType(f, T)
        Next
        Return Nothing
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

<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class
