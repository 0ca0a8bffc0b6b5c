Option Strict On
Option Explicit On

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property PreviousFolder() As String
            Get
                Return CType(Me("PreviousFolder"), String)
            End Get
            Set
                Me("PreviousFolder") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("4.23")> _
        Public Property filesize1() As String
            Get
                Return CType(Me("filesize1"), String)
            End Get
            Set
                Me("filesize1") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("3.42")> _
        Public Property filesize2() As String
            Get
                Return CType(Me("filesize2"), String)
            End Get
            Set
                Me("filesize2") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("2.49")> _
        Public Property filesize3() As String
            Get
                Return CType(Me("filesize3"), String)
            End Get
            Set
                Me("filesize3") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.CALRONOR.My.MySettings
            Get
                Return Global.CALRONOR.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
