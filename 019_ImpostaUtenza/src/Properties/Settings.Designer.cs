namespace ImpostaUtenza.Properties
{
    using System.CodeDom.Compiler;
    using System.Configuration;
    using System.Diagnostics;

    [GeneratedCode("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0")]
    internal sealed class Settings : ApplicationSettingsBase
    {
        private static Settings defaultInstance = ((Settings)(SettingsBase.Synchronized(new Settings())));

        public Settings()
        {
        }

        public static Settings Default
        {
            get
            {
                return defaultInstance;
            }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("1")]
        public string TipoIntegrazione
        {
            get { return ((string)(this["TipoIntegrazione"])); }
            set { this["TipoIntegrazione"] = value; }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("3 of 9 Barcode")]
        public string BarcodeFontSimbolo
        {
            get { return ((string)(this["BarcodeFontSimbolo"])); }
            set { this["BarcodeFontSimbolo"] = value; }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("OCR-A BT")]
        public string BarcodeFontCodice
        {
            get { return ((string)(this["BarcodeFontCodice"])); }
            set { this["BarcodeFontCodice"] = value; }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("22")]
        public int BarcodeFontSizeSimbolo
        {
            get { return ((int)(this["BarcodeFontSizeSimbolo"])); }
            set { this["BarcodeFontSizeSimbolo"] = value; }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("10")]
        public int BarcodeFontSizeCodice
        {
            get { return ((int)(this["BarcodeFontSizeCodice"])); }
            set { this["BarcodeFontSizeCodice"] = value; }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("5.4")]
        public float BarcodeLeftSimbolo
        {
            get { return ((float)(this["BarcodeLeftSimbolo"])); }
            set { this["BarcodeLeftSimbolo"] = value; }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("55.5")]
        public float BarcodeLeftCodice
        {
            get { return ((float)(this["BarcodeLeftCodice"])); }
            set { this["BarcodeLeftCodice"] = value; }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("20.8")]
        public float BarcodeTopSimbolo
        {
            get { return ((float)(this["BarcodeTopSimbolo"])); }
            set { this["BarcodeTopSimbolo"] = value; }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("15.7")]
        public float BarcodeTopCodice
        {
            get { return ((float)(this["BarcodeTopCodice"])); }
            set { this["BarcodeTopCodice"] = value; }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("60")]
        public int BarcodeWidthSimbolo
        {
            get { return ((int)(this["BarcodeWidthSimbolo"])); }
            set { this["BarcodeWidthSimbolo"] = value; }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("40")]
        public int BarcodeWidthCodice
        {
            get { return ((int)(this["BarcodeWidthCodice"])); }
            set { this["BarcodeWidthCodice"] = value; }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("10")]
        public int BarcodeHeightSimbolo
        {
            get { return ((int)(this["BarcodeHeightSimbolo"])); }
            set { this["BarcodeHeightSimbolo"] = value; }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("6")]
        public int BarcodeHeightCodice
        {
            get { return ((int)(this["BarcodeHeightCodice"])); }
            set { this["BarcodeHeightCodice"] = value; }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("True")]
        public bool SetInfoConnector
        {
            get { return ((bool)(this["SetInfoConnector"])); }
            set { this["SetInfoConnector"] = value; }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("True")]
        public bool SetMenu
        {
            get { return ((bool)(this["SetMenu"])); }
            set { this["SetMenu"] = value; }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("True")]
        public bool SetBarcode
        {
            get { return ((bool)(this["SetBarcode"])); }
            set { this["SetBarcode"] = value; }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("Servizi SAU")]
        public string DescrizioneIntegrazione
        {
            get { return ((string)(this["DescrizioneIntegrazione"])); }
            set { this["DescrizioneIntegrazione"] = value; }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("valvivex.IntegraDOGE.Connector.PrescrizioneBridge")]
        public string PrescrizioneConnector
        {
            get { return ((string)(this["PrescrizioneConnector"])); }
            set { this["PrescrizioneConnector"] = value; }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("valvivex.IntegraDOGE.Connector.StudioBridge")]
        public string StudioConnector
        {
            get { return ((string)(this["StudioConnector"])); }
            set { this["StudioConnector"] = value; }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("valvivex.IntegraDOGE.Host")]
        public string HostName
        {
            get { return ((string)(this["HostName"])); }
            set { this["HostName"] = value; }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("valvivex.IntegraACN2009.Connector.PrescrizioneBridge")]
        public string PrescrizioneConnectorForceUninstall
        {
            get { return ((string)(this["PrescrizioneConnectorForceUninstall"])); }
            set { this["PrescrizioneConnectorForceUninstall"] = value; }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("valvivex.IntegraACN2009.Connector.StudioBridge")]
        public string StudioConnectorForceUninstall
        {
            get { return ((string)(this["StudioConnectorForceUninstall"])); }
            set { this["StudioConnectorForceUninstall"] = value; }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("UMB")]
        public string CatalogoPrestazioni
        {
            get { return ((string)(this["CatalogoPrestazioni"])); }
            set { this["CatalogoPrestazioni"] = value; }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("False")]
        public bool IntegraCatalogoPersonale
        {
            get { return ((bool)(this["IntegraCatalogoPersonale"])); }
            set { this["IntegraCatalogoPersonale"] = value; }
        }

        [UserScopedSetting()]
        [DebuggerNonUserCode()]
        [DefaultSettingValue("True")]
        public bool SetCatalog
        {
            get { return ((bool)(this["SetCatalog"])); }
            set { this["SetCatalog"] = value; }
        }
    }
}
