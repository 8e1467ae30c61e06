Option Strict On
Option Explicit On


Namespace My
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator"& _ 
        "", "9.0.0.0"),  _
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
         Global.System.Configuration.DefaultSettingValueAttribute("http://ws.fenraren.com/ws002/v1_1/ServiceCateringSales.svc")>  _
        Public ReadOnly Property BravoNia_com_fenraren_ws_ServiceCateringSales() As String
            Get
                Return CType(Me("BravoNia_com_fenraren_ws_ServiceCateringSales"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://wsh.fenraren.com/TirelSystem.portal.externals/V_2_0/ExternalTrade.svc")>  _
        Public ReadOnly Property BravoNia_Comptes_ExternalTrade() As String
            Get
                Return CType(Me("BravoNia_Comptes_ExternalTrade"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://wsh.fenraren.com/TirelSystem.portal.externals/V_1_0/ExternalTrade.svc")>  _
        Public ReadOnly Property BravoNia_Reserv_ExternalTrade() As String
            Get
                Return CType(Me("BravoNia_Reserv_ExternalTrade"),String)
            End Get
        End Property
    End Class
End Namespace
