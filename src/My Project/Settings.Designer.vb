'------------------------------------------------------------------------------
' My.Settings: the toggles are user settings, saved when they change; the addresses are application
' settings that the .exe.config may point elsewhere.
'------------------------------------------------------------------------------
Option Strict On
Option Explicit On

Namespace My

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
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property KeepAwake() As Boolean
            Get
                Return CType(Me("KeepAwake"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("KeepAwake") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property AutoConnectVPN() As Boolean
            Get
                Return CType(Me("AutoConnectVPN"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("AutoConnectVPN") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property VarsleLinjeBrudd() As Boolean
            Get
                Return CType(Me("VarsleLinjeBrudd"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("VarsleLinjeBrudd") = value
            End Set
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property PingTarget() As String
            Get
                Return CType(Me("PingTarget"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("443")>
        Public ReadOnly Property ServicePort() As Integer
            Get
                Return CType(Me("ServicePort"), Integer)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("vpn.selrovex.example")>
        Public ReadOnly Property VpnServerHost() As String
            Get
                Return CType(Me("VpnServerHost"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("https://vpnrequest.example")>
        Public ReadOnly Property VpnRequestUrl() As String
            Get
                Return CType(Me("VpnRequestUrl"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("https://vpnrequest.selrovex.no/logg.aspx")>
        Public ReadOnly Property LoggUrl() As String
            Get
                Return CType(Me("LoggUrl"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("https://varsling.example/DesktopMessages.ashx")>
        Public ReadOnly Property DesktopMessagesUrl() As String
            Get
                Return CType(Me("DesktopMessagesUrl"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("1.1.1.1,8.8.8.8")>
        Public ReadOnly Property InternetPingTargets() As String
            Get
                Return CType(Me("InternetPingTargets"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.AOVPN_Client.My.MySettings
            Get
                Return Global.AOVPN_Client.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
