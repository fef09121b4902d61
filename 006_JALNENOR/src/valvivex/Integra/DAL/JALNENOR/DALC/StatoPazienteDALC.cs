/*
 * Reads a patient's motor-capacity code from seltaren_anamnesi and decodes it into the
 * StatoPaziente passed by reference. Any read failure is logged and wrapped in a DALException.
 */
using System.Data;
using System;
using valvivex.Integra.DAL.Exceptions;
using valvivex.Integra.Model.AttiClinici;
using valvivex.Integra.Model.Codifiche;
using valvivex.Integra.Model.AttiClinici.PatientSummary;
using ELBERIA;

namespace valvivex.Integra.DAL.JALNENOR.DALC
{
    internal class StatoPazienteDALC : DALCBase
    {
        internal void GetCapacitaMotoria(ref StatoPaziente statoPaziente, string codePaziente)
        {
            Guid extGuidPaziente = Guid.Empty;
            // Unlike the exemption methods, the patient code must itself parse as a Guid, and that
            // Guid is matched against the anamnesis rowguid.
            if (String.IsNullOrEmpty(codePaziente) || !Helper.TryParseGuid(codePaziente, out extGuidPaziente))
                throw new DALException(DALException.ExceptionCode.PARAMETER_ERROR);

            try
            {
                DataTable dt = new DataTable();

                if (Utils.oGB.MyDB.GetDataTable(ref dt, String.Format(@"SELECT capacita_motoria_codice FROM seltaren_anamnesi WHERE rowguid = '{0}'", extGuidPaziente)) == "OK")
                {
                    if (dt.Rows.Count > 0)
                    {
                        foreach (DataRow dr in dt.Rows)
                        {
                            // A null decode or an empty key leaves CapacitaMotoria unchanged. With
                            // several rows the last valid one wins, and with no rows statoPaziente
                            // is left untouched.
                            var cap = Helper.DecodificaCapacitaMotoria(dr.Field<string>("capacita_motoria_codice"));
                            if (cap!=null)
                                if (!String.IsNullOrEmpty(cap.Value.Key))
                                    statoPaziente.CapacitaMotoria = new CapacitaMotoria(cap.Value.Key, cap.Value.Value);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DalIntegraLogger.Current.Error(ex.Message, ex);
                throw new DALException(ex,DALException.ExceptionCode.PATIENTSUMMARY_CAPACITAMOTORIA_READ_FAILED);
            }
        }
      
      
    }
}
