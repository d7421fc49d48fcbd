Namespace My
    ' The user-scoped settings that FrmMain_Load restores and BtnExport_Click saves.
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
        Public Property ChildFilePath() As String
            Get
                Return CType(Me("ChildFilePath"), String)
            End Get
            Set(value As String)
                Me("ChildFilePath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property ChildFiles() As Boolean
            Get
                Return CType(Me("ChildFiles"), Boolean)
            End Get
            Set(value As Boolean)
                Me("ChildFiles") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property EmployeeFilePath() As String
            Get
                Return CType(Me("EmployeeFilePath"), String)
            End Get
            Set(value As String)
                Me("EmployeeFilePath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property EmployeeFiles() As Boolean
            Get
                Return CType(Me("EmployeeFiles"), Boolean)
            End Get
            Set(value As Boolean)
                Me("EmployeeFiles") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.SchoolMessenger.My.MySettings
            Get
                Return Global.SchoolMessenger.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
