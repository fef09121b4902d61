/*
 * Entry point on the Integra side to the JALNENOR data access classes. Every public method first
 * calls Utils.ConnectCurrentDb, then builds a new DALC for the job and forwards its arguments to
 * it. Results go back unchanged from the DALC. The class holds no state, so calls don't depend on
 * one another.
 */
using System;
using System.Xml.Linq;
using valvivex.Integra.DAL.JALNENOR.DALC;
using valvivex.Integra.Model.AttiClinici.PatientSummary;
using valvivex.Integra.Model.Soggetti;

namespace valvivex.Integra.DAL.JALNENOR
{
    /// <summary>
    /// Ingresso del lato Integra: ogni lavoro si collega all'archivio tramite Utils (Utils.oGB deve
    /// essere già assegnato) e passa al suo DALC.
    /// </summary>
    public class JALNENORDataAccess
    {
        public void ImportaReferto(XDocument CDAdocument)
        {
            // The connection is made before the DALC is built, here and in every method below.
            Utils.ConnectCurrentDb();
            new EsitiRefertiDALC().ImportaReferto(CDAdocument);
        }

        public bool ExistsEsenzionePaziente(string codePaziente, Esenzione esenzione)
        {
            Utils.ConnectCurrentDb();
            return new EsenzioniDALC().ExistsEsenzionePaziente(codePaziente, esenzione);
        }

        public void SaveEsenzionePaziente(string codePaziente, Esenzione esenzione)
        {
            Utils.ConnectCurrentDb();
            new EsenzioniDALC().SaveEsenzionePaziente(codePaziente, esenzione);
        }

        public void UpdateEsenzionePaziente(string codePaziente, Esenzione esenzione)
        {
            Utils.ConnectCurrentDb();
            new EsenzioniDALC().UpdateEsenzionePaziente(codePaziente, esenzione);
        }

        public void RemoveEsenzionePaziente(string codePaziente, Esenzione esenzione)
        {
            Utils.ConnectCurrentDb();
            new EsenzioniDALC().RemoveEsenzionePaziente(codePaziente, esenzione);
        }

        /// <summary>
        /// Takes only the patient code, with no Esenzione, unlike RemoveEsenzionePaziente.
        /// </summary>
        public void RemoveEsenzioniPaziente(string codePaziente)
        {
            Utils.ConnectCurrentDb();
            new EsenzioniDALC().RemoveEsenzioniPaziente(codePaziente);
        }

        /// <summary>
        /// statoPaziente goes by ref to StatoPazienteDALC, which can fill it or replace it.
        /// </summary>
        public void GetCapacitaMotoria(ref StatoPaziente statoPaziente, string codePaziente)
        {
            Utils.ConnectCurrentDb();
            new StatoPazienteDALC().GetCapacitaMotoria(ref statoPaziente, codePaziente);
        }

        /// <summary>
        /// The nullable result comes straight from VaccinazioniDALC.
        /// </summary>
        public DateTime? GetDataRendicontazioneByIdRowGuid(string idRowGuid)
        {
            Utils.ConnectCurrentDb();
            return new VaccinazioniDALC().GetDataRendicontazioneByIdRowGuid(idRowGuid);
        }
    }
}
