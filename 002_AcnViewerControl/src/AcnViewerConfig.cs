/*
 * Keeps the viewer's database settings in an XML file under roaming AppData. Each read reloads the
 * file, so a write by UpdateConfig shows up on the next GetValue call, and with no file every
 * value is null.
 */
using System;
using System.Xml;
using System.IO;

namespace AcnViewerControl
{
    class AcnViewerConfig
    {
        private static string FullFilename()
        {
            return System.IO.Path.Combine(Consts.ACNViewerConfigPath, Consts.ACNViewerConfigFilename);
        }

        /// <summary>
        /// Returns null instead of throwing when the file does not exist, and XmlHelper.GetValue
        /// turns that null document into a null value.
        /// </summary>
        private static XmlDocument GetConfig()
        {
            if (File.Exists(FullFilename()))
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(FullFilename());
                return doc;
            }
            return null;
        }

        internal static string GetValue(string key)
        {
            return XmlHelper.GetValue(GetConfig(), key);            
        }

        internal static void UpdateConfig(string dbType, string sqlCEPath, string sqlServerName)
        {
            if (!File.Exists(FullFilename()))
            {
                FileInfo fi = new FileInfo(FullFilename());
                fi.Directory.Create();                
            }
            // Append is false, so the whole file is replaced with one element each for dbType,
            // sqlCEPath and sqlServerName, with null or empty inputs becoming empty value
            // attributes.
            using(StreamWriter sw = new StreamWriter(FullFilename(), false))
            {
                string data = string.Format("<AcnViewerSettings><dbType value=\"{0}\"/><sqlCEPath value=\"{1}\"/><sqlServerName value=\"{2}\"/></AcnViewerSettings>",
                    String.IsNullOrEmpty(dbType)?string.Empty:dbType, 
                    String.IsNullOrEmpty(sqlCEPath)?string.Empty:sqlCEPath,
                    String.IsNullOrEmpty(sqlServerName)?string.Empty:sqlServerName);
                sw.WriteLine(data);
            }            
        }

        public static bool IsConfigured()
        {
            string dbType = GetValue("dbType");
            // True only for dbType "0" with a sqlCEPath, or "1" with a sqlServerName; any other
            // dbType, or an empty location, means not configured.
            return (!String.IsNullOrEmpty(dbType)
                && ((dbType == Consts.dbTypeSqlCE && !String.IsNullOrEmpty(GetValue("sqlCEPath")))
                || (dbType == Consts.dbTypeSqlServer && !String.IsNullOrEmpty(GetValue("sqlServerName")))));
        }
    }
}
