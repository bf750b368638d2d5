namespace RallaVik.DMF.Explorer.Properties {
    
    
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.8.0.0")]
    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase {
        
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));
        
        public static Settings Default {
            get {
                return defaultInstance;
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("DMS Explorer")]
        public string SplashWindowTitle {
            get {
                return ((string)(this["SplashWindowTitle"]));
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("RallaVik DMS Explorer")]
        public string ApplicationTitle {
            get {
                return ((string)(this["ApplicationTitle"]));
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute(@"<Canvas xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"" xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml"">
                <Path Fill=""#fff"">
                    <Path.Data>
                        <PathGeometry Figures=""M48.51 28.86V15.31h3.26l3.8 10.8 3.78-10.8h3.15v13.55h-2.14v-10.97l-3.9 10.97h-1.87l-3.91-10.99v10.99h-2.18Zm22.57-3.61c0 1.28-1.27 2.2-2.74 2.21-1.1 0-1.73-.51-1.73-1.34 0-.77 .42-1.19 1.32-1.32l3.15-.44v.9m-6.52 .96c0 1.68 1.28 2.9 3.31 2.89 1.41 0 2.61-.66 3.22-1.77l.08 1.53h1.92v-6.68c0-2.03-1.43-3.37-3.97-3.37-2.41 0-4.01 1.16-4.18 3.18h2c.09-.99 .92-1.54 2.14-1.54s1.98 .57 1.98 1.66v.7l-3.88 .57c-1.68 .22-2.64 1.26-2.64 2.82m10.26-2.11c0 2.97 1.75 5.02 4.73 5.02 2.47 0 4.09-1.45 4.41-3.76h-2.08c-.21 1.25-.96 2.06-2.35 2.06-1.7 0-2.58-1.21-2.58-3.32v-.28c0-2.11 .88-3.3 2.58-3.3 1.39 0 2.11 .79 2.33 2.02h2.06c-.26-2.28-1.89-3.73-4.35-3.73-3 0-4.75 2.02-4.75 5.01v.28m10.920 4.76h0s2.11 .01 2.11 .01v-5.01c0-1.95 1.07-2.96 2.84-2.96 .22 0 .45 .02 .64 .04v-2.04c-.17-.04-.38-.06-.53-.06-1.42 0-2.45 .84-2.98 2.09l-.06-1.9h-2.02v9.83h0Zm14.03-4.76c0 2.11-.94 3.31-2.73 3.32-1.77 0-2.71-1.21-2.71-3.32v-.28c0-2.11 .94-3.3 2.71-3.3s2.73 1.19 2.73 3.3v.28m-7.58 0c0 2.99 1.91 5.02 4.84 5.02s4.86-2.01 4.86-5.02v-.28c0-3-1.9-5.01-4.86-5.01s-4.84 2-4.84 5.01v.28m16.89 4.76l4.77-13.55h-2.3l-3.65 11.05-3.68-11.05h-2.37l4.78 13.55h2.43Zm8.61-9.83h-2.09v9.83h2.09v-9.83h0Zm0-3.71h-2.09v2.29h2.09v-2.29Zm4.02 7.59c.22-1.61 1.12-2.45 2.65-2.45s2.35 .92 2.5 2.45h-5.15Zm-2.21 1.19c0 2.97 1.81 5.02 4.85 5.02 2.47 0 4.11-1.26 4.58-3.32h-2.09c-.28 1-1.11 1.64-2.48 1.64-1.66 0-2.62-1.05-2.71-3.01h7.35c.15-3.35-1.42-5.61-4.64-5.61-3.01 0-4.86 2.02-4.86 5.01v.28m22.48-5.07l-2.05 7.54-2.08-7.54h-2.07l-2.04 7.48-2.04-7.48h-2.11l2.95 9.83h2.22l2.06-7.3 2.08 7.3h2.21l2.98-9.83h-2.09Z"" FillRule=""NonZero""/>
                    </Path.Data>
                </Path>
                <Path Fill=""#ff6658"">
                    <Path.Data>
                        <PathGeometry Figures=""M34.58 28.86H18.28V13.13l2.38 2.39v10.96h11.54V15.52l2.39-2.39v15.72h0Zm-11.66-4.63h7.02v-6.45l-3.52 3.52-3.5-3.52v6.45h0Zm16.31-15.72l-2.39 2.38V31.12H16.01V10.88l-2.38-2.38v25h25.59V8.5Z"" FillRule=""NonZero""/>
                    </Path.Data>
                </Path>
            </Canvas>")]
        public string SplashHeaderContent {
            get {
                return ((string)(this["SplashHeaderContent"]));
            }
        }
    }
}
