/*
 * Reads value attributes from XML settings files, both the viewer's own config and the ACN
 * application's user settings.
 */
using System.Xml;
using System.IO;

namespace AcnViewerControl
{
    class XmlHelper
    {
        internal static void GetACNDatabaseConfig(out string dbTypeACN, out string serverNameACN)
        {
            // Both outputs stay null when the data folder or the settings file is missing; with
            // several matches in subfolders, only the first is read.
            dbTypeACN = serverNameACN = null;
            if (!System.IO.Directory.Exists(Consts.ACN2009AppDataPath))
                return;
            string[] files = System.IO.Directory.GetFiles(Consts.ACN2009AppDataPath, Consts.ACN2009UserSettingFilename, SearchOption.AllDirectories);
            if (files.Length > 0)
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(files[0]);
                dbTypeACN = GetValue(doc, "dbType");
                serverNameACN = GetValue(doc, "serverName");
            }
        }

        internal static string GetValue(XmlDocument xmlDoc, string key)
        {
            if (xmlDoc != null)
            {
                // The //key XPath finds the first element with that name anywhere in the document;
                // a null document, a missing node or a missing value attribute gives null.
                XmlNode node = xmlDoc.SelectSingleNode(string.Format("//{0}", key));
                if (node != null && node.Attributes != null && node.Attributes["value"] != null)
                    return node.Attributes["value"].Value;
            }
            return null;
        }
    }
}
