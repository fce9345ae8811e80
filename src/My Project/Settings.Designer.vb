Namespace My

    'The library's application-scoped settings. The defaults are the development sync API's OAuth values.
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("dev-consumer-token")>
        Public ReadOnly Property consumer_token() As String
            Get
                Return CType(Me("consumer_token"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("dev-consumer-secret")>
        Public ReadOnly Property consumer_secret() As String
            Get
                Return CType(Me("consumer_secret"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("dev-token")>
        Public ReadOnly Property token() As String
            Get
                Return CType(Me("token"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("dev-token-secret")>
        Public ReadOnly Property token_secret() As String
            Get
                Return CType(Me("token_secret"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.SyncProcessFunctionLibrary.My.MySettings
            Get
                Return Global.SyncProcessFunctionLibrary.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
