Imports System.Threading

Module modAplikacja

    'URL Aktualizacji 
    Friend Const aapUpdateUrl As String = "http://download.example/exe/app/"

    'Interwał Aktualizacji
    Friend Const aapUpdateInterval As Integer = 3600000 '1 [godz]

    Public WithEvents aapAplikacja As New clsAplikacja()
    Friend WithEvents aapWebSocket As New clsWebSocket()

    Friend aapStart As New frmStart()

    Friend threadWebSocket As Thread = Nothing

    Private WithEvents _aapFormKomunikat As frmMtomOdbiorKomunikat = Nothing

    '****************************************
    <STAThread()> _
        Sub Main()
        Try
            Application.EnableVisualStyles()

            ' The mutex name comes from aapAplikacja.aapNazwa, so every copy of the program
            ' competes for the same name. WaitOne(0) returns False at once when another process
            ' already holds it.
            Dim mtxMutex As New Mutex(False, aapAplikacja.aapNazwa)

            ' Sprawdz czy rejestrowana aplikacja jest unikalna
            If Not (mtxMutex.WaitOne(0, False)) Then
                mtxMutex.Close()
                mtxMutex = Nothing

                MessageBox.Show("Aplikacja appRennenexSign jest już uruchomiona.", "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Information)

                ' Wylacz aplikacje
                Environment.Exit(0)
            End If

            ' The web-socket service runs on its own STA thread, which leaves this thread free for
            ' aafInit below.
            threadWebSocket = New Thread(AddressOf aapWebSocket.aafStart)
            threadWebSocket.ApartmentState = ApartmentState.STA
            threadWebSocket.Start()
            Application.DoEvents()

            aapAplikacja.aafInit()
            ' The mutex is held until the program ends, not only while the collector sees it in use.
            GC.KeepAlive(mtxMutex)

        Catch ex As Exception
            aafBlad(ex, 0, "modAplikacja", "Main")
        End Try
    End Sub

End Module
