Namespace My

    ''' <summary>
    ''' The service's settings; their values are in App.config (GenerateDailyParameter.exe.config).
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>"Server": every station of the database; any other value: Config\WMOCode only.</summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Server")>
        Public ReadOnly Property Type() As String
            Get
                Return CType(Me("Type"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public ReadOnly Property GenerateFromSampling() As Boolean
            Get
                Return CType(Me("GenerateFromSampling"), Boolean)
            End Get
        End Property

        ''' <summary>First day ("yyyy/MM/dd") rebuilt from tblSampling.</summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("2000/01/01")>
        Public ReadOnly Property SampleStart() As String
            Get
                Return CType(Me("SampleStart"), String)
            End Get
        End Property

        ''' <summary>Last day ("yyyy/MM/dd") rebuilt from tblSampling.</summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("2000/01/01")>
        Public ReadOnly Property SampleEND() As String
            Get
                Return CType(Me("SampleEND"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.ICS_Protection_Service.My.MySettings
            Get
                Return Global.ICS_Protection_Service.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
