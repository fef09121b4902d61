/*
 * Static helpers that seed, look up and remove patient records and read stored lab results through
 * the shared connection in Utils.oGB.MyDB. A patient is passed as a serialized string that the
 * ELBERIA record type turns back into a Record_Assistito_Anagrafica. Every method uses that shared
 * connection, so Utils must have opened it first, for example through ConnectCurrentDb. Success is
 * judged by the "OK" status strings the record and database calls return.
 */
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.Transactions;
using ELBERIA;
using valvivex.Integra.Model;
using valvivex.Integra.DAL.JALNENOR.Exceptions;
using valvivex.Integra.Model.Esiti;
using valvivex.Integra.Model.Windows.EsamiLaboratorio;
using System.Xml.Linq;
using valvivex.CDA.Reader.V1;
using valvivex.CDA.Data.V1;

using valvivex.CDA.Reader;
using valvivex.CDA.Reader.V2;
using System.Data.SqlTypes;

namespace valvivex.Integra.DAL.JALNENOR
{
    public class TestHelper
    {
        public static XDocument ReadCDAstringXml(string xml)
        {
            return XDocument.Parse(xml);
        }

        /// <summary>
        /// Upserts the patient: it looks the serialized patient up by its id_assistito, inserts
        /// when the lookup reports "NF" and updates otherwise, then returns whether the final
        /// status is "OK".
        /// </summary>
        public static bool SetupPaziente(string paziente)
        {
            ELBERIA.Record_Assistito_Anagrafica recListino = new ELBERIA.Record_Assistito_Anagrafica();
            recListino = (ELBERIA.Record_Assistito_Anagrafica)recListino.LoadFromMemoryString(paziente, typeof(ELBERIA.Record_Assistito_Anagrafica));
            recListino.ReadByGuid(recListino.id_assistito, ref Utils.oGB.MyDB);
            // "NF" is the not-found status left in rc by ReadByGuid; any other status, including
            // an error, takes the update path.
            if (recListino.rc == "NF")
            {
                // The record is rebuilt from the string before writing, so the insert or update
                // sends the serialized values and not what the lookup left in the record.
                recListino = (ELBERIA.Record_Assistito_Anagrafica)recListino.LoadFromMemoryString(paziente, typeof(ELBERIA.Record_Assistito_Anagrafica));
                recListino.Insert(ref Utils.oGB.MyDB, true, false);
            }
            else
            {
                recListino = (ELBERIA.Record_Assistito_Anagrafica)recListino.LoadFromMemoryString(paziente, typeof(ELBERIA.Record_Assistito_Anagrafica));
                recListino.Update(ref Utils.oGB.MyDB, true);
            }

            return recListino.rc == "OK";
        }

        /// <summary>
        /// Deletion succeeds only when EliminaPaziente returns exactly "OK"; the record passed in
        /// is built from the string alone, with no prior lookup.
        /// </summary>
        public static bool DeletePaziente(string paziente)
        {
            ELBERIA.Record_Assistito_Anagrafica recListino = new ELBERIA.Record_Assistito_Anagrafica();
            recListino = (ELBERIA.Record_Assistito_Anagrafica)recListino.LoadFromMemoryString(paziente, typeof(ELBERIA.Record_Assistito_Anagrafica));
            return ELBERIA.Record_Assistito_Anagrafica.EliminaPaziente(recListino, ref Utils.oGB.MyDB, "TMP", false) == "OK";
        }

        /// <summary>
        /// Returns the record after a search on the fiscal code alone, with the other four criteria
        /// empty; callers must check the record's own state to know whether a match was found.
        /// </summary>
        public static ELBERIA.Record_Assistito_Anagrafica getPazienteFromCodiceFiscale(string codice_fiscale)
        {
            ELBERIA.Record_Assistito_Anagrafica rintracciaAssistito = new Record_Assistito_Anagrafica();
            rintracciaAssistito.Search(codice_fiscale, "", "", "", "", ref Utils.oGB.MyDB);
            return rintracciaAssistito;
        }

        /// <summary>
        /// Loads every row whose codice_referto_sole equals the given CDA id into its own
        /// Record_Esami_Esiti, in view order.
        /// </summary>
        public static List<Record_Esami_Esiti> GetEsitiLaboratorioFromIdCDA(string idCDA)
        {
            List<Record_Esami_Esiti> esitiList = new List<Record_Esami_Esiti>();

            string sqlString = "SELECT * FROM seltaren_esami_esiti WHERE codice_referto_sole = " + ValidateData.SQLString(idCDA, 0, true);
            myDataView viewControllo = new myDataView();
            // When the query does not return "OK", the list comes back empty, the same result as a
            // query that matches no rows.
            if (Utils.oGB.MyDB.getView(ref viewControllo, sqlString, "seltaren_esami_esiti") == "OK")
            {

                for (int i = 0; i <= viewControllo.Count - 1; i++)
                {
                    ELBERIA.Record_Esami_Esiti record = new Record_Esami_Esiti();
                    record.Load_Record(viewControllo, ref Utils.oGB.MyDB, i);
                    esitiList.Add(record);
                }

            }
            return esitiList;
        }
    }
}
