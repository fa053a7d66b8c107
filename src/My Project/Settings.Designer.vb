'------------------------------------------------------------------------------
' Ustawienia aplikacji (Settings.settings, app.config): adresy, które aafCheckFirewall sprawdza
' poleceniem ping.
'------------------------------------------------------------------------------

Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("8.8.8.8")>
        Public ReadOnly Property aapPingAdres1() As String
            Get
                Return CType(Me("aapPingAdres1"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("8.8.4.4")>
        Public ReadOnly Property aapPingAdres2() As String
            Get
                Return CType(Me("aapPingAdres2"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("203.0.113.10")>
        Public ReadOnly Property aapPingAdres3() As String
            Get
                Return CType(Me("aapPingAdres3"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.appRennenexSign.My.MySettings
            Get
                Return Global.appRennenexSign.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
