Namespace My

    ''' <summary>
    ''' PercorsoLavoro: the update's working folder (user scope, filled by InizializzaPercorsoLavoro).
    ''' URLAggiornamenti: the web folder that holds adpupdate.xml and the zips, ending with "/"; set it
    ''' in the program's .exe.config, section applicationSettings/My.MySettings.
    ''' </summary>
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property PercorsoLavoro() As String
            Get
                Return CType(Me("PercorsoLavoro"), String)
            End Get
            Set(value As String)
                Me("PercorsoLavoro") = value
            End Set
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("https://aggiornamenti.portale.example/GarriTro/")>
        Public ReadOnly Property URLAggiornamenti() As String
            Get
                Return CType(Me("URLAggiornamenti"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.My.MySettings
            Get
                Return Global.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
