/*
 * Reads, inserts, updates and deletes a patient's exemption rows through Record_Esenzione, keyed
 * by the patient's external Guid and an exemption code. The entry points that take a patient code
 * resolve it with Helper.getExternalRowguidPaziente. A failed lookup, a null exemption or an empty
 * exemption code is rejected with PARAMETER_ERROR before any database work. Single-row lookups
 * build one search key from the exemption code and, when present, the problem code. Outcomes come
 * back in the record's rc string, where OK means success and NF means not found. Other failures
 * are logged and wrapped in a DALException with an operation-specific code.
 */
using System;
using System.Data;
using valvivex.Integra.DAL.JALNENOR.Exceptions;
using valvivex.Integra.DAL.Exceptions;
using valvivex.Integra.Exceptions;
using valvivex.Integra.Model;
using valvivex.Integra.Model.CustomTypes;
using valvivex.Integra.Model.Soggetti;
using ELBERIA;

namespace valvivex.Integra.DAL.JALNENOR.DALC
{
    internal class EsenzioniDALC : DALCBase
    {
        internal bool ExistsEsenzionePaziente(string codePaziente, Esenzione esenzione)
        {
            Guid extGuidPaziente;
            // The parameter check sits outside the try, so its PARAMETER_ERROR reaches the caller
            // as it is and is not rewrapped as ESENZIONI_READ_FAILED.
            if (!Helper.getExternalRowguidPaziente(codePaziente, out extGuidPaziente) || esenzione == null || string.IsNullOrEmpty(esenzione.GetCodiceEsenzione()) )
                throw new DALException(DALException.ExceptionCode.PARAMETER_ERROR);
            try
            {
                var codeEsenzione = esenzione.GetCodiceEsenzione();
                // The search key is the exemption code, plus a dot and the problem code when one
                // is set: code X01 with problem P2 searches X01.P2, and with no problem just X01.
                // RemoveEsenzionePaziente and UpdateEsenzionePaziente build the same key, so the
                // three must stay identical.
                if (!string.IsNullOrEmpty(esenzione.GetCodiceProblema()))
                    codeEsenzione= codeEsenzione+ "." + esenzione.GetCodiceProblema();
                Record_Esenzione record_Esenzione = new Record_Esenzione();
                record_Esenzione.Search(codeEsenzione, extGuidPaziente, ref Utils.oGB.MyDB);
                if (record_Esenzione.rc == "OK")
                    return true;
                if (record_Esenzione.rc == "NF")
                    return false;
                // Any rc other than OK or NF is raised here so the catch below logs it and wraps
                // it as ESENZIONI_READ_FAILED.
                throw new Exception(record_Esenzione.rc);
            }
            catch (Exception ex)
            {
                DalIntegraLogger.Current.Error(ex.Message.ToString(), ex);
                throw new DALException(ex, DALException.ExceptionCode.ESENZIONI_READ_FAILED, esenzione.GetCodiceEsenzione(), codePaziente);
            }
        }
        internal void RemoveEsenzionePaziente(string codePaziente, Esenzione esenzione)
        {
            Guid extGuidPaziente;
            if (!Helper.getExternalRowguidPaziente(codePaziente, out extGuidPaziente) || esenzione == null || string.IsNullOrEmpty(esenzione.GetCodiceEsenzione()))
                throw new DALException(DALException.ExceptionCode.PARAMETER_ERROR);

            // Validation happens only in this overload; the Guid overload goes straight to the
            // search.
            RemoveEsenzionePaziente(extGuidPaziente, esenzione);
        }
        internal void RemoveEsenzionePaziente(Guid extGuidPaziente, Esenzione esenzione)
        {
            try
            {
                var codeEsenzione = esenzione.GetCodiceEsenzione();
                if (!string.IsNullOrEmpty(esenzione.GetCodiceProblema()))
                    codeEsenzione = codeEsenzione + "." + esenzione.GetCodiceProblema();
                Record_Esenzione record_Esenzione = new Record_Esenzione();
                record_Esenzione.Search(codeEsenzione, extGuidPaziente, ref Utils.oGB.MyDB);
                // Only a found row is deleted, and after Delete rc holds the delete outcome, so
                // the next check tests the delete rather than the search.
                if (record_Esenzione.rc == "OK")
                    record_Esenzione.Delete(ref Utils.oGB.MyDB, "AUT");
                // NF from the search means there is nothing to remove and the method returns
                // quietly. Any other code from search or delete becomes ESENZIONI_REMOVE_FAILED,
                // reported with the Guid instead of the patient code.
                if (record_Esenzione.rc != "OK" & record_Esenzione.rc != "NF")
                    throw new Exception(record_Esenzione.rc);
            }
            catch (Exception ex)
            {
                DalIntegraLogger.Current.Error(ex.Message.ToString(), ex);
                throw new DALException(ex, DALException.ExceptionCode.ESENZIONI_REMOVE_FAILED, esenzione.GetCodiceEsenzione(), extGuidPaziente.ToString());
            }
        }
        internal void RemoveEsenzioniPaziente(string codePaziente)
        {
            Guid extGuidPaziente;
            if (!Helper.getExternalRowguidPaziente(codePaziente, out extGuidPaziente))
                throw new DALException(DALException.ExceptionCode.PARAMETER_ERROR);
            try
            {
                // Rows whose codice equals the patient Guid belong to that patient;
                // SaveEsenzionePaziente writes that same Guid into codice.
                var query = string.Format(@"SELECT rowguid FROM seltaren_esenzioni WHERE codice = '{0}'" , extGuidPaziente.ToString());
                var pat=new DataTable();
                // A query result other than OK deletes nothing and raises no error.
                if (Utils.oGB.MyDB.GetDataTable(ref pat,query ) == "OK")
                {
                    foreach (DataRow dr in pat.Rows)
                    {
                        Record_Esenzione record_Esenzione = new Record_Esenzione();
                        record_Esenzione.ReadByGuid(dr.Field<Guid>("rowguid"), ref Utils.oGB.MyDB);
                        record_Esenzione.Delete(ref Utils.oGB.MyDB,"AUT");
                        // The first failed delete stops the loop, and rows already deleted in
                        // earlier iterations are not restored.
                        if (record_Esenzione.rc != "OK")
                            throw new Exception(record_Esenzione.rc);
                    }
                }
            }
            catch (Exception ex)
            {
                DalIntegraLogger.Current.Error(ex.Message.ToString(), ex);
                throw new DALException(ex, DALException.ExceptionCode.ESENZIONI_REMOVE_ALL_FAILED, codePaziente);
            }
        }
        internal void SaveEsenzionePaziente(string codePaziente, Esenzione esenzione)
        {
            Guid extGuidPaziente;
            if (!Helper.getExternalRowguidPaziente(codePaziente, out extGuidPaziente)|| esenzione == null || string.IsNullOrEmpty(esenzione.GetCodiceEsenzione()))
                throw new DALException(DALException.ExceptionCode.PARAMETER_ERROR);

            try
            {
                Record_Esenzione esenzioneJALNENOR = Helper.ConvertEsenzioneFromIntegraToJALNENOR(esenzione);
                // The converted record's codice is overwritten with the patient Guid, which is
                // what ties the row to the patient for every lookup in this class.
                esenzioneJALNENOR.codice = extGuidPaziente;
                esenzioneJALNENOR.Insert(ref Utils.oGB.MyDB, "", true);
                if (esenzioneJALNENOR.rc != "OK")
                    throw new DFDDALException(DFDDALException.ExceptionCode.INTDFDDAL_02040, esenzione.GetCodiceEsenzione(), extGuidPaziente.ToString(), esenzioneJALNENOR.rc);
            }
            catch (IntegraException ex)
            {
                // Exceptions already of type IntegraException are logged and rethrown unchanged so
                // their own code survives. Everything else is wrapped as ESENZIONI_WRITE_FAILED.
                DalIntegraLogger.Current.Error(ex.Message.ToString(), ex);
                throw;
            }
            catch (Exception ex)
            {
                DalIntegraLogger.Current.Error(ex.Message.ToString(), ex);
                throw new DALException(ex, DALException.ExceptionCode.ESENZIONI_WRITE_FAILED, esenzione.GetCodiceEsenzione(), codePaziente);
            }
        }
        internal void UpdateEsenzionePaziente(string codePaziente, Esenzione esenzione)
        {
            Guid extGuidPaziente;
            if (!Helper.getExternalRowguidPaziente(codePaziente, out extGuidPaziente)||esenzione == null || string.IsNullOrEmpty(esenzione.GetCodiceEsenzione()))
                throw new DALException(DALException.ExceptionCode.PARAMETER_ERROR);
            try
            {
                Record_Esenzione esenzioneJALNENOR = new Record_Esenzione();

                var codeEsenzione = esenzione.GetCodiceEsenzione();
                if (!string.IsNullOrEmpty(esenzione.GetCodiceProblema()))
                    codeEsenzione = codeEsenzione + "." + esenzione.GetCodiceProblema();

                // Only an existing row is updated: if Search returns anything but OK, including
                // NF, the method returns with no change and no error.
                esenzioneJALNENOR.Search(codeEsenzione, extGuidPaziente,  ref Utils.oGB.MyDB);
                if (esenzioneJALNENOR.rc == "OK")
                {
                    // Converting into the loaded record updates the row Search found. codice is
                    // then reassigned so it stays the patient Guid whatever the conversion writes.
                    Helper.ConvertEsenzioneFromIntegraToJALNENOR(esenzione, ref esenzioneJALNENOR);
                    esenzioneJALNENOR.codice = extGuidPaziente;
                    esenzioneJALNENOR.Update(ref Utils.oGB.MyDB,"", true);
                    if (esenzioneJALNENOR.rc != "OK")
                        throw new DFDDALException(DFDDALException.ExceptionCode.INTDFDDAL_02040, esenzione.GetCodiceEsenzione(), extGuidPaziente.ToString(), esenzioneJALNENOR.rc);
                }


            }
            catch (IntegraException ex)
            {
                DalIntegraLogger.Current.Error(ex.Message.ToString(), ex);
                throw;
            }
            catch (Exception ex)
            {
                DalIntegraLogger.Current.Error(ex.Message.ToString(), ex);
                throw new DALException(ex, DALException.ExceptionCode.ESENZIONI_UPDATE_FAILED, esenzione.GetCodiceEsenzione(), codePaziente);
            }
        }
    }
}
