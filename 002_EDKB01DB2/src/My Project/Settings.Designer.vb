'------------------------------------------------------------------------------
' Settings of EDKB01DB2. The values are in app.config (applicationSettings).
'------------------------------------------------------------------------------

Option Strict On
Option Explicit On

Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property DataSource() As String
            Get
                Return CType(Me("DataSource"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property UserID() As String
            Get
                Return CType(Me("UserID"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property Password() As String
            Get
                Return CType(Me("Password"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property HOSTConn() As String
            Get
                Return CType(Me("HOSTConn"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property ZVConn() As String
            Get
                Return CType(Me("ZVConn"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property BLConn() As String
            Get
                Return CType(Me("BLConn"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property JournaleConn() As String
            Get
                Return CType(Me("JournaleConn"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property DB2Connection() As String
            Get
                Return CType(Me("DB2Connection"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property Debug() As Boolean
            Get
                Return CType(Me("Debug"), Boolean)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property MaxRows() As String
            Get
                Return CType(Me("MaxRows"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property UpdateStatus() As String
            Get
                Return CType(Me("UpdateStatus"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property KubeMail() As String
            Get
                Return CType(Me("KubeMail"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property OKMail() As String
            Get
                Return CType(Me("OKMail"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property OKStatus() As Integer
            Get
                Return CType(Me("OKStatus"), Integer)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property ProvStatus() As Integer
            Get
                Return CType(Me("ProvStatus"), Integer)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property OKStatauDelete() As Integer
            Get
                Return CType(Me("OKStatauDelete"), Integer)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property ProvStatusDelete() As Integer
            Get
                Return CType(Me("ProvStatusDelete"), Integer)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property DB2HostSelect() As String
            Get
                Return CType(Me("DB2HostSelect"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property DB2ZVSelect() As String
            Get
                Return CType(Me("DB2ZVSelect"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property DB2BLSelect() As String
            Get
                Return CType(Me("DB2BLSelect"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property DB2HOSTSelectDelete() As String
            Get
                Return CType(Me("DB2HOSTSelectDelete"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property DB2ZVSelectDelete() As String
            Get
                Return CType(Me("DB2ZVSelectDelete"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property DB2BLSelectDelete() As String
            Get
                Return CType(Me("DB2BLSelectDelete"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property DB2HOSTUpdate() As String
            Get
                Return CType(Me("DB2HOSTUpdate"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property DB2ZVUpdate() As String
            Get
                Return CType(Me("DB2ZVUpdate"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property DB2BLUpdate() As String
            Get
                Return CType(Me("DB2BLUpdate"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property DB2HOSTUpdateDelete() As String
            Get
                Return CType(Me("DB2HOSTUpdateDelete"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property DB2ZVUpdateDelete() As String
            Get
                Return CType(Me("DB2ZVUpdateDelete"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property DB2BLUpdateDelete() As String
            Get
                Return CType(Me("DB2BLUpdateDelete"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property StatusUpdateHost() As String
            Get
                Return CType(Me("StatusUpdateHost"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property StatusUpdateZV() As String
            Get
                Return CType(Me("StatusUpdateZV"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property StatusUpdateBL() As String
            Get
                Return CType(Me("StatusUpdateBL"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property SQL_Empty_HOST() As String
            Get
                Return CType(Me("SQL_Empty_HOST"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property SQL_Empty_ZV() As String
            Get
                Return CType(Me("SQL_Empty_ZV"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property SQL_Empty_BL() As String
            Get
                Return CType(Me("SQL_Empty_BL"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property SQL_HOST_Check_Dokumentid() As String
            Get
                Return CType(Me("SQL_HOST_Check_Dokumentid"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property SQL_ZV_Check_Dokumentid() As String
            Get
                Return CType(Me("SQL_ZV_Check_Dokumentid"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property SQL_BL_Check_Dokumentid() As String
            Get
                Return CType(Me("SQL_BL_Check_Dokumentid"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property SQL_HOST_Check_Dokumentid_del() As String
            Get
                Return CType(Me("SQL_HOST_Check_Dokumentid_del"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property SQL_ZV_Check_Dokumentid_del() As String
            Get
                Return CType(Me("SQL_ZV_Check_Dokumentid_del"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property SQL_BL_Check_Dokumentid_del() As String
            Get
                Return CType(Me("SQL_BL_Check_Dokumentid_del"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property SQL_HOST_Update_Loadid() As String
            Get
                Return CType(Me("SQL_HOST_Update_Loadid"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property SQL_ZV_Update_LoadID() As String
            Get
                Return CType(Me("SQL_ZV_Update_LoadID"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property SQL_BL_Update_Loadid() As String
            Get
                Return CType(Me("SQL_BL_Update_Loadid"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property SQL_HOST_Delete() As String
            Get
                Return CType(Me("SQL_HOST_Delete"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property SQL_ZV_Delete() As String
            Get
                Return CType(Me("SQL_ZV_Delete"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute()> _
        Public ReadOnly Property SQL_BL_Delete() As String
            Get
                Return CType(Me("SQL_BL_Delete"), String)
            End Get
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.EDKB01DB2.My.MySettings
            Get
                Return Global.EDKB01DB2.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
