Namespace My

    ' The program's three settings; their values are in App.config.
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' Synchronized wraps the new instance so that its members are used by one thread at a
        ''' time, and every caller shares this one wrapper through Default.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>
        ''' Application-scoped settings are read-only at run time and are never written back by
        ''' Save, which is why each property has only a getter.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute()>
        Public ReadOnly Property connstring_int() As String
            Get
                ' The indexer looks the value up by the setting's name, and CType turns the stored
                ' Object into a String.
                Return CType(Me("connstring_int"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()>
        Public ReadOnly Property connstring_prod() As String
            Get
                Return CType(Me("connstring_prod"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()>
        Public ReadOnly Property temppfad() As String
            Get
                Return CType(Me("temppfad"), String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' HideModuleName lets code write My.Settings without naming this module.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global._korr_boersenabrechnung.My.MySettings
            Get
                Return Global._korr_boersenabrechnung.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
