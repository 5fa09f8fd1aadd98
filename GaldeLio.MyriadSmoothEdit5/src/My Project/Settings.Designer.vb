Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared ReadOnly defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute()>
        Public Property MediaDevices() As Global.GaldeLio.MyriadPlayoutCore5.MediaDevicesSettings
            Get
                Return CType(Me("MediaDevices"), Global.GaldeLio.MyriadPlayoutCore5.MediaDevicesSettings)
            End Get
            Set
                Me("MediaDevices") = Value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.GaldeLio.MyriadSmoothEdit5.My.MySettings
            Get
                Return Global.GaldeLio.MyriadSmoothEdit5.My.MySettings.Default
            End Get
        End Property
    End Module

End Namespace
