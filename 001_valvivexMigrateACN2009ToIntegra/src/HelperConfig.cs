/*
 * Locates the configuration files of an installed ACN2009 program and reads or edits them for the
 * migration to Integra. IsACNInstalled decides which of two file layouts is present and records it
 * in a shared static field. GetConfigValue and GetACN2009DbType resolve file paths from that
 * field, so IsACNInstalled should run first; until then the field holds its default, v3009. Read
 * configuration documents are cached per full path for the life of the process. The migration
 * state is kept in a separate small XML file under the user's application data folder, and two
 * methods switch off features in the settings file on disk.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.IO;

namespace valvivex.Migrate.ACN2009ToIntegra
{
    internal static class HelperConfig
    {
        const string ACNDbConfig_OT = "ExtDbConfig.xml";
        const string ACNSettings_OT = "Acn2009Settings.xml";
        const string ACNDbConfig_NT = "IntegraUserSettings.xml";
        const string ACNSettings_NT = "IntegraSettings.xml";

        /// <summary>
        /// Set only by IsACNInstalled. As an enum field it starts at v3009, the member with value
        /// zero, so every path lookup treats the older layout as current until detection runs.
        /// </summary>
        static ACNInstalledVersion _ACNInstalledVersion;
        /// <summary>
        /// Parsed documents keyed by full path and created lazily. Entries are never reloaded, so a
        /// document already cached does not see later edits to its file on disk, such as those made
        /// by the Disable methods.
        /// </summary>
        static Dictionary<string, XmlDocument> _configs;

        /// <summary>
        /// Checks the newer layout first: settings in the install folder and the database config in
        /// the per-user application data folder. Then it checks the older layout, with both files
        /// in the install folder. When both layouts exist the newer one wins, and when neither does
        /// the stored version is left unchanged.
        /// </summary>
        internal static bool IsACNInstalled()
        {
            //post 3.009
            if (File.Exists(Path.Combine(ACNInstallFolder(), ACNSettings_NT)) &&
                File.Exists(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), @"VALVIVEX\Integra\ACN2009\" + ConfigsTarget.TipoApplicazione + @"\" + ACNDbConfig_NT)))
            {
                _ACNInstalledVersion = ACNInstalledVersion.vPost3009;
                return true;
            }

            //3.009
            if (File.Exists(Path.Combine(ACNInstallFolder(), ACNDbConfig_OT)) &&
                File.Exists(Path.Combine(ACNInstallFolder(), ACNSettings_OT)))
            {
                _ACNInstalledVersion = ACNInstalledVersion.v3009;
                return true;
            }

            return false;
        }

        internal static ACNInstalledVersion ACNInstalledVersion
        {
            get { return _ACNInstalledVersion; }
        }

        static string ACNInstallFolder()
        {
            string sAppFolder;
            switch (ConfigsTarget.TipoApplicazione)
            {
                case "V":
                    sAppFolder = @"VALVIVEX\ACN2009";
                    break;
                case "I":
                // For these types the VALVIVEX folder is preferred, and the DrareFen folder is
                // used only when the VALVIVEX folder is missing under Program Files. The folder's
                // existence is not checked in that case.
                case "P":
                    //l'installazione può finire sia in VALVIVEX che in DrareFen
                    sAppFolder = @"VALVIVEX\ACN2009";
                    if (!Directory.Exists(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), sAppFolder)))
                        sAppFolder = @"DrareFen\Acn 2009";
                    break;
                default:
                    throw new ApplicationException(string.Format("Il tipo applicazione {0} non è gestito", ConfigsTarget.TipoApplicazione));
            }
            return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), sAppFolder); 
        }

        /// <summary>
        /// Loads the file on the first request for a path and returns the same instance afterwards.
        /// A missing or malformed file makes Load throw.
        /// </summary>
        static XmlDocument ConfigDocument(string fullFileName) 
        {
            if (_configs == null)
            {
                _configs = new Dictionary<string, XmlDocument>();
            }

            if (!_configs.ContainsKey(fullFileName))
            {
                _configs.Add(fullFileName, new XmlDocument());
                _configs[fullFileName].Load(fullFileName);
            }

            return _configs[fullFileName]; 
        }

        /// <summary>
        /// Returns the install-folder path for any name under the older layout and for the newer
        /// settings file. Under the newer layout the database config resolves to the per-user
        /// folder, and any other name yields null.
        /// </summary>
        static string GetFullFileNameConfig(string fileName)
        {
            string fullFileName = null;
            if (_ACNInstalledVersion == ACNInstalledVersion.v3009 || fileName == ACNSettings_NT)
            {
                fullFileName = Path.Combine(ACNInstallFolder(), fileName);
            }
            else
            {
                //legge configurazioni su path personale
                if (fileName == ACNDbConfig_NT)
                    fullFileName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), @"VALVIVEX\Integra\ACN2009\" + ConfigsTarget.TipoApplicazione + @"\" + fileName);
            }

            return fullFileName;
        }

        /// <summary>
        /// An absent or empty dbType falls back to Compact35. Otherwise the text must match a
        /// DbMode member name exactly, case included, or Enum.Parse throws.
        /// </summary>
        internal static DbMode GetACN2009DbType()
        {
            string sbType = GetConfigValue(SourceConfigKeys.dbType);
            if (!String.IsNullOrEmpty(sbType))
                return (DbMode)Enum.Parse(typeof(DbMode), sbType);

            return DbMode.Compact35;
        }

        /// <summary>
        /// The key's name is used as an element name searched anywhere in the document, first in
        /// the database config and then in the settings file. An element found in the database
        /// config ends the search even if it has no value attribute. A missing element or attribute
        /// gives an empty string rather than null.
        /// </summary>
        internal static string GetConfigValue(SourceConfigKeys configKey)
        {
            //Stringhe di percorso per accesso a ACNDbConfig e ACN2009Settings
            string fullFileNameDbConfig = (_ACNInstalledVersion == ACNInstalledVersion.v3009) ? GetFullFileNameConfig(ACNDbConfig_OT) : GetFullFileNameConfig(ACNDbConfig_NT);
            string fullFileNameSettings = (_ACNInstalledVersion == ACNInstalledVersion.v3009) ? GetFullFileNameConfig(ACNSettings_OT) : GetFullFileNameConfig(ACNSettings_NT);

            XmlNode n = ConfigDocument(fullFileNameDbConfig).SelectSingleNode(string.Format("//{0}", configKey));
            if (n == null)
                n = ConfigDocument(fullFileNameSettings).SelectSingleNode(string.Format("//{0}", configKey));

            if (n == null)
                return string.Empty;
            if (n.Attributes != null && n.Attributes["value"] != null)
                return n.Attributes["value"].Value;

            return string.Empty;
        }

        internal static void SetMigrationState(string state)
        {
            //accesso all'xml file per aver il riferimento all'xml ad un oggetto XmlDocument
            string fullFileName = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), 
                @"VALVIVEX\Integra\" + ConfigsTarget.ProjectIdentifier + @"\" + ConfigsTarget.TipoApplicazione + @"\AcnMigrationState.xml");

            XmlDocument doc = new XmlDocument();
            // The state text becomes the raw content of the root element, so it must be
            // well-formed XML content. Save overwrites the file and needs its folder to exist
            // already.
            doc.LoadXml(string.Format("<MigrationState>{0}</MigrationState>", state));
            doc.Save(fullFileName);
        }

        internal static string GetMigrationState()
        {
            string sMigrationState = string.Empty;

            //accesso all'xml file per aver il riferimento all'xml ad un oggetto XmlDocument
            string fullFileName = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                @"VALVIVEX\Integra\" + ConfigsTarget.ProjectIdentifier + @"\" + ConfigsTarget.TipoApplicazione + @"\AcnMigrationState.xml");

            if (File.Exists(fullFileName))
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(fullFileName);

                // The XPath "/" selects the document node, so the result is the concatenated text
                // of the whole file. For a file written by SetMigrationState, that is the state
                // text.
                XmlNode node = doc.SelectSingleNode(string.Format("/"));
                if (node != null)
                    sMigrationState = node.InnerText;
            }

            return sMigrationState;
        }

        /// <summary>
        /// disabilitiamo l'attributo di visibilità della ricetta elettronica
        /// </summary>
        internal static void DisableACN2009SendPrescrizione()
        {
            // Prefers the newer settings file name and falls back to the older one. If neither
            // file exists nothing is written.
            string fullFileNameSettingsExist = Path.Combine(ACNInstallFolder(), ACNSettings_NT);

            if (!File.Exists(fullFileNameSettingsExist))
                fullFileNameSettingsExist = Path.Combine(ACNInstallFolder(), ACNSettings_OT);

            if (File.Exists(fullFileNameSettingsExist))
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(fullFileNameSettingsExist);

                //modifica del nodo
                XmlNodeList sendPrescrizioni = doc.SelectNodes("*//feature[@name='prescrizione']");
                if (sendPrescrizioni != null)
                {
                    foreach (XmlNode node in sendPrescrizioni)
                    {
                        // Both attributes are set to "0" on every feature element named
                        // prescrizione below the root element. The document is then saved back to
                        // the same file.
                        node.Attributes["visible"].Value = "0";
                        node.Attributes["active"].Value = "0";
                    }
                }
                //salvataggio
                doc.Save(fullFileNameSettingsExist);
            }
        }

        /// <summary>
        /// disabilitiamo l'attributo di visibilità dei pagamenti INPS
        /// </summary>
        internal static void DisableACN2009SendInps()
        {
            // Same file choice and edit as DisableACN2009SendPrescrizione, applied to feature
            // elements named inps.
            string fullFileNameSettingsExist = Path.Combine(ACNInstallFolder(), ACNSettings_NT);

            if (!File.Exists(fullFileNameSettingsExist))
                fullFileNameSettingsExist = Path.Combine(ACNInstallFolder(), ACNSettings_OT);
            if (File.Exists(fullFileNameSettingsExist))
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(fullFileNameSettingsExist);

                //modifica del nodo
                XmlNodeList sendPrescrizioni = doc.SelectNodes("*//feature[@name='inps']");
                if (sendPrescrizioni != null)
                {
                    foreach (XmlNode node in sendPrescrizioni)
                    {
                        node.Attributes["visible"].Value = "0";
                        node.Attributes["active"].Value = "0";
                    }
                }
                //salvataggio
                doc.Save(fullFileNameSettingsExist);
            }

        }
    }

    /// <summary>
    /// Member names are the text expected in the dbType setting, since GetACN2009DbType parses them
    /// by name.
    /// </summary>
    public enum DbMode
    {
        Compact35,
        SqlServer
    }

    /// <summary>
    /// Each member name doubles as the XML element name that GetConfigValue searches for.
    /// </summary>
    enum SourceConfigKeys
    {
        catalog,
        dbType,
        serverName,
        migrationExecutedWithSuccess
    }

    enum ACNInstalledVersion
    {
        v3009,
        vPost3009
    }
}
