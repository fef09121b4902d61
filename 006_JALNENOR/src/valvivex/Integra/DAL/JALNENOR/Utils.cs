/*
 * Opens and caches the database connections behind the global Data_Global object oGB, and derives
 * range text and an abnormal flag for lab results read from CDA items. ConnectCurrentDb and
 * ConnectMaster read file paths and the logged-in user from the registry. They reload the
 * parameters, owner and connection files only when the path changes or the file has been written
 * since it was last loaded. They reopen the patients (MyDB) and tables (MyTB) connections only
 * when their settings differ from the open ones. All cache state is static and shared, and oGB
 * must be assigned before either connect method is called.
 */
using System;
using System.Collections.Generic;
using System.Data.OleDb;
using System.Linq;
using System.Windows.Forms;
using valvivex.Integra.DAL.JALNENOR.Exceptions;
using ELBERIA;
using Microsoft.Win32;
using System.IO;

namespace valvivex.Integra.DAL.JALNENOR
{
    public class Utils
    {
        /// <summary>
        /// Each file path is paired with the local time it was last loaded; a file is reloaded when
        /// its path differs or its LastWriteTime is later than that time.
        /// </summary>
        private static string last_file_connessione = "";
        private static DateTime last_connessione_Load = System.DateTime.MinValue;
        private static string last_file_parametri = "";
        private static DateTime last_parametri_load = System.DateTime.MinValue;
        private static string last_file_titolare = "";
        private static DateTime last_titolare_load = System.DateTime.MinValue;
        private static string last_archivioRete = "";

        /// <summary>
        /// Shared global state. Its MyDB and MyTB connections, owner, logged-in user and network
        /// dataset are replaced in place by the methods below.
        /// </summary>
        public static Data_Global oGB;
        private enum enDbType : int
        {
            master = 0,
            current = 1
        }

        /// <summary>
        /// The connection settings from the most recent load, handed back when the connection file
        /// has not changed.
        /// </summary>
        private static Data_Connessione last_connection;

        public static bool ConnectCurrentDb()
        {
            return ConnectDb(enDbType.current);
        }

        public static bool ConnectMaster()
        {
            return ConnectDb(enDbType.master);
        }

        /// <summary>
        /// The order matters: parameters and owner are loaded before any connection work, because
        /// setMasterConnection and inizializzaConnessioneMedicinaDiRete read
        /// oGB.obj_Titolare.Codice_Utente and set Global.obj_Parametri.Rete.
        /// </summary>
        private static bool ConnectDb(enDbType tipo)
        {
            string strRegistro = "HKEY_LOCAL_MACHINE\\SOFTWARE\\VALVIVEX\\JALNENOR\\Config\\";
            string connection_file = Microsoft.Win32.Registry.GetValue(strRegistro, "current_connection", "predefinita.connessione.xml").ToString();
            string parametri_file = Microsoft.Win32.Registry.GetValue(strRegistro, "parametri", "predefinita.connessione.xml").ToString();
            string titolare_file = Microsoft.Win32.Registry.GetValue(strRegistro, "titolare", "predefinito.titolare.xml").ToString();
            string rete = Microsoft.Win32.Registry.GetValue(strRegistro, "db_rete", string.Empty).ToString();
            // The utenteLoggato registry value must hold a GUID string, or the Guid constructor
            // throws before any connection is attempted.
            System.Guid utente = new System.Guid(Microsoft.Win32.Registry.GetValue(strRegistro, "utenteLoggato", string.Empty).ToString());

            string error = "";

            // The short-circuit order means FileInfo is consulted only when parameters are already
            // cached under the same path.
            if (Global.obj_Parametri == null || parametri_file != last_file_parametri || new System.IO.FileInfo(parametri_file).LastWriteTime > last_parametri_load)
            {
                Global.obj_Parametri = new Data_Parametri();
                Global.obj_Parametri = Global.obj_Parametri.load(parametri_file, Global.obj_Parametri.GetType(), ref error);
                last_parametri_load = DateTime.Now;
                last_file_parametri = parametri_file;
            }

            if (oGB.obj_Titolare == null || titolare_file != last_file_titolare || new System.IO.FileInfo(titolare_file).LastWriteTime > last_titolare_load)
            {
                Data_Titolare tmpTitolare = new Data_Titolare();
                tmpTitolare = tmpTitolare.Load(titolare_file, typeof(Data_Titolare), ref error);
                oGB.obj_Titolare = tmpTitolare;
                last_titolare_load = DateTime.Now;
                last_file_titolare = titolare_file;
            }

            // The current mode takes the network archive name from the registry value db_rete; the
            // master mode sets it inside setMasterConnection from the per-owner registry key.
            if (tipo == enDbType.current)
            {
                if (!setConnection(connection_file)) return false;
                oGB.MyDB.Archivio_Rete = rete;
                if (!inizializzaConnessioneMedicinaDiRete()) return false;
            }
            else
            {
                if (!setMasterConnection(connection_file)) return false; 
            }

            // The user record is re-read only when the cached one is missing or has a different
            // rowguid, and it is read through MyDB after that connection is settled.
            if (oGB.UtenteLoggato == null || oGB.UtenteLoggato.rowguid != utente)
            {
                oGB.UtenteLoggato = new Record_Utenti();
                oGB.UtenteLoggato.ReadByGuid(utente, ref oGB.MyDB);
            }
            // Qy.Verifica_Abilitazione_Rete runs only when the archive name differs from the one
            // seen on the previous call, which includes the first call with a non-empty name.
            if (last_archivioRete!=oGB.MyDB.Archivio_Rete)
            {
                Qy.Verifica_Abilitazione_Rete(ref oGB);
                last_archivioRete = oGB.MyDB.Archivio_Rete;
            }
            return true;
        }

        /// <summary>
        /// Replaces MyDB with a new patients connection. Errors while closing the old one are
        /// ignored, and a failed open or owner read throws DFDDALException, so a normal return is
        /// always true.
        /// </summary>
        private static bool ConnectPazienti(Data_Connessione connection)
        {
            if (oGB.MyDB != null)
            {
                try
                {
                    oGB.MyDB.close();
                }
                catch (Exception ex2)
                {
                }
            }
            oGB.MyDB = new SQL(ref oGB);
            oGB.MyDB.setConnection(connection, SQL.enConnectionType.assistiti);
            string my_error = oGB.MyDB.open();
            if (my_error != "OK")
            {
                throw new DFDDALException(DFDDALException.ExceptionCode.INTDFDDAL_02000, "Impossibile aprire il database: " + my_error);
            }
            // The owner is read right after opening so the connection carries it before anything
            // else uses MyDB.
            my_error = oGB.MyDB.readTitolare();
            if (my_error != "OK")
            {
                throw new DFDDALException(DFDDALException.ExceptionCode.INTDFDDAL_02000, "Impossibile determinare il titolare del database: " + my_error);
            }
            return my_error == "OK";
        }
        /// <summary>
        /// Same replacement pattern as ConnectPazienti, but for MyTB with the tables connection
        /// type and no owner read.
        /// </summary>
        private static bool ConnectProntuario(Data_Connessione connection)
        {
            if (oGB.MyTB != null)
            {
                try
                {
                    oGB.MyTB.close();
                }
                catch (Exception ex2)
                {
                }
            }
            oGB.MyTB = new SQL(ref oGB);
            oGB.MyTB.setConnection(connection, SQL.enConnectionType.prontuario);
            string my_error = oGB.MyTB.open();
            if (my_error != "OK")
            {
                throw new DFDDALException(DFDDALException.ExceptionCode.INTDFDDAL_02000, "Impossibile aprire il prontuario: " + my_error);
            }
            return true;
        }

        /// <summary>
        /// Reconnects only when the file was reloaded and its settings differ from the open
        /// connections; both connections are then rebuilt even if only one set of settings changed.
        /// </summary>
        private static bool setConnection(string connection_file)
        {

            Data_Connessione oConn;

            if (isConnectionFileChanged(connection_file, out oConn))
            {

                if (isConnectionChanged(oConn))
                {
                    // One Data_Connessione serves both connections: ConnectPazienti uses its
                    // Assistiti fields and ConnectProntuario its Tabelle fields.
                    if (!ConnectPazienti(oConn)||
                      !ConnectProntuario(oConn)) return false;
                }
            }
            return true;
        }
        /// <summary>
        /// The tables connection comes from the connection file, while the patients connection uses
        /// credentials and location taken from a registry key named after the owner's
        /// Codice_Utente.
        /// </summary>
        private static bool setMasterConnection(string connection_file)
        {
            Data_Connessione oConn;

            if (isConnectionFileChanged(connection_file, out oConn))
            {

                if (!ConnectProntuario(oConn)) return false;
            }
            // oConn is either the newly loaded settings or the cached last_connection, so the
            // registry values below are written into that shared cached object.
            string strRegistry = "HKEY_LOCAL_MACHINE\\SOFTWARE\\VALVIVEX\\JALNENOR\\Config\\" + oGB.obj_Titolare.Codice_Utente;
            Security objSecurity = new Security();
            objSecurity.defineKey("<SECURITY_KEY>", "<SECURITY_IV>");
            oConn.UserId_Assistiti = objSecurity.decode((string)Microsoft.Win32.Registry.GetValue(strRegistry, "master_user", ""), true);
            oConn.Password_Assistiti = objSecurity.decode((string)Microsoft.Win32.Registry.GetValue(strRegistry, "master_pwd", ""), true);
            oConn.DataSource_Assistiti = (string)Microsoft.Win32.Registry.GetValue(strRegistry, "master_path", "");
            oConn.InitialCatalog_Assistiti = (string)Microsoft.Win32.Registry.GetValue(strRegistry, "master_name", "");
            // Compared after the overrides, so the patients connection is reopened only when the
            // master settings differ from those in use.
            if (isConnectionChanged(oConn))
            {
                if (!ConnectPazienti(oConn)) return false;
            }
            oGB.MyDB.Archivio_Rete = (string)Microsoft.Win32.Registry.GetValue(strRegistry, "master_rete", "");
            // Storing "master" as the file name makes the next isConnectionFileChanged see a
            // different path. A later ConnectCurrentDb therefore reloads the real file and
            // restores the file's patient settings, and a repeated ConnectMaster reloads and
            // reopens MyTB.
            last_file_connessione = "master";
            if (!inizializzaConnessioneMedicinaDiRete()) return false;
            objSecurity = null;
            return true;
        }

        /// <summary>
        /// Returns true with freshly loaded settings when either connection is missing, the path
        /// changed, or the file was written after the last load. Otherwise it returns false with
        /// the cached settings.
        /// </summary>
        private static bool isConnectionFileChanged(string connection_file, out Data_Connessione connection)
        {
            if (oGB.MyDB == null || oGB.MyTB == null ||
                connection_file != last_file_connessione || new FileInfo(connection_file).LastWriteTime > last_connessione_Load)
            {
                string error = "";
                connection = new Data_Connessione();
                connection = connection.Load(connection_file, typeof(Data_Connessione), ref error);
                if (error == "")
                {
                    throw new DFDDALException(DFDDALException.ExceptionCode.INTDFDDAL_02000, "Impossibile aprire il file " + connection_file + "\n" + error);
                }
                // The cache and timestamps are updated only after the load call, so they always
                // describe the settings just returned.
                last_connection = connection;
                last_connessione_Load = DateTime.Now;
                last_file_connessione = connection_file;
                return true;
            }
            else
            {
                connection = last_connection;
                return false;
            }
        }
        /// <summary>
        /// Any difference in data source, catalog, user or password on either connection counts as
        /// a change, as does either connection being null.
        /// </summary>
        private static bool isConnectionChanged(Data_Connessione connection)
        {
            if (oGB.MyDB == null || oGB.MyTB == null ||
                oGB.MyDB.DataSource != connection.DataSource_Assistiti ||
                oGB.MyDB.InitialCatalog != connection.InitialCatalog_Assistiti ||
                oGB.MyDB.Password != connection.Password_Assistiti ||
                oGB.MyDB.UserID != connection.UserId_Assistiti ||
                oGB.MyTB.DataSource != connection.DataSource_Tabelle ||
                oGB.MyTB.InitialCatalog != connection.InitialCatalog_Tabelle ||
                oGB.MyTB.Password != connection.Password_Tabelle ||
                oGB.MyTB.UserID != connection.UserId_Tabelle)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Marks the parameters with Rete "S" or "N" by whether MyDB has a network archive name.
        /// With a name, it fills the network dataset through UtentiRete when the dataset has no
        /// table or its first table has no row for the owner's codice_utente. A non-"OK" result
        /// throws; every other path returns true.
        /// </summary>
        private static bool inizializzaConnessioneMedicinaDiRete()
        {
            if (!string.IsNullOrEmpty(oGB.MyDB.Archivio_Rete))
            {
                Global.obj_Parametri.Rete = "S";
                if (oGB.DataSetRete == null) oGB.DataSetRete = new System.Data.DataSet();
                // Single quotes in the code are doubled because the value is embedded in a
                // DataTable.Select filter literal; a null code is searched as an empty string.
                if (oGB.DataSetRete.Tables.Count == 0 || oGB.DataSetRete.Tables[0].Select("codice_utente = '" + (oGB.obj_Titolare.Codice_Utente ?? "").Replace("'", "''") + "'").Length == 0)
                {
                    string check=oGB.MyDB.UtentiRete(ref oGB.DataSetRete);
                    if (check != "OK") throw new DFDDALException(DFDDALException.ExceptionCode.INTDFDDAL_02000, check);
                    return true;
                }
                return true;
            }
            else
            {
                Global.obj_Parametri.Rete = "N";
                return true;
            }
        }

        /// <summary>
        /// Builds reference-range text from the low and high bounds: "3.5" and "5.0" give "3.5 ÷
        /// 5.0", only "3.5" gives "&gt; 3.5", only "5.0" gives "&lt; 5.0", and neither gives "".
        /// </summary>
        public static string getRangeString(valvivex.CDA.Reader.CDAItems Items)
        {
            string valore_min = Items.GetByKey(valvivex.CDA.Reader.PublicCatalogs.ExaminationFields.LowValueObservationRange, "").Value;
            string valore_max = Items.GetByKey(valvivex.CDA.Reader.PublicCatalogs.ExaminationFields.HighValueObservationRange, "").Value;

            if (!string.IsNullOrEmpty(valore_min) && !string.IsNullOrEmpty(valore_max))
            {
                return valore_min + " ÷ " + valore_max;
            }
            else if (!string.IsNullOrEmpty(valore_min))
            {
                return "> " + valore_min;
            }
            else if (!string.IsNullOrEmpty(valore_max))
            {
                return "< " + valore_max;
            }
            return "";
        }

        /// <summary>
        /// Returns "S" when the result parses as a number outside the CDA range and "" otherwise,
        /// including an empty or non-numeric result or no bounds. For example, result "7.2" with
        /// bounds "3.5" and "5.0" gives "S" because 7.2 &gt; 5.0.
        /// </summary>
        public static string getAbnormalFlag(valvivex.CDA.Reader.CDAItems Items,string valore_esito)
        {
            List<string> resultAbnormalFlag = new List<string>();

            string valore_min = Items.GetByKey(valvivex.CDA.Reader.PublicCatalogs.ExaminationFields.LowValueObservationRange, "").Value;
            string valore_max = Items.GetByKey(valvivex.CDA.Reader.PublicCatalogs.ExaminationFields.HighValueObservationRange, "").Value;

            if (valore_esito != "")
            {
                if (valore_min != "" || valore_max != "")
                {

                    double dValoreEsito = 0;
                    double dValoreCDAMin = 0; ;
                    double dValoreCDAMax = 0; ;

                    if (double.TryParse(valore_esito, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out dValoreEsito))
                    {
                        // A missing or unparsable bound becomes an open end, so only the other
                        // bound is tested. Parsing uses the invariant culture without thousands
                        // separators, so a comma value such as "3,5" fails to parse and counts as
                        // absent.
                        if (!double.TryParse(valore_min, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out dValoreCDAMin)) dValoreCDAMin = Double.MinValue;
                        if (!double.TryParse(valore_max, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out dValoreCDAMax)) dValoreCDAMax = Double.MaxValue;

                        // The comparison is strict, so a result equal to a bound, such as 5.0 with
                        // a maximum of 5.0, is not flagged.
                        if (dValoreEsito < dValoreCDAMin || dValoreEsito > dValoreCDAMax)
                        {
                            return "S";
                        }
                    }
                }

            }
            return "";
        }
    }
}
