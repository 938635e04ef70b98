Namespace My

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "16.10.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Data Source=devbox1.example;Initial Catalog=CE_DATA;Integrated Security=True")>  _
        Public ReadOnly Property CE_DATAConnectionString() As String
            Get
                Return CType(Me("CE_DATAConnectionString"),String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Data Source=devbox1.example;Initial Catalog=MIRATIX_DATA;Integrated Security=True")>  _
        Public ReadOnly Property MIRATIX_DATAConnectionString() As String
            Get
                Return CType(Me("MIRATIX_DATAConnectionString"),String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Data Source=devbox2.example\SQLSERVER2012;Initial Catalog=MIRATIX_DATA;Integrated Security=True")>  _
        Public ReadOnly Property MIRATIX_DATAConnectionString1() As String
            Get
                Return CType(Me("MIRATIX_DATAConnectionString1"),String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Data Source=devbox2.example\SQLSERVER2012;Initial Catalog=MIRATIX_DATA_V3;Integrated Security=True")>  _
        Public ReadOnly Property MIRATIX_DATA_V3ConnectionString() As String
            Get
                Return CType(Me("MIRATIX_DATA_V3ConnectionString"),String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Data Source=devbox3.example;Initial Catalog=MIRATIX_DATA;Integrated Security=True")>  _
        Public ReadOnly Property MIRATIX_DATAConnectionString2() As String
            Get
                Return CType(Me("MIRATIX_DATAConnectionString2"),String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Data Source=devbox4.example\SQLEXPRESS;Initial Catalog=MIRATIX_DATA_ZALRALIX;Persist Security Info=True")>  _
        Public ReadOnly Property MIRATIX_DATA_ZALRALIXConnectionString() As String
            Get
                Return CType(Me("MIRATIX_DATA_ZALRALIXConnectionString"),String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Data Source=devbox5.example\SQLEXPRESS;Initial Catalog=MIRATIX_DATA_ZALRALIX;Persist Security Info=True")>  _
        Public ReadOnly Property MIRATIX_DATA_ZALRALIXConnectionString1() As String
            Get
                Return CType(Me("MIRATIX_DATA_ZALRALIXConnectionString1"),String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Data Source=dbserver.example\SQLEXPRESS;Initial Catalog=MIRATIX_DATA_ZALRALIX;Persist Security Info=True")>  _
        Public ReadOnly Property MIRATIX_DATA_ZALRALIXConnectionString2() As String
            Get
                Return CType(Me("MIRATIX_DATA_ZALRALIXConnectionString2"),String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Data Source=devbox6.example\SQLEXPRESS;Initial Catalog=MIRATIX_DATA_ZALRALIX;Persist Security Info=True")>  _
        Public ReadOnly Property MIRATIX_DATA_ZALRALIXConnectionString3() As String
            Get
                Return CType(Me("MIRATIX_DATA_ZALRALIXConnectionString3"),String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("UseDevelopmentStorage=true")>  _
        Public ReadOnly Property StorageConnectionString() As String
            Get
                Return CType(Me("StorageConnectionString"),String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://api-cpe.sunat.gob.pe")>  _
        Public ReadOnly Property UrlApiSunatGRE() As String
            Get
                Return CType(Me("UrlApiSunatGRE"),String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://gre-test.nubefact.com")>  _
        Public ReadOnly Property UrlApiNubefactGRE() As String
            Get
                Return CType(Me("UrlApiNubefactGRE"),String)
            End Get
        End Property
    End Class
End Namespace
