' Stand-in: the vendor's update server, which the program asks for its newest version
' (frmStart.aafCheckForUpdate at www.vendor.example, clsAplikacja.aafCheckForUpdate at
' updates.software-vendor.example). Serves /exe/appRennenexSign/appRennenexSign.xml over HTTP for
' any host name, naming the application (strAplikacja) and the version (strWersja) it is given.
'   UpdateServer VERSION [PORT]     serves until ended (port 80 by default).
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Xml.Linq

Public Module UpdateServer

    Sub Main(args As String())
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: UpdateServer VERSION [PORT]")
            Environment.Exit(2)
        End If
        Start(args(0), If(args.Length > 1, CInt(args(1)), 80))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Starts serving the version on a background thread; Stop the listener to end.</summary>
    Public Function Start(version As String, Optional port As Integer = 80) As HttpListener
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://*:" & port & "/")
        listener.Start()
        Dim worker As New Thread(Sub() Serve(listener, version)) With {.IsBackground = True}
        worker.Start()
        Return listener
    End Function

    Private Sub Serve(listener As HttpListener, version As String)
        Do While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch
                Exit Do
            End Try
            Dim body As Byte() = {}
            If context.Request.Url.AbsolutePath = "/exe/appRennenexSign/appRennenexSign.xml" Then
                Dim info As New XDocument(New XElement("aplikacja",
                    New XElement("strAplikacja", "appRennenexSign"), New XElement("strWersja", version)))
                body = Encoding.UTF8.GetBytes(info.ToString())
                context.Response.ContentType = "text/xml; charset=utf-8"
            Else
                context.Response.StatusCode = 404
            End If
            Try
                context.Response.OutputStream.Write(body, 0, body.Length)
                context.Response.Close()
            Catch
            End Try
        Loop
    End Sub

End Module
