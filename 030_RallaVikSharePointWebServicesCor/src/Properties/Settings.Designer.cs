namespace RallaVik.SharePoint.WebServices.Core.Properties {
    
    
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
        [global::System.Configuration.DefaultSettingValueAttribute("http://portal.example/_vti_bin/authentication.asmx")]
        public string RallaVik_SharePoint_WebServices_Core_Authentication_Authentication {
            get {
                return ((string)(this["RallaVik_SharePoint_WebServices_Core_Authentication_Authentication"]));
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.SpecialSettingAttribute(global::System.Configuration.SpecialSetting.WebServiceUrl)]
        [global::System.Configuration.DefaultSettingValueAttribute("http://portal.example/_vti_bin/copy.asmx")]
        public string RallaVik_SharePoint_WebServices_Core_Copy_Copy {
            get {
                return ((string)(this["RallaVik_SharePoint_WebServices_Core_Copy_Copy"]));
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.SpecialSettingAttribute(global::System.Configuration.SpecialSetting.WebServiceUrl)]
        [global::System.Configuration.DefaultSettingValueAttribute("http://portal.example/_vti_bin/lists.asmx")]
        public string RallaVik_SharePoint_WebServices_Core_Lists_Lists {
            get {
                return ((string)(this["RallaVik_SharePoint_WebServices_Core_Lists_Lists"]));
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.SpecialSettingAttribute(global::System.Configuration.SpecialSetting.WebServiceUrl)]
        [global::System.Configuration.DefaultSettingValueAttribute("http://portal.example/_vti_bin/dspsts.asmx")]
        public string RallaVik_SharePoint_WebServices_Core_ListsData_StsAdapter {
            get {
                return ((string)(this["RallaVik_SharePoint_WebServices_Core_ListsData_StsAdapter"]));
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.SpecialSettingAttribute(global::System.Configuration.SpecialSetting.WebServiceUrl)]
        [global::System.Configuration.DefaultSettingValueAttribute("http://portal.example/_vti_bin/search.asmx")]
        public string RallaVik_SharePoint_WebServices_Core_Search_QueryService {
            get {
                return ((string)(this["RallaVik_SharePoint_WebServices_Core_Search_QueryService"]));
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.SpecialSettingAttribute(global::System.Configuration.SpecialSetting.WebServiceUrl)]
        [global::System.Configuration.DefaultSettingValueAttribute("http://portal.example/_vti_bin/SocialDataService.asmx")]
        public string RallaVik_SharePoint_WebServices_Core_SocialData_SocialDataService {
            get {
                return ((string)(this["RallaVik_SharePoint_WebServices_Core_SocialData_SocialDataService"]));
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.SpecialSettingAttribute(global::System.Configuration.SpecialSetting.WebServiceUrl)]
        [global::System.Configuration.DefaultSettingValueAttribute("http://portal.example/_vti_bin/TaxonomyClientService.asmx")]
        public string RallaVik_SharePoint_WebServices_Core_Taxonomy_Taxonomy_x0020_web_x0020_service {
            get {
                return ((string)(this["RallaVik_SharePoint_WebServices_Core_Taxonomy_Taxonomy_x0020_web_x0020_service"]));
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.SpecialSettingAttribute(global::System.Configuration.SpecialSetting.WebServiceUrl)]
        [global::System.Configuration.DefaultSettingValueAttribute("http://portal.example/_vti_bin/usergroup.asmx")]
        public string RallaVik_SharePoint_WebServices_Core_UserGroup_UserGroup {
            get {
                return ((string)(this["RallaVik_SharePoint_WebServices_Core_UserGroup_UserGroup"]));
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.SpecialSettingAttribute(global::System.Configuration.SpecialSetting.WebServiceUrl)]
        [global::System.Configuration.DefaultSettingValueAttribute("http://portal.example/_vti_bin/versions.asmx")]
        public string RallaVik_SharePoint_WebServices_Core_Versions_Versions {
            get {
                return ((string)(this["RallaVik_SharePoint_WebServices_Core_Versions_Versions"]));
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.SpecialSettingAttribute(global::System.Configuration.SpecialSetting.WebServiceUrl)]
        [global::System.Configuration.DefaultSettingValueAttribute("http://portal.example/_vti_bin/views.asmx")]
        public string RallaVik_SharePoint_WebServices_Core_Views_Views {
            get {
                return ((string)(this["RallaVik_SharePoint_WebServices_Core_Views_Views"]));
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.SpecialSettingAttribute(global::System.Configuration.SpecialSetting.WebServiceUrl)]
        [global::System.Configuration.DefaultSettingValueAttribute("http://portal.example/_vti_bin/Webs.asmx")]
        public string RallaVik_SharePoint_WebServices_Core_Webs_Webs {
            get {
                return ((string)(this["RallaVik_SharePoint_WebServices_Core_Webs_Webs"]));
            }
        }
    }
}
