Namespace My

    ''' <summary>The editor's user settings, from Settings.settings.</summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared ReadOnly defaultInstance As MySettings =
            CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default] As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSetting(),
         Global.System.Configuration.DefaultSettingValue("True")>
        Public Property UpgradeRequired As Boolean
            Get
                Return CType(Me("UpgradeRequired"), Boolean)
            End Get
            Set(value As Boolean)
                Me("UpgradeRequired") = value
            End Set
        End Property

        ''' <summary>The audio devices that the editor edits and records with.</summary>
        <Global.System.Configuration.UserScopedSetting(),
         Global.System.Configuration.SettingsSerializeAs(Global.System.Configuration.SettingsSerializeAs.Xml)>
        Public Property MediaDevices As Global.GaldeLio.MyriadMediaEngineCore6.MediaDevicesSettings
            Get
                Return CType(Me("MediaDevices"), Global.GaldeLio.MyriadMediaEngineCore6.MediaDevicesSettings)
            End Get
            Set(value As Global.GaldeLio.MyriadMediaEngineCore6.MediaDevicesSettings)
                Me("MediaDevices") = value
            End Set
        End Property

    End Class

    <HideModuleName>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As Global.GaldeLio.MyriadMediaEditor6.My.MySettings
            Get
                Return Global.GaldeLio.MyriadMediaEditor6.My.MySettings.Default
            End Get
        End Property
    End Module

End Namespace
