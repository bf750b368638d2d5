namespace RallaVik.SharePoint.WebServices.DMF.Properties {
    
    
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.10.0.0")]
    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase {
        
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));
        
        public static Settings Default {
            get {
                return defaultInstance;
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.SpecialSettingAttribute(global::System.Configuration.SpecialSetting.WebServiceUrl)]
        [global::System.Configuration.DefaultSettingValueAttribute("http://portal.example/_vti_bin/lornelorservice.asmx")]
        public string RallaVik_SharePoint_WebServices_DMF_DMF_MessageServiceMOSS {
            get {
                return ((string)(this["RallaVik_SharePoint_WebServices_DMF_DMF_MessageServiceMOSS"]));
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.SpecialSettingAttribute(global::System.Configuration.SpecialSetting.WebServiceUrl)]
        [global::System.Configuration.DefaultSettingValueAttribute("http://portal.example/_vti_bin/rallavik.udn.service.asmx")]
        public string RallaVik_SharePoint_WebServices_DMF_UDN_UdnService {
            get {
                return ((string)(this["RallaVik_SharePoint_WebServices_DMF_UDN_UdnService"]));
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.SpecialSettingAttribute(global::System.Configuration.SpecialSetting.WebServiceUrl)]
        [global::System.Configuration.DefaultSettingValueAttribute("http://portal.example/_layouts/rallavik.edls.service.asmx")]
        public string RallaVik_SharePoint_WebServices_DMF_EDLS_EdlsService {
            get {
                return ((string)(this["RallaVik_SharePoint_WebServices_DMF_EDLS_EdlsService"]));
            }
        }
    }
}
