Namespace My

    ''' <summary>
    ''' The program's settings (app.config, applicationSettings): the server to log in to (this
    ''' machine's stand-in by default), the application prefix sent with the login, the language of
    ''' the string table and the broker link's timeouts in milliseconds.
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

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1")>
        Public ReadOnly Property ServerAddress() As String
            Get
                Return CType(Me("ServerAddress"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("PT")>
        Public ReadOnly Property AppPrefix() As String
            Get
                Return CType(Me("AppPrefix"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("en")>
        Public ReadOnly Property Language() As String
            Get
                Return CType(Me("Language"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("30000")>
        Public ReadOnly Property Timeout() As Integer
            Get
                Return CType(Me("Timeout"), Integer)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("60000")>
        Public ReadOnly Property TimeoutReports() As Integer
            Get
                Return CType(Me("TimeoutReports"), Integer)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.ProTrader.My.MySettings
            Get
                Return Global.ProTrader.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
