using System;
using System.Collections.Generic;
using ELBERIA;
using valvivex.Integra.Model.Soggetti;

namespace valvivex.Integra.DAL.JALNENOR.DALC
{
    /// <summary>
    /// Conversioni tra i tipi di Integra e i record dell'archivio JALNENOR.
    /// </summary>
    internal static class Helper
    {
        internal static bool TryParseGuid(string value, out Guid guid)
        {
            return Guid.TryParse(value, out guid);
        }

        /// <summary>
        /// Il codice paziente di Integra è il guid del paziente nell'archivio (seltaren_pazienti.rowguid).
        /// </summary>
        internal static bool getExternalRowguidPaziente(string codePaziente, out Guid extGuidPaziente)
        {
            return TryParseGuid(codePaziente, out extGuidPaziente);
        }

        /// <summary>
        /// Codice e descrizione dalla tabella delle capacità motorie; null per un codice vuoto o
        /// sconosciuto.
        /// </summary>
        internal static KeyValuePair<string, string>? DecodificaCapacitaMotoria(string codice)
        {
            string descrizione = new Tab_Capacità_Motoria().CercaDescrizione(codice ?? "");
            if (string.IsNullOrEmpty(descrizione))
                return null;
            return new KeyValuePair<string, string>(codice, descrizione);
        }

        internal static Record_Esenzione ConvertEsenzioneFromIntegraToJALNENOR(Esenzione esenzione)
        {
            Record_Esenzione record = new Record_Esenzione();
            ConvertEsenzioneFromIntegraToJALNENOR(esenzione, ref record);
            return record;
        }

        /// <summary>
        /// Il codice SSN del record unisce esenzione e problema con un punto, come nelle ricerche
        /// dei DALC ("048" e "0001" danno "048.0001").
        /// </summary>
        internal static void ConvertEsenzioneFromIntegraToJALNENOR(Esenzione esenzione, ref Record_Esenzione record)
        {
            record.codice_ssn = esenzione.GetCodiceEsenzione();
            if (!string.IsNullOrEmpty(esenzione.GetCodiceProblema()))
                record.codice_ssn = record.codice_ssn + "." + esenzione.GetCodiceProblema();
            record.esenzione = esenzione.Descrizione ?? "";
            if (esenzione.DataInizioValidita.HasValue)
                record.inizio_validita = esenzione.DataInizioValidita.Value.ToString();
            if (esenzione.DataScadenza.HasValue)
                record.scadenza = esenzione.DataScadenza.Value;
        }
    }
}
