/*
 * Configures, for users of the applications installed on this machine, an external connector
 * integration and the settings that go with it, spread over Access databases, an XML file and
 * running processes. Installed applications are found from HKLM registry keys. Their users are
 * read from the base archive's UTENTI table, and each user's integration state comes from PROGREXT
 * rows in the customization archive. The Set methods then take an UtenteStudio whose Integrato
 * flag decides whether each target is switched on, updated or left off: the InfoConnector.xml
 * entry, the PROGREXT menu row, the barcode rows in PERSRICSSN and the UTENTI catalogue columns.
 * Each database helper opens its own connection through getConnection rather than sharing one.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Microsoft.Win32;
using ADODB;
using System.Xml;
using System.IO;
using System.Diagnostics;
using System.Data.Odbc;

namespace ImpostaUtenza
{
    internal static class Helper
    {
        /// <summary>
        /// Shared result buffer for ConfigurazioneUtenze. That method returns this same instance,
        /// so a later call clears the list an earlier caller may still hold.
        /// </summary>
        internal static List<UtenteStudio> UtentiConfigurati = new List<UtenteStudio>();

        /// <summary>
        /// Chooses which barcode row the settings builders fill. BarcodeSimbolo writes nCodVar 28
        /// with the ...Simbolo settings, and BarcodeCodice writes nCodVar 29 with the ...Codice
        /// settings.
        /// </summary>
        private enum InfoBarcode
        {
            BarcodeSimbolo,
            BarcodeCodice
        }

        /// <summary>
        /// Empties UtentiConfigurati, shows the utentiStudio dialog modally with disattivazione,
        /// and returns the list once the dialog closes. Emptying it first keeps users from a
        /// previous run from carrying over.
        /// </summary>
        internal static List<UtenteStudio> ConfigurazioneUtenze(bool disattivazione)
        {
            UtentiConfigurati.Clear();

            utentiStudio frmUtentiStudio = new utentiStudio(disattivazione);
            frmUtentiStudio.Focus();
            frmUtentiStudio.ShowDialog();
            frmUtentiStudio.BringToFront();
            frmUtentiStudio.TopMost = true;
            return UtentiConfigurati;            
        }

        /// <summary>
        /// Returns a map with the key "PROFIM" and/or "INFANTIA" for each application whose HKLM
        /// subkey exists. Both can be present at once, and with neither installed the map is empty.
        /// </summary>
        internal static Dictionary<string, ApplicativoStudio> GetApplicativiStudioInstallati()
        {
            Dictionary<string, ApplicativoStudio> dicApp = new Dictionary<string, ApplicativoStudio>();

            RegistryKey regKey = null;
            regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Melredex\\Profim2000");
            if (regKey != null)
            {
                dicApp.Add("PROFIM", new ApplicativoStudio(TipoApplicativo.PROFIM));                
            }

            regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Melredex\\Infantia");
            if (regKey != null)
            {
                dicApp.Add("INFANTIA", new ApplicativoStudio(TipoApplicativo.INFANTIA));
            }

            return dicApp;
        }

        /// <summary>
        /// Reads the UTENTI rows of PROFB000.MDB under the application's base archive path, keeping
        /// only those with sLivello '0', ordered by sCognUten, and maps each to an UtenteStudio.
        /// </summary>
        internal static List<UtenteStudio> GetListaUtenti(ApplicativoStudio applicativo)
        {
            List<UtenteStudio> listaUtenti = new List<UtenteStudio>();

            Connection con = getConnection(applicativo.PathRegistry, System.IO.Path.Combine(applicativo.PathArchiviBase, "PROFB000.MDB"));
            if (con != null)
            {
                ADODB.Recordset rec = new ADODB.RecordsetClass();
                rec.Open("SELECT * FROM UTENTI WHERE sLivello = '0' ORDER BY sCognUten", con, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic);
                while (!rec.EOF)
                {
                    UtenteStudio utente = new UtenteStudio();
                    // Null or DBNull columns become 0 or an empty string through
                    // getValueOrDefault. A non-null value must already be boxed as the requested
                    // type, because the cast unboxes it and throws otherwise.
                    utente.RecId = getValueOrDefault<int>(rec.Fields["rec_id"].Value);
                    utente.CodiceFiscale = getValueOrDefault<string>(rec.Fields["sCodFisc"].Value);
                    utente.CodiceStudio = getValueOrDefault<string>(rec.Fields["codice_ut"].Value);
                    utente.NumeroRegionale = getValueOrDefault<string>(rec.Fields["sNumReg"].Value);
                    utente.Cognome = getValueOrDefault<string>(rec.Fields["sCognUten"].Value);
                    utente.Nome = getValueOrDefault<string>(rec.Fields["sNomeUten"].Value);
                    // Opens a second connection for each user while this one is still open, so the
                    // flag reflects PROGREXT at the moment the list is built.
                    utente.Integrato = verificaIntegrazioneUtenza(applicativo, utente.CodiceStudio);
                    utente.Applicativo = applicativo;
                    listaUtenti.Add(utente);
                    rec.MoveNext();
                }
                con.Close();
            }
            return listaUtenti;
        }

        /// <summary>
        /// Brings the user's Connector entry in the application's InfoConnector.xml in line with
        /// utente.Integrato, creating the file with an empty Connectors list if it does not exist.
        /// An entry is matched by its user attribute and its ProgId child text. For an integrated
        /// user it ends up as &lt;Connector status="on" name="..."
        /// user="..."&gt;&lt;ProgId&gt;...&lt;/ProgId&gt;&lt;/Connector&gt;. Returns false only
        /// when no Root/Connectors node is found.
        /// </summary>
        internal static bool SetInfoConnector(UtenteStudio utente, string connectorProgId, string nomeIntegrazione)
        {
            bool impostatoCorrettamente = false;

            string pathInfoConnector = System.IO.Path.Combine(utente.Applicativo.PathApplicativo, "InfoConnector.xml");

            if (!System.IO.File.Exists(pathInfoConnector))
            {
                creaInfoConnector(pathInfoConnector);
            }

            XmlDocument infoCDoc = new XmlDocument();
            infoCDoc.Load(pathInfoConnector);

            XmlNode connectorsNode = infoCDoc.SelectSingleNode("//Root/Connectors");
            if (connectorsNode != null)
            {
                string xPath = String.Format("Connector[@user='{0}' and ProgId='{1}']", utente.CodiceStudio, connectorProgId);
                XmlElement connectorElem = (XmlElement)connectorsNode.SelectSingleNode(xPath);
                if (connectorElem == null)
                {
                    // A non-integrated user with no entry needs no change, so the method returns
                    // true without saving the file.
                    if (!utente.Integrato)
                    {
                        //Il connector non doveva essere aggiunto. Non presente. Niente da modificare.
                        return true;
                    }
                    else
                    {
                        //creo il connector nel file
                        connectorElem = infoCDoc.CreateElement("Connector");
                        // The empty ProgId child is added here so that the
                        // SelectSingleNode("./ProgId") below finds it on a new entry.
                        connectorElem.AppendChild(infoCDoc.CreateElement("ProgId"));
                        connectorsNode.AppendChild(connectorElem);
                    }                    
                }
                // Deactivation only sets status to "off". The entry, its name and its ProgId stay
                // in the file, so a later activation finds and reuses the same element.
                connectorElem.SetAttribute("status", utente.Integrato ? "on" : "off");                
                if (utente.Integrato)
                {
                    connectorElem.SetAttribute("name", nomeIntegrazione);
                    connectorElem.SetAttribute("user", utente.CodiceStudio);
                    XmlElement progId = (XmlElement)connectorElem.SelectSingleNode("./ProgId");
                    progId.InnerText = connectorProgId;
                }
                
                infoCDoc.Save(pathInfoConnector);
                return true;
            }
            return impostatoCorrettamente;
        }

        /// <summary>
        /// Keeps the PROGREXT row in FIMP0001.MDB for the pair (user code, connectorProgId) in line
        /// with Integrato. An integrated user gets that row updated or inserted with sDescrizione
        /// and nTipo, and a non-integrated user has every matching row deleted. tipoIntegrazione
        /// goes into the SQL without quotes, so it must be the text of a numeric literal such as
        /// "1". Returns true once the statement has run; an exception from ADO propagates instead.
        /// </summary>
        internal static bool SetMenuComponenteEsterno(UtenteStudio utente, string connectorProgId, string nomeIntegrazione, string tipoIntegrazione)
        {
            bool impostatoCorrettamente = false;

            Connection con = getConnection(utente.Applicativo.PathRegistry, System.IO.Path.Combine(utente.Applicativo.PathArchiviPersonalizzazioni, "FIMP0001.MDB"));
            Recordset rec = new ADODB.RecordsetClass();
            string sql = string.Empty;
            object i;
            if (utente.Integrato)
            {
                sql = String.Format("SELECT * FROM PROGREXT WHERE sCodUt = '{0}' AND sPercorso = '{1}'", sqlText(utente.CodiceStudio), sqlText(connectorProgId));
                // The recordset is only an existence test, and it is closed before the chosen
                // statement runs on the connection.
                rec.Open(sql, con, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic);
                if (!rec.EOF)
                {
                    sql = "UPDATE PROGREXT SET sDescrizione = '{0}', nTipo = {1} WHERE sCodUt = '{2}' AND sPercorso = '{3}'";
                    sql = String.Format(sql, sqlText(nomeIntegrazione), tipoIntegrazione, sqlText(utente.CodiceStudio), sqlText(connectorProgId));    
                }
                else
                {
                    sql = "INSERT INTO PROGREXT (sCodUt, sDescrizione, sPercorso, nTipo) VALUES ('{0}', '{1}', '{2}', {3})";
                    sql = String.Format(sql, sqlText(utente.CodiceStudio), sqlText(nomeIntegrazione), sqlText(connectorProgId), tipoIntegrazione);    
                }
                rec.Close();
            }
            else
            {
                // When no row matches, the delete simply affects zero rows.
                sql = String.Format("DELETE * FROM PROGREXT WHERE sCodUt = '{0}' AND sPercorso = '{1}'", sqlText(utente.CodiceStudio), sqlText(connectorProgId));
            }
            con.Execute(sql, out i, 0);
            con.Close();
            impostatoCorrettamente = true;

            return impostatoCorrettamente;
        }

        /// <summary>
        /// Writes barcode rows only for integrated users: first the shared rows with no user code,
        /// then the user's own rows. For a non-integrated user, existing rows are left as they are.
        /// </summary>
        internal static void SetBarcodeRicettario(UtenteStudio utente)
        {
            if (utente.Integrato)
            {
                impostaModelloRicettarioNazionale(utente);
                impostaModelloRicettarioUtente(utente);
            }
            
        }

        /// <summary>
        /// Sets the catalogue codes in UTENTI whatever the value of Integrato. sCodCatalogo gets
        /// catalogo, and sCodCatalogoIntegrato gets "PRS" when integraPersonale is true or an empty
        /// string otherwise. Every UTENTI row with that codice_ut is updated.
        /// </summary>
        internal static void SetCatalogoPrestazioni(UtenteStudio utente, string catalogo, bool integraPersonale)
        {
            Connection con = getConnection(utente.Applicativo.PathRegistry, System.IO.Path.Combine(utente.Applicativo.PathArchiviBase, "PROFB000.MDB"));
            object i;
            string sql;
            sql = String.Format("UPDATE UTENTI SET sCodCatalogo = '{0}', sCodCatalogoIntegrato = '{1}' WHERE codice_ut = '{2}'", 
                                sqlText(catalogo), 
                                integraPersonale ? "PRS" : String.Empty,
                                sqlText(utente.CodiceStudio));
            con.Execute(sql, out i, 0);
            con.Close();
        }

        /// <summary>
        /// A user counts as integrated when PROGREXT holds at least one row for its code whose
        /// sPercorso equals the StudioConnector setting. That is the same key
        /// SetMenuComponenteEsterno inserts or deletes when it is called with that ProgId.
        /// </summary>
        internal static bool verificaIntegrazioneUtenza(ApplicativoStudio applicativo, string codUtenteStudio)
        {
            bool integrato = false;

            Connection con = getConnection(applicativo.PathRegistry, System.IO.Path.Combine(applicativo.PathArchiviPersonalizzazioni, "FIMP0001.MDB"));
            Recordset rec = new ADODB.RecordsetClass();
            string sql = string.Empty;
            
            sql = "SELECT * FROM PROGREXT WHERE sCodUt = '" + sqlText(codUtenteStudio) + "' AND sPercorso = '" + sqlText(Properties.Settings.Default.StudioConnector) + "'";
            
            rec.Open(sql, con, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic);

            integrato = !rec.EOF;

            rec.Close();

            con.Close();
            return integrato;
        }

        /// <summary>
        /// Starts the program with no arguments.
        /// </summary>
        internal static bool avviaApplicazione(string applicazione)
        {
            return avviaApplicazione(applicazione, String.Empty);
        }

        /// <summary>
        /// Arguments are set only for a non-empty commandLine. Returns the result of Process.Start,
        /// which is false when no new process was started, and does not wait for the process.
        /// </summary>
        internal static bool avviaApplicazione(string applicazione, string commandLine)
        {
            Process p = new Process();
            p.EnableRaisingEvents = false;
            if (commandLine != String.Empty)
            {
                p.StartInfo.Arguments = commandLine;    
            }            
            p.StartInfo.FileName = applicazione;
            return p.Start();
        }

        /// <summary>
        /// Kills every running process with the given name, passed without ".exe". With none
        /// running, nothing happens, and Kill does not wait for the process to exit.
        /// </summary>
        internal static void chiudiApplicazione(string nomeProcesso)
        {
            Process[] pros = Process.GetProcessesByName(nomeProcesso);
            foreach (Process p in pros)
            {
                p.Kill();
            }
        }

        /// <summary>
        /// Creates or overwrites a UTF-8 file holding a standalone declaration and
        /// &lt;Root&gt;&lt;Connectors /&gt;&lt;/Root&gt;, the skeleton that SetInfoConnector looks
        /// up.
        /// </summary>
        internal static void creaInfoConnector(string infoConnector)
        {
            XmlTextWriter xtWriter = new XmlTextWriter(infoConnector, Encoding.UTF8);
            xtWriter.Formatting = Formatting.Indented;
            xtWriter.WriteStartDocument(true);
            xtWriter.WriteStartElement("Root");
            xtWriter.WriteStartElement("Connectors");

            xtWriter.WriteEndElement(); //</Connectors>
            xtWriter.WriteEndElement(); //</Root>
            xtWriter.WriteEndDocument();
            xtWriter.Flush();
            xtWriter.Close();
        }

        /// <summary>
        /// Opens a new ADODB connection to an Access database through the ODBC Access driver. Dbq
        /// names the .mdb file, SystemDB names the workgroup .mdw file in the folder from the
        /// application's PathRegistry, and Uid and Pwd supply the workgroup login. The caller owns
        /// the returned connection and closes it.
        /// </summary>
        internal static Connection getConnection(string pathMdw, string pathDB)
        {
            Connection con = new ConnectionClass();
            // The trailing backslash makes Combine work even when the registry path lacks one. For
            // example, "C:\Dati" becomes "C:\Dati\Melredex.mdw".
            string mdwPath = Path.Combine(pathMdw + "\\", "Melredex.mdw");
            // The builder only formats the key/value pairs; the resulting string is handed to ADO,
            // not to an OdbcConnection.
            OdbcConnectionStringBuilder connString = new OdbcConnectionStringBuilder();
            connString.Driver = "Microsoft Access Driver (*.mdb)";
            connString.Add("Dbq", pathDB);
            connString.Add("SystemDB", mdwPath);
            connString.Add("Uid", "<WORKGROUP_USER>");
            connString.Add("Pwd", "<WORKGROUP_PASSWORD>");
            con.Open(connString.ConnectionString, "", "", 0);
            return con;
        }

        /// <summary>
        /// For example, a DBNull column read as string gives "", read as int gives 0, and read as
        /// float gives 0f.
        /// </summary>
        internal static T getValueOrDefault<T>(object value)
        {
            if (value != null && value.GetType() != typeof(DBNull))
            {
                return (T)value;
            }
            else
            {
                if (typeof(T) == typeof(string))
                {
                    value = String.Empty;
                    return (T)value;
                }
                else
                {
                    return default(T);
                }
            }
        }

        /// <summary>
        /// Prepares text for a single-quoted SQL literal by doubling apostrophes, so "it's" becomes
        /// "it''s"; null becomes an empty string.
        /// </summary>
        private static string sqlText(string valore)
        {
            return valore == null ? String.Empty : valore.Replace("'", "''");
        }

        /// <summary>
        /// Inserts or updates the two barcode rows shared by all users, those with sTipoMod 'NN'
        /// and no user code. The nLeft and nTop of the nCodVar 3 row serve as the base position, or
        /// 0,0 if that row is missing. One Recordset object is reused, so each query is closed
        /// before the next Open.
        /// </summary>
        private static void impostaModelloRicettarioNazionale(UtenteStudio utente)
        {
            float leftDefault = 0;
            float topDefault = 0;
            object[] fieldNames = null;
            object[] fieldValues = null;
            Connection con = getConnection(utente.Applicativo.PathRegistry, System.IO.Path.Combine(utente.Applicativo.PathArchiviPersonalizzazioni, "FIMP0001.MDB"));
            string sql = "SELECT * FROM PERSRICSSN WHERE  sTipoMod = 'NN' AND ((sCodUtente = '') or (sCodUtente Is Null))  AND (nCodVar = 3)";
            ADODB.Recordset rec = new ADODB.RecordsetClass();
            rec.Open(sql, con, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic);
            if (!rec.EOF)
            {
                leftDefault = getValueOrDefault<float>(rec.Fields["nLeft"].Value);
                topDefault = getValueOrDefault<float>(rec.Fields["nTop"].Value);
            }
            rec.Close();

            sql = "SELECT * FROM PERSRICSSN WHERE sTipoMod = 'NN' AND ((sCodUtente = '') OR (sCodUtente Is Null)) AND ((nCodVar = 28))";
            rec.Open(sql, con, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic);
            // With no nCodVar 28 row, one is inserted at the base position plus the offset.
            // Otherwise the first matching row is updated and keeps its nLeft and nTop.
            if (rec.EOF)
            {
                setImpostazioniModelloDefault(InfoBarcode.BarcodeSimbolo, leftDefault, topDefault, false, out fieldNames, out fieldValues);
                rec.AddNew(fieldNames, fieldValues);
            }
            else
            {
                setImpostazioniModelloDefault(InfoBarcode.BarcodeSimbolo, leftDefault, topDefault, true, out fieldNames, out fieldValues);
                rec.Update(fieldNames, fieldValues);
            }
            rec.Close();

            sql = "SELECT * FROM PERSRICSSN WHERE sTipoMod = 'NN' AND ((sCodUtente = '') OR (sCodUtente Is Null)) AND ((nCodVar = 29))";
            rec.Open(sql, con, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic);
            if (rec.EOF)
            {
                setImpostazioniModelloDefault(InfoBarcode.BarcodeCodice, leftDefault, topDefault, false, out fieldNames, out fieldValues);
                rec.AddNew(fieldNames, fieldValues);
            }
            else
            {
                setImpostazioniModelloDefault(InfoBarcode.BarcodeCodice, leftDefault, topDefault, true, out fieldNames, out fieldValues);
                rec.Update(fieldNames, fieldValues);
            }
            rec.Close();
            con.Close();
        }

        /// <summary>
        /// Works like impostaModelloRicettarioNazionale but on rows whose sCodUtente is the user's
        /// code, whatever their sTipoMod. The base comes from the user's own nCodVar 3 row, and any
        /// row found or added is written with sTipoMod 'U'.
        /// </summary>
        private static void impostaModelloRicettarioUtente(UtenteStudio utente)
        {
            float leftDefault = 0;
            float topDefault = 0;
            object[] fieldNames = null;
            object[] fieldValues = null;
            Connection con = getConnection(utente.Applicativo.PathRegistry, System.IO.Path.Combine(utente.Applicativo.PathArchiviPersonalizzazioni, "FIMP0001.MDB"));
            string sql = "SELECT * FROM PERSRICSSN WHERE sCodUtente = '" + sqlText(utente.CodiceStudio) + "' AND (nCodVar = 3)";
            ADODB.Recordset rec = new ADODB.RecordsetClass();
            rec.Open(sql, con, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic);
            if (!rec.EOF)
            {
                leftDefault = getValueOrDefault<float>(rec.Fields["nLeft"].Value);
                topDefault = getValueOrDefault<float>(rec.Fields["nTop"].Value);
            }
            rec.Close();

            sql = "SELECT * FROM PERSRICSSN WHERE sCodUtente = '" + sqlText(utente.CodiceStudio) + "' AND nCodVar = 28";
            rec.Open(sql, con, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic);
            if (rec.EOF)
            {
                setImpostazioniModelloUtente(InfoBarcode.BarcodeSimbolo, leftDefault, topDefault, utente.CodiceStudio, false, out fieldNames, out fieldValues);
                rec.AddNew(fieldNames, fieldValues);
            }
            else
            {
                setImpostazioniModelloUtente(InfoBarcode.BarcodeSimbolo, leftDefault, topDefault, utente.CodiceStudio, true, out fieldNames, out fieldValues);
                rec.Update(fieldNames, fieldValues);
            }
            rec.Close();

            sql = "SELECT * FROM PERSRICSSN WHERE sCodUtente = '" + sqlText(utente.CodiceStudio) + "' AND nCodVar = 29";
            rec.Open(sql, con, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic);
            if (rec.EOF)
            {
                setImpostazioniModelloUtente(InfoBarcode.BarcodeCodice, leftDefault, topDefault, utente.CodiceStudio, false, out fieldNames, out fieldValues);
                rec.AddNew(fieldNames, fieldValues);
            }
            else
            {
                setImpostazioniModelloUtente(InfoBarcode.BarcodeCodice, leftDefault, topDefault, utente.CodiceStudio, true, out fieldNames, out fieldValues);
                rec.Update(fieldNames, fieldValues);
            }
            rec.Close();
            con.Close();
        }

        /// <summary>
        /// Fills parallel name and value arrays for Recordset.AddNew or Update, where
        /// fieldValues[i] belongs to the field in fieldNames[i]. An insert uses 15 entries,
        /// including nLeft and nTop; an update uses 13, so an existing row keeps its position. On
        /// insert, nLeft is leftDefault plus the type's Left setting: a base of 10 and a
        /// BarcodeLeftCodice of 5 give 15.
        /// </summary>
        private static void setImpostazioniModelloDefault(InfoBarcode tipoInfo, float leftDefault, float topDefault, bool update, out object[] fieldNames, out object[] fieldValues) 
        {
            if (!update)
            {
                fieldNames = new object[15];
                fieldValues = new object[15];
            }
            else
            {
                fieldNames = new object[13];
                fieldValues = new object[13];
            }
            fieldNames[0] = "sTipoMod";
            fieldValues[0] = "NN";
            fieldNames[1] = "sCodUtente";
            fieldValues[1] = string.Empty;
            fieldNames[2] = "sCodReg";
            fieldValues[2] = "99";
            fieldNames[3] = "nCodVar";
            fieldNames[4] = "sFontName";
            fieldNames[5] = "nFontSize";
            fieldNames[6] = "lFontBold";
            fieldValues[6] = false;
            fieldNames[7] = "lFontItalic";
            fieldValues[7] = false;
            fieldNames[8] = "lFontUnder";
            fieldValues[8] = false;
            fieldNames[9] = "lCasella";
            fieldValues[9] = false;
            fieldNames[10] = "nLargCasel";
            fieldValues[10] = 0;
            fieldNames[11] = "nWidth";
            fieldNames[12] = "nHeight";
            // nLeft and nTop are named only for an insert, because the update arrays stop at index
            // 12.
            if (!update)
            {
                fieldNames[13] = "nLeft";
                fieldNames[14] = "nTop";
            }
            switch (tipoInfo)
            {
                case InfoBarcode.BarcodeCodice:
                    fieldValues[3] = 29;
                    fieldValues[4] = Properties.Settings.Default.BarcodeFontCodice;
                    fieldValues[5] = Properties.Settings.Default.BarcodeFontSizeCodice;
                    fieldValues[11] = Properties.Settings.Default.BarcodeWidthCodice;
                    fieldValues[12] = Properties.Settings.Default.BarcodeHeightCodice;
                    if (!update)
                    {
                        fieldValues[13] = leftDefault + Properties.Settings.Default.BarcodeLeftCodice;
                        fieldValues[14] = topDefault + Properties.Settings.Default.BarcodeTopCodice;
                    }
                    break;
                case InfoBarcode.BarcodeSimbolo:
                    fieldValues[3] = 28;
                    fieldValues[4] = Properties.Settings.Default.BarcodeFontSimbolo;
                    fieldValues[5] = Properties.Settings.Default.BarcodeFontSizeSimbolo;
                    fieldValues[11] = Properties.Settings.Default.BarcodeWidthSimbolo;
                    fieldValues[12] = Properties.Settings.Default.BarcodeHeightSimbolo;
                    if (!update)
                    {
                        fieldValues[13] = leftDefault + Properties.Settings.Default.BarcodeLeftSimbolo;
                        fieldValues[14] = topDefault + Properties.Settings.Default.BarcodeTopSimbolo;
                    }
                    break;
                default:
                    break;
            }
            
        }

        /// <summary>
        /// Same layout as setImpostazioniModelloDefault, except that the row is tagged sTipoMod "U"
        /// with the user's code in sCodUtente and an empty sCodReg, and the offsets are added to
        /// the user's own base position.
        /// </summary>
        private static void setImpostazioniModelloUtente(InfoBarcode tipoInfo, float leftUtente, float topUtente, string codiceUtente, bool update, out object[] fieldNames, out object[] fieldValues) 
        {
            if (!update)
            {
                fieldNames = new object[15];
                fieldValues = new object[15];
            }
            else
            {
                fieldNames = new object[13];
                fieldValues = new object[13];
            }
            fieldNames[0] = "sTipoMod";
            fieldValues[0] = "U";
            fieldNames[1] = "sCodUtente";
            fieldValues[1] = codiceUtente;
            fieldNames[2] = "sCodReg";
            fieldValues[2] = string.Empty;
            fieldNames[3] = "nCodVar";
            fieldNames[4] = "sFontName";
            fieldNames[5] = "nFontSize";
            fieldNames[6] = "lFontBold";
            fieldValues[6] = false;
            fieldNames[7] = "lFontItalic";
            fieldValues[7] = false;
            fieldNames[8] = "lFontUnder";
            fieldValues[8] = false;
            fieldNames[9] = "lCasella";
            fieldValues[9] = false;
            fieldNames[10] = "nLargCasel";
            fieldValues[10] = 0;
            fieldNames[11] = "nWidth";
            fieldNames[12] = "nHeight";
            if (!update)
            {
                fieldNames[13] = "nLeft";
                fieldNames[14] = "nTop";
            }
            switch (tipoInfo)
            {
                case InfoBarcode.BarcodeCodice:
                    fieldValues[3] = 29;
                    fieldValues[4] = Properties.Settings.Default.BarcodeFontCodice;
                    fieldValues[5] = Properties.Settings.Default.BarcodeFontSizeCodice;
                    fieldValues[11] = Properties.Settings.Default.BarcodeWidthCodice;
                    fieldValues[12] = Properties.Settings.Default.BarcodeHeightCodice;
                    if (!update)
                    {
                        fieldValues[13] = leftUtente + Properties.Settings.Default.BarcodeLeftCodice;
                        fieldValues[14] = topUtente + Properties.Settings.Default.BarcodeTopCodice;
                    }
                    break;
                case InfoBarcode.BarcodeSimbolo:
                    fieldValues[3] = 28;
                    fieldValues[4] = Properties.Settings.Default.BarcodeFontSimbolo;
                    fieldValues[5] = Properties.Settings.Default.BarcodeFontSizeSimbolo;
                    fieldValues[11] = Properties.Settings.Default.BarcodeWidthSimbolo;
                    fieldValues[12] = Properties.Settings.Default.BarcodeHeightSimbolo;
                    if (!update)
                    {
                        fieldValues[13] = leftUtente + Properties.Settings.Default.BarcodeLeftSimbolo;
                        fieldValues[14] = topUtente + Properties.Settings.Default.BarcodeTopSimbolo;
                    }
                    break;
                default:
                    break;
            }
            
        }

    }
}
