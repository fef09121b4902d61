/*
 * Holds the fixed strings and folder paths the viewer shares: status and document type labels,
 * file names, the SQL Server catalog and instance, and the two dbType codes kept in the config
 * file.
 */
using System;

namespace AcnViewerControl
{
    class Consts
    {
        // sac status
        internal const string StatoSACNonDefinito = "Non definito"; 
        /// <summary>
        /// These labels are the same text that the CASE in RetrieveData.GetDocuments produces for
        /// Stato, so one of them can be passed as its statoDocumento filter.
        /// </summary>
        internal const string StatoSACDaInviare = "Da Inviare";
        internal const string StatoSACInviato = "Inviato";
        internal const string StatoSACFallito = "Fallito";
        internal const string StatoSACAnnullato = "Annullato";
        internal const string StatoSACDaConfermare = "Da confermare";
        internal const string StatoSACNonConfermato = "Non confermato";
        // document type
        internal const string TipoDocumentoINPS = "Certificato INPS";
        internal const string TipoDocumentoPrescrFarma = "Prescrizione Farmaceutica";
        internal const string TipoDocumentoPrescrSpec = "Prescrizione Specialistica";

        /// <summary>
        /// XmlHelper.GetACNDatabaseConfig searches every folder below ACN2009AppDataPath for this
        /// file and reads the first match.
        /// </summary>
        internal const string ACN2009UserSettingFilename = "IntegraUserSettings.xml";

        /// <summary>
        /// SqlCEPath = &lt;ACN2009AppDataPath&gt;\ACN2009Db.sdf
        /// </summary>        
        internal const string ACN2009SqlCEFilename = "ACN2009Db.sdf";  

        /// <summary>
        /// Catalog = ACN2009Db
        /// </summary>
        internal const string ACN2009SqlServerCatalog = "ACN2009Db";

        /// <summary>
        /// Instance Name
        /// </summary>
        internal const string ACN2009SqlServerInstanceName = "VALVIVEX";

        /// <summary>
        /// file name content database config
        /// </summary>        
        internal const string ACNViewerConfigFilename = "ACN2009Viewer.xml";
                
        /// <summary>
        /// sql type zero = SqlCE, uno Sql Server
        /// </summary>        
        internal const string dbTypeSqlServer = "1";
        /// <summary>
        /// Compared as plain strings with the stored dbType, and RetrieveData treats every value
        /// other than "0" as SQL Server.
        /// </summary>
        internal const string dbTypeSqlCE = "0";

        /// <summary>
        /// c:\users\nome utente\AppData\Roaming\VALVIVEX\Integra\ACN2009
        /// </summary>
        internal static string ACN2009AppDataPath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "VALVIVEX\\Integra\\ACN2009");

        /// <summary>
        /// Both paths are computed once, at type initialization, from the current user's roaming
        /// AppData folder.
        /// </summary>
        internal static string ACNViewerConfigPath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "VALVIVEX\\ACN2009Viewer");
    }
}
