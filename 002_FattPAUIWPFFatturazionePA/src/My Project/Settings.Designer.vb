Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' The program's settings. User-scoped values are saved per user with Save() and put back to
    ''' their defaults with Reset(); MultiUtente is read-only and set in the program's .config.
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
        Public Property IniPath() As String
            Get
                Return CType(Me("IniPath"), String)
            End Get
            Set(value As String)
                Me("IniPath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SelectedUser() As String
            Get
                Return CType(Me("SelectedUser"), String)
            End Get
            Set(value As String)
                Me("SelectedUser") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property BasePathFatture() As String
            Get
                Return CType(Me("BasePathFatture"), String)
            End Get
            Set(value As String)
                Me("BasePathFatture") = value
            End Set
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public ReadOnly Property MultiUtente() As Boolean
            Get
                Return CType(Me("MultiUtente"), Boolean)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.FattPA.UI.WPF.FatturazionePA.My.MySettings
            Get
                Return Global.FattPA.UI.WPF.FatturazionePA.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
