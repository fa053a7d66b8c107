' Listens on loopback port 9100 and hands each accepted TCP client to a clsSocketKlientThread, one
' at a time on the calling thread. aafStart polls the listener every 100 ms, pumping window
' messages between polls, until _aapKoniec is set. Events from the client handler open and close
' the frmMtomOdbiorKomunikat form, and its cancel event closes the client connection.
Imports System.Windows.Forms
Imports System.Threading
Imports System.Threading.Thread
Imports System.Net
Imports System.Net.Sockets
Imports System.Configuration.ConfigurationSettings
Public Class clsWebSocket
    Private _aapKoniec As Boolean = False
    Private WithEvents objSocketKlient As TcpClient = Nothing
    Private WithEvents objKlientThread As clsSocketKlientThread = Nothing

    Private WithEvents _aapFormKomunikat As frmMtomOdbiorKomunikat = Nothing

    <STAThread()>
    Public Sub aafStart()
        Dim objSocket As TcpListener

        Try
            objSocket = New TcpListener(System.Net.IPAddress.Loopback, 9100)
            objSocket.Start()

            Do While Not _aapKoniec

                ' Pending keeps AcceptTcpClient from blocking, so the loop can keep pumping
                ' messages and checking _aapKoniec.
                If objSocket.Pending() Then
                    objSocketKlient = objSocket.AcceptTcpClient()

                    objKlientThread = New clsSocketKlientThread
                    Try
                        ' aafRun runs synchronously, so further connections wait until it returns,
                        ' and its exceptions are swallowed.
                        objKlientThread.aafRun(objSocketKlient)
                    Catch ex As Exception
                        ' obsługujemy wyjątek ...
                    Finally
                        objKlientThread = Nothing
                        GC.Collect()
                    End Try
                End If
                Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(100)
            Loop

            objSocketKlient.Close()
            objSocket.Stop()

        Catch ex As Exception
            MessageBox.Show("Błąd krytyczny aplikacji: " & ex.Message, "appRennenexSign", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Sub aafOdbiorMtomBegin() Handles objKlientThread.aaeOdbiorMtomBegin

        Try
            _aapFormKomunikat = New frmMtomOdbiorKomunikat
            _aapFormKomunikat.Show()
            _aapFormKomunikat.Refresh()
        Catch ex As Exception

        End Try

    End Sub

    Private Sub aafOdbiorMtomEnd() Handles objKlientThread.aaeOdbiorMtomEnd

        Try
            If Not IsNothing(_aapFormKomunikat) Then
                _aapFormKomunikat.Hide()
                _aapFormKomunikat.Close()
                ' Clearing the field makes a repeated end or cancel do nothing.
                _aapFormKomunikat = Nothing
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub _aapFormKomunikat_aaeAnulujClick() Handles _aapFormKomunikat.aaeAnulujClick

        Try
            aafOdbiorMtomEnd()
            objSocketKlient.Close()
        Catch ex As Exception

        End Try

    End Sub

End Class
