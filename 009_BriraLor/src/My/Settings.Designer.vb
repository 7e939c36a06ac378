Namespace My

    ''' <summary>
    ''' My\Settings.settings. DBConnectionString is "server;database;user;password" (user and password may be
    ''' empty); WatchTimerInterval is in milliseconds; ParamNameRoom/Door/Window name the parameter holding an
    ''' element's RKV id.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("127.0.0.1;TORTERIO;;")>
        Public Property DBConnectionString() As String
            Get
                Return CType(Me("DBConnectionString"), String)
            End Get
            Set(value As String)
                Me("DBConnectionString") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("5000")>
        Public Property WatchTimerInterval() As Integer
            Get
                Return CType(Me("WatchTimerInterval"), Integer)
            End Get
            Set(value As Integer)
                Me("WatchTimerInterval") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("RKVID")>
        Public Property ParamNameRoom() As String
            Get
                Return CType(Me("ParamNameRoom"), String)
            End Get
            Set(value As String)
                Me("ParamNameRoom") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("RKVID")>
        Public Property ParamNameDoor() As String
            Get
                Return CType(Me("ParamNameDoor"), String)
            End Get
            Set(value As String)
                Me("ParamNameDoor") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("RKVID")>
        Public Property ParamNameWindow() As String
            Get
                Return CType(Me("ParamNameWindow"), String)
            End Get
            Set(value As String)
                Me("ParamNameWindow") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.BriraLor.My.MySettings
            Get
                Return Global.BriraLor.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
