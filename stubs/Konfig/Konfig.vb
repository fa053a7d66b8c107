' Stand-in: the vendor's configuration program, appRennenexSignKonfig.exe beside the program, which
' frmKonfiguracjaUpdateKomunikat's Kontynuuj starts (clsAplikacja.aafKonfiguracjaUpdate). Makes the
' machine settings that clsAplikacja.aafKonfiguracjaPoprawna reads: .NET's
' SignedXmlAllowDetachedSignature = 1 and Chrome's policy ChromeRootStoreEnabled = 0 (Mono keeps
' Registry.LocalMachine in files under /etc/mono/registry). Windows' hosts file, which the check
' also reads, is absent under Mono.
Imports Microsoft.Win32

Module Konfig

    Sub Main()
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\.NETFramework\Security")
            key.SetValue("SignedXmlAllowDetachedSignature", 1, RegistryValueKind.DWord)
        End Using
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Policies\Google\Chrome")
            key.SetValue("ChromeRootStoreEnabled", 0, RegistryValueKind.DWord)
        End Using
    End Sub

End Module
