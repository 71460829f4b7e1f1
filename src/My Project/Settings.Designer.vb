Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' The project's settings, as Settings.settings defines them. A host's configuration file can
    ''' set them in its applicationSettings section, under DominoEngine.My.MySettings.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>
        ''' Address of the game server for online play.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://localhost:8731/")>
        Public ReadOnly Property ServerUrl() As String
            Get
                Return CType(Me("ServerUrl"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.DominoEngine.My.MySettings
            Get
                Return Global.DominoEngine.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
