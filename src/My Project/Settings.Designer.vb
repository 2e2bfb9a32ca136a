Option Strict On
Option Explicit On

Namespace My

    'Configuración de usuario de Win Hacha (My.Settings).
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
        Public Property OutDir() As String
            Get
                Return CType(Me("OutDir"), String)
            End Get
            Set(value As String)
                Me("OutDir") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("50")>
        Public Property ChunkMB() As Integer
            Get
                Return CType(Me("ChunkMB"), Integer)
            End Get
            Set(value As Integer)
                Me("ChunkMB") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property Prefix() As String
            Get
                Return CType(Me("Prefix"), String)
            End Get
            Set(value As String)
                Me("Prefix") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.WInHacha.My.MySettings
            Get
                Return Global.WInHacha.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
