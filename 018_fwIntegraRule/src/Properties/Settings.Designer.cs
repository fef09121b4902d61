namespace fwIntegraRule.Properties
{
    using System.CodeDom.Compiler;
    using System.Configuration;
    using System.Diagnostics;

    [GeneratedCode("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0")]
    internal sealed class Settings : ApplicationSettingsBase
    {
        private static Settings defaultInstance = ((Settings)(SettingsBase.Synchronized(new Settings())));

        public static Settings Default
        {
            get
            {
                return defaultInstance;
            }
        }

        [ApplicationScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("valvivex.IntegraDOGE.Host.exe")]
        public string HostAppName
        {
            get { return ((string)(this["HostAppName"])); }
        }

        [ApplicationScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("VALVIVEX\\Integra")]
        public string HostAppPath
        {
            get { return ((string)(this["HostAppPath"])); }
        }

        [ApplicationScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("P")]
        public string AccCode
        {
            get { return ((string)(this["AccCode"])); }
        }
    }
}
