' Stand-in: the vendor's updater, appRennenexSignUpdate.exe beside the program, which the program
' starts before it ends (clsAplikacja.aafUpdate). Nothing new to install here: it waits for the
' program to end, then starts the program from its own folder again with -u (the balloon "updated").
Imports System.IO
Imports System.Threading

Module Updater

    Sub Main()
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Do While Process.GetProcessesByName("appRennenexSign").Length > 0
            Thread.Sleep(200)
        Loop
        Dim start As New ProcessStartInfo(Path.Combine(folder, "appRennenexSign.exe"), "-u")
        start.UseShellExecute = True
        start.WorkingDirectory = folder
        Process.Start(start)
    End Sub

End Module
