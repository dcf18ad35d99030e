' The typed My.Settings of the tool, as Settings.settings beside it declares them: user-scoped
' values that Form1 restores on start and saves on close.
Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("2400")>
        Public Property BootBaud() As Integer
            Get
                Return CType(Me("BootBaud"), Integer)
            End Get
            Set(value As Integer)
                Me("BootBaud") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("115200")>
        Public Property UpBaud() As Integer
            Get
                Return CType(Me("UpBaud"), Integer)
            End Get
            Set(value As Integer)
                Me("UpBaud") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property HexFilePath() As String
            Get
                Return CType(Me("HexFilePath"), String)
            End Get
            Set(value As String)
                Me("HexFilePath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ProtocolName() As String
            Get
                Return CType(Me("ProtocolName"), String)
            End Get
            Set(value As String)
                Me("ProtocolName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property m_Applicationconfig() As String
            Get
                Return CType(Me("m_Applicationconfig"), String)
            End Get
            Set(value As String)
                Me("m_Applicationconfig") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global._485_BurningTool.My.MySettings
            Get
                Return Global._485_BurningTool.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
