/*
 * Looks up an immunisation record by its row Guid and returns its reporting date, or null when
 * there is none.
 */
using valvivex.Integra.DAL.JALNENOR.Exceptions;
using valvivex.Integra.DAL.Exceptions;
using valvivex.Integra.Model.AttiClinici.Vaccinazioni;
using valvivex.Integra.Model.Soggetti;
using ELBERIA;
using System;

namespace valvivex.Integra.DAL.JALNENOR.DALC
{
    public class VaccinazioniDALC : DALCBase
    {
         
        internal DateTime? GetDataRendicontazioneByIdRowGuid(string idRowGuid)
        {
            DateTime? res = null;
            // Every failure, including an id that does not parse as a Guid, is logged and not
            // rethrown, so callers get null just as for a missing record.
            try
            {
                Guid idrowguid = Guid.Empty;
                if (string.IsNullOrEmpty(idRowGuid) || !Helper.TryParseGuid(idRowGuid, out idrowguid))
                    throw new Exception("CodiceInternoApplicativo errato");
                 
                {
                    Record_Immunizzazione esenzioneJALNENOR = new Record_Immunizzazione();
                    esenzioneJALNENOR.ReadByGuid(idrowguid, ref Utils.oGB.MyDB);
                    // A record that is not found, or one whose date equals the fixed value
                    // compared here, leaves the result null.
                    if (esenzioneJALNENOR.rc == "OK" && esenzioneJALNENOR.data_rendicontazione != new DateTime(1800, 1, 1))
                        res = esenzioneJALNENOR.data_rendicontazione;
                }            
            }
            catch (Exception e)                   {            DalIntegraLogger.Current.Error(e.Message.ToString(), e);                    }
            return res;
        }
    }
}
