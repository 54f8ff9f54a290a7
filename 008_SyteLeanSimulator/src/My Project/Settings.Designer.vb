Option Strict Off
Option Explicit On

Namespace My

    <Global.System.Configuration.SettingsProvider(GetType(Global.System.Configuration.LocalFileSettingsProvider))>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("127.0.0.1:8088")>
        Public Property IdoServerName() As String
            Get
                Return CType(Me("IdoServerName"), String)
            End Get
            Set
                Me("IdoServerName") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property IdoServerConfig() As String
            Get
                Return CType(Me("IdoServerConfig"), String)
            End Get
            Set
                Me("IdoServerConfig") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property IsIdoServerHTTPS() As Boolean
            Get
                Return CType(Me("IsIdoServerHTTPS"), Boolean)
            End Get
            Set
                Me("IsIdoServerHTTPS") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("sa")>
        Public Property IdoUsername() As String
            Get
                Return CType(Me("IdoUsername"), String)
            End Get
            Set
                Me("IdoUsername") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("demo")>
        Public Property IdoPassword() As String
            Get
                Return CType(Me("IdoPassword"), String)
            End Get
            Set
                Me("IdoPassword") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("DEMO")>
        Public Property IdoConfig() As String
            Get
                Return CType(Me("IdoConfig"), String)
            End Get
            Set
                Me("IdoConfig") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("All")>
        Public Property ItemCount() As Global.SyteLeanSimulator.RecordCountEnum
            Get
                Return CType(Me("ItemCount"), Global.SyteLeanSimulator.RecordCountEnum)
            End Get
            Set
                Me("ItemCount") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("95%")>
        Public Property SimServiceLevel() As String
            Get
                Return CType(Me("SimServiceLevel"), String)
            End Get
            Set
                Me("SimServiceLevel") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property RunCount() As Integer
            Get
                Return CType(Me("RunCount"), Integer)
            End Get
            Set
                Me("RunCount") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property LicenseKey() As String
            Get
                Return CType(Me("LicenseKey"), String)
            End Get
            Set
                Me("LicenseKey") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property LicenseSite() As String
            Get
                Return CType(Me("LicenseSite"), String)
            End Get
            Set
                Me("LicenseSite") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property LicenseDatabase() As String
            Get
                Return CType(Me("LicenseDatabase"), String)
            End Get
            Set
                Me("LicenseDatabase") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property LicenseExpDate() As String
            Get
                Return CType(Me("LicenseExpDate"), String)
            End Get
            Set
                Me("LicenseExpDate") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.SyteLeanSimulator.My.MySettings
            Get
                Return Global.SyteLeanSimulator.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
