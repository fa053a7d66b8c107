' Stand-in: the vendor's updater, appRennenexSignUpdate.exe beside the program, which the program
' starts before it ends (clsAplikacja.aafUpdate). Nothing new to install here: it waits for the
' program to end, then starts the program from its own folder again with -u (the balloon "updated").
' Under Mono every managed process is named after mono, so it waits until no process has the
' program's file from its folder loaded (/proc/PID/maps), whenever it starts.
Imports System.IO
Imports System.Threading

Module Updater

    Sub Main()
        ' The program names this file by a Windows path ("...\appRennenexSignUpdate.exe", found through MONO_IOMAP).
        Dim folder As String = Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly().Location.Replace("\"c, "/"c))
        Do While Running(Path.Combine(folder, "appRennenexSign.exe"))
            Thread.Sleep(200)
        Loop
        Dim start As New ProcessStartInfo(Path.Combine(folder, "appRennenexSign.exe"), "-u")
        start.UseShellExecute = True
        start.WorkingDirectory = folder
        Process.Start(start)
    End Sub

    ''' <summary>Whether a process has the file mapped (Mono maps the assemblies it runs).</summary>
    Private Function Running(exe As String) As Boolean
        For Each dir As String In Directory.GetDirectories("/proc")
            Try
                If File.ReadAllText(dir & "/maps").Contains(" " & exe & vbLf) Then Return True
            Catch
            End Try
        Next
        Return False
    End Function

End Module
