/*
 * Imports a laboratory report, given as a CDA XML document, into the exam-result table
 * seltaren_esami_esiti. EsitiRefertiDALC creates a fresh CDALaboratoryImport for each report, so
 * importer state never spans two documents. The import reads the header, finds the patient by
 * fiscal code and keeps that record in a field that result creation relies on. It then walks each
 * examination. SearchEsame matches an existing result or builds a new one through
 * Crea_Nuovo_Esito, the examination's references become analytes, an abnormal flag is derived, and
 * the result is updated or inserted.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;
using valvivex.CDA.Data;
using valvivex.CDA.Reader;
using valvivex.Integra.DAL.Exceptions;
using valvivex.Integra.Exceptions;
using valvivex.Integra.Model.CustomTypes;
using ELBERIA;

namespace valvivex.Integra.DAL.JALNENOR.DALC
{
    public class EsitiRefertiDALC: DALCBase
    {
        internal void ImportaReferto(XDocument CDAdocument)
        {
            // Each call uses its own importer instance, so the patient field and the prescription
            // Guid never carry over between documents.
            new CDALaboratoryImport().ImportaRefertoCDA(CDAdocument);

        }
    }
    internal class CDALaboratoryImport:CDAImporter
    {
        /// <summary>
        /// Created once per importer and used as id for every result Crea_Nuovo_Esito builds, so
        /// all results newly created from one document share it.
        /// </summary>
        Guid guid_prescrizione = Guid.NewGuid();
        /// <summary>
        /// Set by ImportaRefertoCDA before any examination is processed. Crea_Nuovo_Esito reads its
        /// rowguid, so it must not run before this assignment.
        /// </summary>
        Record_Assistito_Anagrafica paziente;
        internal override void ImportaRefertoCDA(XDocument CDAdoc)
        {
            if (CDAdoc == null)
                throw new DALException(DALException.ExceptionCode.PARAMETER_ERROR);

            CDAItems doc;
            string nextPagination;
            string error;
            var CF = "";
            var doclaborato = new CDALaboratoryReportData(CDAdoc);
            doclaborato.ReadHeader(out doc, out nextPagination, out error);
            // The fiscal code is read from the header with an empty default, and a missing one
            // stops the import before anything is written.
            CF = doc.GetByKey(PublicCatalogs.DocumentHeaderFields.Patient_CF, "").Value;
            if (String.IsNullOrEmpty(CF))
                throw new DALException(DALException.ExceptionCode.PATIENT_READ_FAILED,": il codice fiscale non è stato trovato");


            paziente = new Record_Assistito_Anagrafica();
            paziente.Search(CF, null, null, null, null, ref Utils.oGB.MyDB);
            // NF gets its own readable message; any other non-OK code is passed on as the message
            // of the inner exception.
            if (paziente.rc == "NF")
                throw new DALException(new Exception("Non esiste un paziente con codice fiscale "+CF+ " nell'archivio selezionato"), DALException.ExceptionCode.PATIENT_READ_FAILED, CF);
            if (paziente.rc != "OK")
                throw new DALException(new Exception(paziente.rc), DALException.ExceptionCode.PATIENT_READ_FAILED, CF);


            CDAItems exam;
            List<CDAItems> references;
            Record_Esami_Esiti esamefile = new Record_Esami_Esiti();
            // ReadExamination returns false when no examinations remain, which ends the loop.
            while (doclaborato.ReadExamination(out exam, out references, out nextPagination, out error))
            {
                esamefile = SearchEsame(exam, doc);
                List<analita> analiti = new List<analita>();
                // The esito of the matched or new record is reused and set to type A, because the
                // analytes read below replace its analyte list. This includes a template list that
                // Crea_Nuovo_Esito may have loaded.
                esito esito = esamefile.myEsito;
                esito.oTipo = "A";
                if (references != null && references.Count > 0)
                {

                    // The exam is flagged S as soon as one reference's abnormal flag is S, and
                    // later references are still read but no longer checked. For example, flags
                    // empty, S, empty give S, while all empty give an empty flag.
                    bool esami_flag = false;
                    foreach (CDAItems param in references)
                    {
                        var analitrovato = LeggiAnalita(param);
                        analiti.Add(analitrovato);
                        if (!esami_flag)
                        {
                            esami_flag = Utils.getAbnormalFlag(param, analitrovato.oEsito) == "S" ? true : false;
                        }

                    }
                    esamefile.esito = esami_flag ? "S" : "";
                }
                else
                {
                    // Without references, the examination itself is the only analyte and its own
                    // abnormal flag is stored unchanged.
                    var analitrovato = LeggiAnalita(exam);
                    analiti.Add(analitrovato);
                    esamefile.esito = Utils.getAbnormalFlag (exam, analitrovato.oEsito);

                }
                if (analiti.Count > 0)
                {
                    esito.oAnalita = analiti.ToArray();
                    esamefile.nota_esito = esito.getXml();
                    // Records that SearchEsame loaded from the table carry rc OK and are updated;
                    // the rest are inserted. After either call rc holds the write outcome, and a
                    // failure aborts the import with the exam name and code. Results saved for
                    // earlier examinations are not undone here.
                    if (esamefile.rc == "OK")
                        esamefile.Update(ref Utils.oGB.MyDB, true);
                    else
                        esamefile.Insert(ref Utils.oGB.MyDB, true);

                    if (esamefile.rc != "OK")
                        throw new Exception("Non è stato possibile salvare l'esito dell'esame " +
                            esamefile.nome + " " + Environment.NewLine +
                            " " + esamefile.rc);
                }





            }


        }

        /// <summary>
        /// Copies one CDA item into an analyte, with each field defaulting to an empty string when
        /// its key is absent. The reference range text comes from Utils.getRangeString.
        /// </summary>
        private static analita LeggiAnalita(CDAItems AnalitaItems)
        {
            var analitaname = new analita()
            {
                oNome = AnalitaItems.GetByKey(PublicCatalogs.ExaminationFields.Description, "").Value,
                oCodice = AnalitaItems.GetByKey(PublicCatalogs.ExaminationFields.Code, "").Value,
                oEsito = AnalitaItems.GetByKey(PublicCatalogs.ExaminationFields.Result, "").Value,
                oMisura = AnalitaItems.GetByKey(PublicCatalogs.ExaminationFields.UnitOfMeasure, "").Value,
                oFlag = AnalitaItems.GetByKey(PublicCatalogs.ExaminationFields.AbnormalFlag, "").Value,
                oRiferimento = Utils.getRangeString(AnalitaItems)
            };
            return analitaname;
        }

        /// <summary>
        /// True only for a non-empty string of ASCII digits 0 to 9: 00123 passes, while -1, 1.5 and
        /// 12a fail.
        /// </summary>
        private static bool IsNumeric(string value)
        {
            if (string.IsNullOrEmpty(value))
                return false;
            foreach (char ch in value)
            {
                if (ch < '0' || ch > '9')
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Tries three matches in order: document id, the header's prescription id as a 15-digit
        /// number, then the same id as 15 or 17 characters; if none hits a new result is built.
        /// </summary>
        private Record_Esami_Esiti SearchEsame(CDAItems examinationDataComp,CDAItems HDRitems)
        {
            try
            {
                Record_Esami_Esiti efound = new Record_Esami_Esiti();

                var numDoc = HDRitems.GetByKey(PublicCatalogs.DocumentHeaderFields.Document_Id, "").Value;
                var numRe = HDRitems.GetByKey(PublicCatalogs.DocumentHeaderFields.Prescription_Id, "").Value;
                var numRest = HDRitems.GetByKey(PublicCatalogs.DocumentHeaderFields.Prescription_Id, "").Value;

                // The effective time falls back to today's date as yyyyMMdd when the header lacks
                // it.
                var date = HDRitems.GetByKey(PublicCatalogs.DocumentHeaderFields.Document_EffectiveTime, DateTime.Now.ToString("yyyyMMdd")).Value;

                var EsaName = examinationDataComp.GetByKey(PublicCatalogs.ExaminationFields.Description, "").Value;
                var EsaCodeReg = examinationDataComp.GetByKey(PublicCatalogs.ExaminationFields.Code, "").Value;
                string sql = "";
                myDataView view = null;
                // In every step only the first matching row of the view is loaded into efound.
                if (!String.IsNullOrEmpty( numDoc))
                {
                    sql = "SELECT * FROM seltaren_esami_esiti where " +
                                      "codice_referto_sole = " + ValidateData.SQLString(numDoc) +
                                      " and codice_reg = " + ValidateData.SQLString(EsaCodeReg) + "";
                    if (Utils.oGB.MyDB.getView(ref view, sql, "seltaren_esami_esiti") == "OK")
                    {
                        if (view.Count > 0)
                            efound.Load_Record(view, ref Utils.oGB.MyDB, 0);
                    }
                }

    
                // Each later step runs only while efound.rc is still not OK. Here a 15-digit id is
                // split into 5 and 10 digits, so 123451234567890 gives estremi_1 12345 and
                // estremi_2 1234567890. IsNumeric ensures that only digits go unquoted into the
                // SQL.
                if (efound.rc != "OK" && !string.IsNullOrEmpty(numRe) && numRe.Length == 15 && IsNumeric(numRe))
                {
                    var numRe1 = numRe.Substring(0, 5);
                    var numRe2 = numRe.Substring(5, 10);
                    sql = "SELECT ES.* FROM seltaren_esami_esiti" +
                                      " ES LEFT JOIN seltaren_esami EX ON ES.id =  EX.rowguid WHERE " +
                                      "EX.estremi_1 = " + numRe1 +
                                      " AND EX.estremi_2 = " + numRe2 +
                                      " AND ES.codice_reg = " + ValidateData.SQLString(EsaCodeReg) + " ";
                    if (Utils.oGB.MyDB.getView(ref view, sql, "seltaren_esami_esiti") == "OK")
                    {
                        if (view.Count > 0)
                            efound.Load_Record(view, ref Utils.oGB.MyDB, 0);
                    }
                }





                // This step is entered when the prescription id is present and the steps above found
                // nothing.
                if (efound.rc != "OK" && !string.IsNullOrEmpty(numRe))
                {
                    string numRe1 = "";
                    string numRe2 = "";
                    // For 17 characters digits are taken from offsets 1 and 7; for 15 from 0 and
                    // 5; other lengths leave both parts empty and skip the query.
                    if (numRest.Length == 17)
                    {
                        // Example: A12345B1234567890 gives 12345 and 1234567890; the characters at
                        // offsets 0 and 6 are dropped.
                        numRe1 = numRest.Substring(1, 5);
                        numRe2 = numRest.Substring(7, 10);
                    }
                    else if (numRest.Length == 15)
                    {
                        numRe1 = numRest.Substring(0, 5);
                        numRe2 = numRest.Substring(5, 10);
                    }
                    // Non-digit characters in either part also skip the query, since both parts
                    // are inserted into the SQL without quotes.
                    if (IsNumeric(numRe1) && IsNumeric(numRe2))
                    {
                        sql = "SELECT ES.* FROM seltaren_esami_esiti" +
                                         " ES LEFT JOIN seltaren_esami EX ON ES.id =  EX.rowguid WHERE " +
                                         "EX.estremi_1 = " + numRe1 +
                                         " AND EX.estremi_2 = " + numRe2 +
                                         " AND ES.codice_reg = " + ValidateData.SQLString(EsaCodeReg) + " ";
                        if (Utils.oGB.MyDB.getView(ref view, sql, "seltaren_esami_esiti") == "OK")
                        {
                            if (view.Count > 0)
                                efound.Load_Record(view, ref Utils.oGB.MyDB, 0);
                        }
                    }

                }

                if (efound.rc != "OK")
                    efound = Crea_Nuovo_Esito(EsaName, EsaCodeReg);

                // Found and new results alike get the document id, so a later import of the same
                // document can match in the first query on codice_referto_sole.
                efound.codice_referto_sole = numDoc;
                DateTime outDate;
                // If TryToLocalDateTime cannot parse the effective time, the current time is used.
                if (date.TryToLocalDateTime(out outDate))
                    efound.data = outDate;
                else
                    efound.data = DateTime.Now;
                return efound;
            }
            catch (Exception ex)
            {
                // Any failure is rethrown as a plain Exception whose message carries the original
                // message.
                throw new Exception("Impossibile trovare l'esame: " + ex.Message);
            }
        }

        /// <summary>
        /// Builds an unsaved result for the patient with the exam's description and regional code.
        /// It fills branca and codice_dm96 from the service catalogue and preloads an analyte
        /// template from tab_analiti.
        /// </summary>
        private Record_Esami_Esiti Crea_Nuovo_Esito(string DescrizioneEsame, string CodiceRegEsame)
         {

             var tab_controlli = new Record_tab_prestazioni();
             tab_controlli.ReadByCodiceRegionale(CodiceRegEsame, "00", DateTime.MinValue, "", ref Utils.oGB.MyDB, true);
             // A failed catalogue read is replaced by an empty record, so the assignments below
             // still run with that record's default values.
             if (tab_controlli.rc != "OK")
                 tab_controlli = new Record_tab_prestazioni();
             Record_Esami_Esiti efound = new Record_Esami_Esiti();
             efound.id = this.guid_prescrizione;
             efound.branca = tab_controlli.branca;
             // codice links the result to the patient that ImportaRefertoCDA found.
             efound.codice = paziente.rowguid;
             efound.codice_dm96 = tab_controlli.codice;
             efound.codice_reg = CodiceRegEsame;
             efound.nome = DescrizioneEsame;
             efound.pezzi = 1;
             efound.tipo = "LA";



             esito Esito = new esito();
             Esito.oTipo = "E";
             myDataView view = null;
             string sql = "";
             // The template query prefers the catalogue's codice_banca_dati and falls back to the
             // regional code. With neither, no query runs and the esito stays type E with no
             // analytes.
             if (!string.IsNullOrEmpty(tab_controlli.codice_banca_dati))
             {
                 sql = "SELECT * from tab_analiti where codice_banca_dati_prestazione = " +
                     ValidateData.SQLString(tab_controlli.codice_banca_dati) + " order by ordine";
             }
             else if (!string.IsNullOrEmpty(CodiceRegEsame))
             {
                 sql = "SELECT * from tab_analiti where codice_regionale = " +
                     ValidateData.SQLString(CodiceRegEsame) + " order by ordine";
             }
             if (!string.IsNullOrEmpty(sql))
             {
                 if (Utils.oGB.MyDB.getView(ref view, sql, "tab_analiti") == "OK")
                 {
                     if (view.Count > 0)
                     {
                         efound.analiti = new List<analita>();
                         for (int i = 0; i <= view.Count - 1; i++)
                         {
                             var analitaname = new analita()
                             {
                                 oCodice = view.getStringValue(i, "codice_analita"),
                                 oNome = view.getStringValue(i, "descrizione_analita"),
                                 oRiferimento = view.getStringValue(i, "riferimento")
                             };
                             efound.analiti.Add(analitaname);
                         }
                         // Template rows, taken in ordine order, switch the esito to type A. Each
                         // row carries a code, name and reference range but no result value.
                         Esito.oTipo = "A";
                         Esito.oAnalita = efound.analiti.ToArray();
                     }
                 }

             }
             efound.nota_esito = Esito.getXml();
             // ImportaRefertoCDA later replaces this esito's analyte list with the document's
             // analytes, while analiti keeps the template.
             efound.myEsito = Esito;
             return efound;
         }



    }

}
