Option Strict On
Option Explicit On

Namespace My

    ' The connection strings TTransaction reads by system name, from the host's config file
    ' (applicationSettings/WELVAVEX.AccesoDatos.My.MySettings). An empty one sends TTransaction
    ' to the registry.
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public ReadOnly Property LDOPERACION() As String
            Get
                Return CType(Me("LDOPERACION"),String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public ReadOnly Property LDGENERAL() As String
            Get
                Return CType(Me("LDGENERAL"),String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public ReadOnly Property LDFAS() As String
            Get
                Return CType(Me("LDFAS"),String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public ReadOnly Property LDFASCATALOGO() As String
            Get
                Return CType(Me("LDFASCATALOGO"),String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public ReadOnly Property LDECOMMERCE() As String
            Get
                Return CType(Me("LDECOMMERCE"),String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public ReadOnly Property LDLEALTAD() As String
            Get
                Return CType(Me("LDLEALTAD"),String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public ReadOnly Property LDDASHBOARD() As String
            Get
                Return CType(Me("LDDASHBOARD"),String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public ReadOnly Property LDFACTURAELECTRONICA() As String
            Get
                Return CType(Me("LDFACTURAELECTRONICA"),String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("")>  _
        Public ReadOnly Property LDCHATBOT() As String
            Get
                Return CType(Me("LDCHATBOT"),String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.WELVAVEX.AccesoDatos.My.MySettings
            Get
                Return Global.WELVAVEX.AccesoDatos.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
