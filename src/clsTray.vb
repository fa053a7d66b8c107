''' <summary>
''' Puts the application icon in the notification area with a context menu, toggles the main window
''' on a left click, and shows balloon tips on request. Each menu item's Name holds an enuMenu
''' member name, which mnuMenuClick parses back into the enum to pick the action. The dispose method
''' hides and releases the icon.
''' </summary>
Public Class clsTray
    Private WithEvents _aapTray As New NotifyIcon
    Private _aapTrayMenu As New ContextMenuStrip
    Dim _aapTrayMenuPrzywroc As ToolStripMenuItem = Nothing
    Private _aapTimer As New System.Windows.Forms.Timer

    Private Enum enuMenu
        Przywroc
        KoniecPracy
        Diagnostyka
        MonitorZdarzen
        Konfiguracja
        PomocZdalna
    End Enum

    Public Sub New()

        Dim strRes As String = "icoTray1.ico"
        Dim CurAssembly As System.Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        ' The manifest resource name is the assembly name, a dot and the file name, so an assembly
        ' named App yields App.icoTray1.ico.
        strRes = CurAssembly.GetName.Name & "." & strRes
        Dim objStream As IO.Stream = CurAssembly.GetManifestResourceStream(strRes)
        _aapTray.Icon = New Icon(objStream)
        objStream.Close()

        _aapTray.Text = aapAplikacja.aapNazwa
        _aapTray.Visible = True
        _aapTray.ContextMenuStrip = _aapTrayMenu

        ' Inicjujemy menu
        Dim aapToolStripMenuItem As ToolStripMenuItem


        ' Items appear in the order added, so remote help comes first, then restore, then exit.
        aapToolStripMenuItem = _aapTrayMenu.Items.Add("Pomoc zdalna", Nothing, AddressOf mnuMenuClick)
        aapToolStripMenuItem.ToolTipText = "Wywołanie pomocy zdalnej firmy RenneNex"
        aapToolStripMenuItem.Name = enuMenu.PomocZdalna.ToString()

        _aapTrayMenuPrzywroc = _aapTrayMenu.Items.Add("Przywróć", Nothing, AddressOf mnuMenuClick)
        _aapTrayMenuPrzywroc.ToolTipText = "Wybranie tej opcji spowoduje przywrócenie okna głównego programu ..."
        _aapTrayMenuPrzywroc.Name = enuMenu.Przywroc.ToString()

        aapToolStripMenuItem = _aapTrayMenu.Items.Add("Koniec pracy", Nothing, AddressOf mnuMenuClick)
        aapToolStripMenuItem.ToolTipText = "Wybranie tej opcji spowoduje zakończenia pracy programu ..."
        aapToolStripMenuItem.Name = enuMenu.KoniecPracy.ToString()

    End Sub


    ''' <summary>
    ''' intTimeOut is passed straight to ShowBalloonTip, in milliseconds.
    ''' </summary>
    Friend Sub aafShowTooltip(Ikona As ToolTipIcon, strTytul As String, strTresc As String, Optional intTimeOut As Integer = 3000)

        _aapTray.BalloonTipIcon = Ikona
        _aapTray.BalloonTipTitle = strTytul
        _aapTray.BalloonTipText = strTresc
        _aapTray.ShowBalloonTip(intTimeOut)

    End Sub

    Private Sub aafMouseClick(sender As Object, e As MouseEventArgs) Handles _aapTray.MouseClick

        ' The And masks the Left flag and a nonzero result converts to True, so a right click
        ' falls through and opens the context menu instead.
        If (e.Button And MouseButtons.Left) Then

            ' A hidden window is shown and a visible one hidden, so each left click toggles it,
            ' and nothing happens while the application or main window is Nothing.
            If Not IsNothing(aapAplikacja) AndAlso Not IsNothing(aapAplikacja.aapOknoGlowne) AndAlso Not aapAplikacja.aapOknoGlowne.visible Then

                aapAplikacja.aapOknoGlowne.Show()
            ElseIf Not IsNothing(aapAplikacja) AndAlso Not IsNothing(aapAplikacja.aapOknoGlowne) Then
                aapAplikacja.aapOknoGlowne.Hide()
            End If

        End If

    End Sub

    Friend Sub mnuMenuClick(sender As Object, e As EventArgs)

        ' Enum.Parse throws when a Name matches no member, and enum members with no Case here do
        ' nothing.
        Select Case CType([Enum].Parse(GetType(enuMenu), sender.name), enuMenu)
            Case enuMenu.Przywroc
                aapAplikacja.aapOknoGlowne.Show()
            Case enuMenu.KoniecPracy
                aapAplikacja.aafKoniecPracy(True)
            Case enuMenu.PomocZdalna
                aafShell("https://support.example/pomoc", "", "", False, ProcessWindowStyle.Maximized)
        End Select

    End Sub


    Sub dispose()
        ' Hiding before Dispose takes the icon out of the tray at once.
        _aapTray.Visible = False
        _aapTray.Dispose()
        _aapTray = Nothing

    End Sub

End Class
