/*
 * Reads documents, their stored content and their error metadata from the ACN database, which is
 * either a SqlCE file or a SQL Server instance depending on the configured type. Each public query
 * builds parameterized SQL and gets a newly opened connection from Connection. It fills a DataSet
 * through DataAdapter, closes the connection and returns the first table or first cell. AddFilter
 * builds WHERE text and its parameters together, so parameter names and values stay in step.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Collections;
using System.Data.SqlClient;
using System.Data.SqlServerCe;

namespace AcnViewerControl
{
    class RetrieveData
    {
        /// <summary>
        /// Every access builds and opens a new connection of the configured kind; the caller owns
        /// it and must close it, as each query does after Fill.
        /// </summary>
        IDbConnection Connection
        {
            get
            {
                IDbConnection conn = null;
                string connString = string.Empty;
                if (Context.Database.IsSqlCE)
                {
                    connString = String.Format("Data Source={0}; Password='YOUR_PASSWORD';Max Database Size = 4091", Context.Database.SqlCEPath);
                    conn = new SqlCeConnection(connString);
                }
                else
                {
                    connString = String.Format("Data Source={0}\\{1};Initial Catalog={2};User Id=cgmop;Password=YOUR_PASSWORD", Context.Database.SqlServerName, Context.Database.SqlServerInstanceName, Context.Database.Catalog);
                    conn = new SqlConnection(connString);
                }                
                if (conn.State == ConnectionState.Closed)
                    conn.Open();
                return conn;
            }
        }

        /// <summary>
        /// Creates the adapter that matches the configured type, so connection must be of that same
        /// type for the cast to succeed, and each dictionary entry becomes a parameter on the
        /// select command. Any exception is caught here and the adapter, which may then be null, is
        /// returned.
        /// </summary>
        IDataAdapter DataAdapter(string commandText, IDbConnection connection, IDictionary<string, object> parameters)
        {
            IDataAdapter da = null;
            try
            {
                if (Context.Database.IsSqlCE)
                {
                    da = new SqlCeDataAdapter(commandText,
                    (SqlCeConnection)connection);
                }
                else
                {
                    da = new SqlDataAdapter(commandText,
                    (SqlConnection)connection);
                }
                IDbCommand command = ((IDbDataAdapter)da).SelectCommand;
                foreach (KeyValuePair<string, object> parameter in parameters)
                {
                    IDbDataParameter dbParameter = command.CreateParameter();
                    dbParameter.ParameterName = parameter.Key;
                    dbParameter.Value = parameter.Value;
                    command.Parameters.Add(dbParameter);
                }
            }
            catch { }
            return da;
        }

        void AddFilter(ref string filters, IDictionary<string, object> parameters, string fieldName, string fieldValue)
        {
            AddFilter(ref filters, parameters, fieldName, fieldValue, "=");
        }

        void AddFilter(ref string filters, IDictionary<string, object> parameters, string fieldName, string fieldValue, string filterOperator)
        {
            if (!string.IsNullOrEmpty(fieldValue))
            {
                if (!string.IsNullOrEmpty(filters))
                    filters += " AND ";
                string parameterName = "@p" + parameters.Count;
                parameters.Add(parameterName, fieldValue);
                // For a LIKE operator the parameter name is placed inside the pattern, e.g. "
                // (Paziente LIKE '%' + @p2 + '%')"; other operators give " (Field = @p0)".
                if (filterOperator.Contains("LIKE"))
                    filters += string.Format(" ({0} {1})", fieldName, string.Format(filterOperator, parameterName));
                else
                    filters += string.Format(" ({0} {1} {2})", fieldName, filterOperator, parameterName);
            }
        }

        public DataTable GetDocuments(string top, string idDocumento, string statoDocumento, string tipoDocumento, string paziente, string protocolloSAC)
        {
            int topValue;
            // A top that is not a whole number drops the TOP clause; e.g. "50" gives SELECT TOP
            // (50), while "" or "all" returns every row.
            top = int.TryParse(top, out topValue) ? String.Format(" TOP ({0})", topValue) : String.Empty;
            // The inner query is aliased A so that the outer WHERE can filter on its output names.
            // Stato, Tipo and Paziente are display texts, so filters compare against labels rather
            // than stored codes. StatoSAC 6 and 7 reuse the labels of 4 and 5.
            string sql = "SELECT" + top + " * FROM (SELECT IdDocumento AS Identificativo, MetadataValue ProtocolloSAC,(CASE StatoSAC WHEN -1 THEN '{0}' WHEN 0 THEN '{1}' WHEN 1 THEN '{2}' WHEN 2 THEN '{3}' WHEN 3 THEN '{4}' WHEN 4 THEN '{5}' WHEN 5 THEN '{6}' WHEN 6 THEN '{5}' WHEN 7 THEN '{6}' ELSE '???' END) AS Stato, DataCreazione, (CASE Tipo WHEN 'PRESCRIZIONEFARMACEUTICA' THEN '{7}' WHEN 'PRESCRIZIONESPECIALISTICA' THEN '{8}' WHEN 'CERTIFICATOINPS' THEN '{9}' ELSE Tipo END) Tipo, CodiceFiscaleAutore Autore, ((CASE WHEN CognomePaziente IS NULL THEN '' ELSE CognomePaziente END) + ' ' + (CASE WHEN NomePaziente IS NULL THEN '' ELSE NomePaziente END) + '  ' + (CASE WHEN CodiceFiscalePaziente IS NULL THEN '' ELSE '('+CodiceFiscalePaziente+')' END)) AS Paziente, CodiceFiscaleDataEnterer Redattore FROM Documenti LEFT OUTER JOIN DocumentMetadata on Documenti.IdDocumento = DocumentMetadata.DocumentId AND MetadataName = 'SACProtInvio') A";
            // Fills placeholders {0} to {9} with the status and type labels before any WHERE text
            // is appended.
            sql = string.Format(sql, "Non definito", "Da Inviare", "Inviato", "Fallito", "Annullato", "Da confermare", "Non confermato", "Prescrizione Farmaceutica", "Prescrizione Specialistica", "Certificato INPS");
            string filters = string.Empty;
            Dictionary<string, object> parameters = new Dictionary<string, object>();
            // Non-admin users see only documents whose Autore equals their Id; an admin, who has
            // no Id, sees all of them.
            if (!Context.User.IsAdmin)
                AddFilter(ref filters, parameters, "Autore", Context.User.Id);
            AddFilter(ref filters, parameters, "Identificativo", idDocumento);
            AddFilter(ref filters, parameters, "Stato", statoDocumento);
            AddFilter(ref filters, parameters, "Tipo", tipoDocumento);
            AddFilter(ref filters, parameters, "Paziente", paziente, "LIKE '%' + {0} + '%'");
            AddFilter(ref filters, parameters, "ProtocolloSAC", protocolloSAC);
            if (!String.IsNullOrEmpty(filters))
                sql += " WHERE " + filters;
            DataSet dataset = new DataSet();
            IDbConnection conn = Connection;
            IDataAdapter dataAdapter = DataAdapter(sql, conn, parameters);
            dataAdapter.Fill(dataset);
            conn.Close();
            // Returns null only if no table was produced; an empty result still returns an empty
            // table.
            if (dataset != null && dataset.Tables.Count > 0)
                return dataset.Tables[0];
            return null;
        }

        public string GetDocumentBlob(string idDoc)
        {
            if (String.IsNullOrEmpty(idDoc)) return null;

            string sql = "SELECT Content FROM DocumentBlobs WHERE ContentId = @idDoc";
            Dictionary<string, object> parameters = new Dictionary<string, object>();
            parameters.Add("@idDoc", idDoc);

            DataSet dataset = new DataSet();
            IDbConnection conn = Connection;
            IDataAdapter dataAdapter = DataAdapter(sql, conn, parameters);
            dataAdapter.Fill(dataset);
            conn.Close();

            // Content is read as a byte array and decoded as UTF-8 text; when no row matches, the
            // method returns null.
            if (dataset != null && dataset.Tables.Count > 0 && dataset.Tables[0].Rows.Count > 0)
                return Encoding.UTF8.GetString(((byte[])dataset.Tables[0].Rows[0][0]));

            return null;
        }

        public string GetDocumentMetadataError(string idDoc)
        {
            if (String.IsNullOrEmpty(idDoc)) return null;

            // Matches either SACErrInvio or SACErrAnnull; when both exist, only the first row
            // returned is used, and no ordering is applied.
            string sql = "SELECT MetadataValue FROM DocumentMetadata WHERE DocumentId = @idDoc AND (MetadataName = 'SACErrInvio' OR MetadataName ='SACErrAnnull')";
            Dictionary<string, object> parameters = new Dictionary<string, object>();
            parameters.Add("@idDoc", idDoc);

            DataSet dataset = new DataSet();
            IDbConnection conn = Connection;
            IDataAdapter dataAdapter = DataAdapter(sql, conn, parameters);
            dataAdapter.Fill(dataset);
            conn.Close();

            if (dataset != null && dataset.Tables.Count > 0 && dataset.Tables[0].Rows.Count > 0)
                return dataset.Tables[0].Rows[0][0].ToString();

            return null;
        }
    }
}
