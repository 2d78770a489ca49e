Namespace My

    'The program's own settings: Lingua is the chosen language (255 = none chosen yet).
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("255")> _
        Public Property Lingua() As Byte
            Get
                Return CType(Me("Lingua"), Byte)
            End Get
            Set(value As Byte)
                Me("Lingua") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.SMSBxx2.My.MySettings
            Get
                Return Global.SMSBxx2.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
