' User settings of the program (user.config): the main window's size, place and state, and the
' addresses of the vendor's servers (update version file, notifications, web sync).
Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared ReadOnly defaultInstance As MySettings =
            CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property WindowWidth() As Double
            Get
                Return CType(Me("WindowWidth"), Double)
            End Get
            Set(ByVal value As Double)
                Me("WindowWidth") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property WindowHeight() As Double
            Get
                Return CType(Me("WindowHeight"), Double)
            End Get
            Set(ByVal value As Double)
                Me("WindowHeight") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property WindowLocationX() As Double
            Get
                Return CType(Me("WindowLocationX"), Double)
            End Get
            Set(ByVal value As Double)
                Me("WindowLocationX") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property WindowLocationY() As Double
            Get
                Return CType(Me("WindowLocationY"), Double)
            End Get
            Set(ByVal value As Double)
                Me("WindowLocationY") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property WindowState() As String
            Get
                Return CType(Me("WindowState"), String)
            End Get
            Set(ByVal value As String)
                Me("WindowState") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://www.vendor.example/versinfo.txt")>
        Public Property UpdateVersionURL() As String
            Get
                Return CType(Me("UpdateVersionURL"), String)
            End Get
            Set(ByVal value As String)
                Me("UpdateVersionURL") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://www.vendor.example/notify")>
        Public Property NotifyURL() As String
            Get
                Return CType(Me("NotifyURL"), String)
            End Get
            Set(ByVal value As String)
                Me("NotifyURL") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://www.chartsync.example/syncdb/aqsyncdb_1.php")>
        Public Property SyncURL() As String
            Get
                Return CType(Me("SyncURL"), String)
            End Get
            Set(ByVal value As String)
                Me("SyncURL") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.Aquarius3.My.MySettings
            Get
                Return Global.Aquarius3.My.MySettings.Default
            End Get
        End Property
    End Module

End Namespace
