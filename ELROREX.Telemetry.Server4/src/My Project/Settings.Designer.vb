Namespace My
    ''' <summary>The program's settings, saved per user.</summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>The OMSI folder the plugin was installed into; empty when it isn't installed.</summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property LastOMSIPath() As String
            Get
                Return CType(Me("LastOMSIPath"), String)
            End Get
            Set(value As String)
                Me("LastOMSIPath") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.ELROREX.Telemetry.Server4.My.MySettings
            Get
                Return Global.ELROREX.Telemetry.Server4.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
