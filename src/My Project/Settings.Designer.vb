Namespace My
    ''' <summary>
    ''' AcceptEULA is saved per user; the other settings are read from the program's config file.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property AcceptEULA() As Boolean
            Get
                Return CType(Me("AcceptEULA"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("AcceptEULA") = value
            End Set
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public ReadOnly Property ForceEnglish() As Boolean
            Get
                Return CType(Me("ForceEnglish"), Boolean)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public ReadOnly Property Regulatory() As String
            Get
                Return CType(Me("Regulatory"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public ReadOnly Property KitRepeatTest() As Boolean
            Get
                Return CType(Me("KitRepeatTest"), Boolean)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.RemotePacInstaller.My.MySettings
            Get
                Return Global.RemotePacInstaller.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
