Option Strict On
Option Explicit On


Namespace My
    
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "15.9.0.0"),  _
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
         Global.System.Configuration.DefaultSettingValueAttribute("server=devlaptop.example;uid=webapplication;pwd=<password>;database=HSM_SMax;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property HSM_APP_LOCAL() As String
            Get
                Return CType(Me("HSM_APP_LOCAL"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("server=devlaptop.example;uid=webapplication;pwd=<password>;database=HSM_SMax;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property HSM_AUDIT_LOCAL() As String
            Get
                Return CType(Me("HSM_AUDIT_LOCAL"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("server=sqlserver1.example;uid=webapplication;pwd=<password>;database=HSM;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property HSM_APP_DEV() As String
            Get
                Return CType(Me("HSM_APP_DEV"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("server=sqlserver1.example;uid=webapplication;pwd=<password>;database=HSM;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property HSM_AUDIT_DEV() As String
            Get
                Return CType(Me("HSM_AUDIT_DEV"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("server=sqlserver1.example;uid=webapplication;pwd=<password>;database=HSM;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property HSM_AUDIT_PROD() As String
            Get
                Return CType(Me("HSM_AUDIT_PROD"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("server=devlaptop.example;uid=webapplication;pwd=<password>;database=HSM_SMax;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property SQL_APP_LOCAL() As String
            Get
                Return CType(Me("SQL_APP_LOCAL"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("server=devlaptop.example;uid=webapplication;pwd=<password>;database=HSM_SMax;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property SQL_AUDIT_LOCAL() As String
            Get
                Return CType(Me("SQL_AUDIT_LOCAL"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("server=sqlserver1.example;uid=webapplication;pwd=<password>;database=HSM;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property SQL_APP_DEV() As String
            Get
                Return CType(Me("SQL_APP_DEV"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("server=sqlserver1.example;uid=webapplication;pwd=<password>;database=HSM;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property SQL_AUDIT_DEV() As String
            Get
                Return CType(Me("SQL_AUDIT_DEV"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("server=sqlserver1.example;uid=webapplication;pwd=<password>;database=HSM;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property SQL_APP_PROD() As String
            Get
                Return CType(Me("SQL_APP_PROD"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("server=sqlserver1.example;uid=webapplication;pwd=<password>;database=HSM;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property SQL_AUDIT_PROD() As String
            Get
                Return CType(Me("SQL_AUDIT_PROD"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("server=sqlserver1.example,1433;uid=webapplication;pwd=<password>;database=HSM;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property HSM_APP_PROD() As String
            Get
                Return CType(Me("HSM_APP_PROD"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("server=sqlserver2.example;uid=CustomerCare;pwd=<password>;database=CustomerCareMI;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property CUSTOMERCARE_APP_LOCAL() As String
            Get
                Return CType(Me("CUSTOMERCARE_APP_LOCAL"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("server=sqlserver2.example;uid=CustomerCare;pwd=<password>;database=CustomerCareMI;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property CUSTOMERCARE_AUDIT_LOCAL() As String
            Get
                Return CType(Me("CUSTOMERCARE_AUDIT_LOCAL"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("server=sqlserver2.example;uid=CustomerCare;pwd=<password>;database=CustomerCareMI;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property CUSTOMERCARE_APP_DEV() As String
            Get
                Return CType(Me("CUSTOMERCARE_APP_DEV"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("server=sqlserver2.example;uid=CustomerCare;pwd=<password>;database=CustomerCareMI;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property CUSTOMERCARE_AUDIT_DEV() As String
            Get
                Return CType(Me("CUSTOMERCARE_AUDIT_DEV"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("server=sqlserver2.example;uid=CustomerCare;pwd=<password>;database=CustomerCareMI;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property CUSTOMERCARE_APP_PROD() As String
            Get
                Return CType(Me("CUSTOMERCARE_APP_PROD"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("server=sqlserver2.example;uid=CustomerCare;pwd=<password>;database=CustomerCareMI;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property CUSTOMERCARE_AUDIT_PROD() As String
            Get
                Return CType(Me("CUSTOMERCARE_AUDIT_PROD"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("server=10.55.15.138\SQLExpress;uid=KeyCodeAccess;pwd=<password>;database=KeyCode;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property KEYCODE_APP_LOCAL() As String
            Get
                Return CType(Me("KEYCODE_APP_LOCAL"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("server=10.55.15.138\SQLExpress;uid=KeyCodeAccess;pwd=<password>;database=KeyCode;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property KEYCODE_AUDIT_LOCAL() As String
            Get
                Return CType(Me("KEYCODE_AUDIT_LOCAL"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("server=10.55.15.138\SQLExpress;uid=KeyCodeAccess;pwd=<password>;database=KeyCode;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property KEYCODE_APP_DEV() As String
            Get
                Return CType(Me("KEYCODE_APP_DEV"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("server=10.55.15.138\SQLExpress;uid=KeyCodeAccess;pwd=<password>;database=KeyCode;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property KEYCODE_AUDIT_DEV() As String
            Get
                Return CType(Me("KEYCODE_AUDIT_DEV"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("server=10.55.15.138\SQLExpress;uid=KeyCodeAccess;pwd=<password>;database=KeyCode;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property KEYCODE_APP_PROD() As String
            Get
                Return CType(Me("KEYCODE_APP_PROD"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("server=10.55.15.138\SQLExpress;uid=KeyCodeAccess;pwd=<password>;database=KeyCode;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property KEYCODE_AUDIT_PROD() As String
            Get
                Return CType(Me("KEYCODE_AUDIT_PROD"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.ConnectionString),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Data Source=10.55.15.138\SQLEXPRESS;Initial Catalog=KeyCode;Persist Security Info=True;User ID=KeyCodeAccess;Password=<password>;Pooling='true';Max Pool Size='400'")>  _
        Public ReadOnly Property KeyCodeConnectionString() As String
            Get
                Return CType(Me("KeyCodeConnectionString"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("LDAP://{0}")>  _
        Public ReadOnly Property LDAP_PATH() As String
            Get
                Return CType(Me("LDAP_PATH"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("10.11.127.54")>  _
        Public ReadOnly Property SMTP_SERVER() As String
            Get
                Return CType(Me("SMTP_SERVER"),String)
            End Get
        End Property
    End Class
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.PrilaTor.My.MySettings
            Get
                Return Global.PrilaTor.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
