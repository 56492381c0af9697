Option Strict On
Option Explicit On


Namespace My
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "15.9.0.0"),  _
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
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://www.ws-provider.example/WS/facturak/FacturakService/Service1.asmx")>  _
        Public ReadOnly Property GuardataCore_v1_3_FacturakService_Service1() As String
            Get
                Return CType(Me("GuardataCore_v1_3_FacturakService_Service1"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://www.invoicing-one.example/FacturakService/Service1.asmx")>  _
        Public ReadOnly Property GuardataCore_v1_3_FacturakMxService_Service1() As String
            Get
                Return CType(Me("GuardataCore_v1_3_FacturakMxService_Service1"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://www.invoicing-two.example/CFDIService/Service.asmx")>  _
        Public ReadOnly Property GuardataCore_v1_3_FacturakCFDIService_Service() As String
            Get
                Return CType(Me("GuardataCore_v1_3_FacturakCFDIService_Service"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://www.ws-provider.example/WS/facturak/CFDIService/Service.asmx")>  _
        Public ReadOnly Property GuardataCore_v1_3_0_20_FacturakCFDIService_Service() As String
            Get
                Return CType(Me("GuardataCore_v1_3_0_20_FacturakCFDIService_Service"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://www.ws-provider.example/WS/facturak/FacturakService/Service1.asmx")>  _
        Public ReadOnly Property GuardataCore_v1_3_0_20_FacturakMxService_Service1() As String
            Get
                Return CType(Me("GuardataCore_v1_3_0_20_FacturakMxService_Service1"),String)
            End Get
        End Property
    End Class
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.LORVAVEX.MINETRA.Satelites.Guardata.Core.My.MySettings
            Get
                Return Global.LORVAVEX.MINETRA.Satelites.Guardata.Core.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
