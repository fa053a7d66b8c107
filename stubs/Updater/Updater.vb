' Stand-in: the vendor's updater, appRennenexSignUpdate.exe beside the program, which the program
' starts before it ends (clsAplikacja.aafUpdate). Nothing new to install here: it waits for the
' program to end, then starts the program from its own folder again with -u (the balloon "updated").
' Under Mono every managed process is named after mono, so it waits for its parent process (the
' program that started it) rather than for a name.
Imports System.IO
Imports System.Threading

Module Updater

    Sub Main()
        ' The program names this file by a Windows path ("...\appRennenexSignUpdate.exe", found through MONO_IOMAP).
        Dim folder As String = Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly().Location.Replace("\"c, "/"c))
        Dim parent As String = Field(File.ReadAllText("/proc/self/stat"), 1)
        Do While Running(parent)
            Thread.Sleep(200)
        Loop
        Dim start As New ProcessStartInfo(Path.Combine(folder, "appRennenexSign.exe"), "-u")
        start.UseShellExecute = True
        start.WorkingDirectory = folder
        Process.Start(start)
    End Sub

    ''' <summary>A field of /proc/PID/stat after "pid (name) ": 0 is the state, 1 the parent's id.</summary>
    Private Function Field(stat As String, index As Integer) As String
        Return stat.Substring(stat.LastIndexOf(")"c) + 2).Split(" "c)(index)
    End Function

    Private Function Running(pid As String) As Boolean
        Try
            Return Field(File.ReadAllText("/proc/" & pid & "/stat"), 0) <> "Z"
        Catch
            Return False
        End Try
    End Function

End Module
