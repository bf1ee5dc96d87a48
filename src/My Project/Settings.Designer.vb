Namespace My

    'The program's settings (app.config): the connection strings of the text source (ODBC), the
    'source database (OLE DB) and the destination (SQL Server).
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Public Shared ReadOnly Property [Default] As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property SourceConnection() As String
            Get
                Return CType(Me("SourceConnection"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property SourceDatabaseConnection() As String
            Get
                Return CType(Me("SourceDatabaseConnection"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property DestinationConnection() As String
            Get
                Return CType(Me("DestinationConnection"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.PrivaRia.My.MySettings
            Get
                Return Global.PrivaRia.My.MySettings.Default
            End Get
        End Property
    End Module

End Namespace
