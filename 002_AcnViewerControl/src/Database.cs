/*
 * Exposes the viewer's database settings, reading each one from the config file on every access.
 * When that file is still empty, it fills it from the ACN application's own settings. RetrieveData
 * uses IsSqlCE and the names here to build its connection.
 */
using System;
using System.Data.SqlServerCe;
using System.IO;

namespace AcnViewerControl
{
    public class Database
    {        
        public string SqlType { get { return AcnViewerConfig.GetValue("dbType"); } }
        public string SqlCEPath { get { return AcnViewerConfig.GetValue("sqlCEPath"); } }
        public string SqlServerName { get { return AcnViewerConfig.GetValue("sqlServerName"); } }
        public string SqlServerInstanceName { get { return Consts.ACN2009SqlServerInstanceName; } }
        public string Catalog { get { return Consts.ACN2009SqlServerCatalog; } }
        public bool IsSqlCE { get { return SqlType == Consts.dbTypeSqlCE; } }

        public void UpdateDatabaseConfig(string dbTypeACN, string serverNameACN, string acnSqlCE)
        {
            // The argument order differs from UpdateConfig, where the SqlCE path is second and the
            // server name third.
            AcnViewerConfig.UpdateConfig(dbTypeACN, acnSqlCE, serverNameACN);
        }

        public void InitDatabaseConfig()
        {
            // Runs only when all three settings are empty, so an existing configuration is never
            // overwritten.
            if (String.IsNullOrEmpty(SqlType) && String.IsNullOrEmpty(SqlCEPath) && String.IsNullOrEmpty(SqlServerName))
            {
                string dbTypeACN, serverNameACN;
                dbTypeACN = serverNameACN = null;
                string sqlCEPath = null;
                XmlHelper.GetACNDatabaseConfig(out dbTypeACN, out serverNameACN);
                // An empty or "0" type starts a search for the SqlCE file under the ACN data
                // folder, keeping the first match found at any depth.
                if (String.IsNullOrEmpty(dbTypeACN) ||  dbTypeACN == Consts.dbTypeSqlCE)
                {
                    string[] files = System.IO.Directory.Exists(Consts.ACN2009AppDataPath) ? System.IO.Directory.GetFiles(Consts.ACN2009AppDataPath, Consts.ACN2009SqlCEFilename, SearchOption.AllDirectories) : null;
                    if (files != null && files.Length > 0)
                        sqlCEPath = files[0];
                }
                if (!String.IsNullOrEmpty(dbTypeACN))
                {
                    // Writes only when the type is known and at least one location was found; it
                    // stores the location that matches the type and passes the other as null.
                    if (!String.IsNullOrEmpty(serverNameACN) || !String.IsNullOrEmpty(sqlCEPath))
                        UpdateDatabaseConfig(dbTypeACN, dbTypeACN == Consts.dbTypeSqlCE ? null : serverNameACN, dbTypeACN == Consts.dbTypeSqlCE ? sqlCEPath : null);
                }
            } 
        }
    }
}
