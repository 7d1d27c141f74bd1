Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property USER_FTP() As String
            Get
                Return CType(Me("USER_FTP"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property PASSWORD_FTP() As String
            Get
                Return CType(Me("PASSWORD_FTP"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property USER_MAIL() As String
            Get
                Return CType(Me("USER_MAIL"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property PASSWORD_MAIL() As String
            Get
                Return CType(Me("PASSWORD_MAIL"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property RAGIONE_SOCIALE() As String
            Get
                Return CType(Me("RAGIONE_SOCIALE"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property NOME_PC() As String
            Get
                Return CType(Me("NOME_PC"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property NUMERO_HARD_DISK() As String
            Get
                Return CType(Me("NUMERO_HARD_DISK"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("c:/bratator/netserver/Appoggio")>
        Public ReadOnly Property AREA_APPOGGIO() As String
            Get
                Return CType(Me("AREA_APPOGGIO"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("c:/bratator/netserver")>
        Public ReadOnly Property AREA_LAVORO_PROGRAMMA() As String
            Get
                Return CType(Me("AREA_LAVORO_PROGRAMMA"), String)
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property CODICE_PROGRESSIVO() As Long
            Get
                Return CType(Me("CODICE_PROGRESSIVO"), Long)
            End Get
            Set
                Me("CODICE_PROGRESSIVO") = Value
            End Set
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("ftp://ftp.fileserver.example/fileserver/files_server_out/")>
        Public ReadOnly Property SERVER_FTP() As String
            Get
                Return CType(Me("SERVER_FTP"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("https://service.deltatech.it/FatturazioneXmlUser.svc/rest/")>
        Public ReadOnly Property SERVER_REST() As String
            Get
                Return CType(Me("SERVER_REST"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("smtp.gmail.com")>
        Public ReadOnly Property SERVER_SMTP() As String
            Get
                Return CType(Me("SERVER_SMTP"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("pop.gmail.com")>
        Public ReadOnly Property SERVER_POP3() As String
            Get
                Return CType(Me("SERVER_POP3"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("995")>
        Public ReadOnly Property PORTA_POP3() As Integer
            Get
                Return CType(Me("PORTA_POP3"), Integer)
            End Get
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.NetServer.My.MySettings
            Get
                Return Global.NetServer.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
