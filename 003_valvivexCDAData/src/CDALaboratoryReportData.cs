/*
 * Reads a CDA laboratory report, given either as a file path or as a loaded XDocument, and returns
 * its header and its examinations through out parameters rather than exceptions. One report reader
 * is created on first use and shared by header and examination reading. The examination reader is
 * also created once and keeps its position, so repeated ReadExamination calls step through the
 * examinations in order. Failures come back as a code and message pair, and the code is null for
 * failures not raised as CDAException.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;
using valvivex.CDA.Reader;

namespace valvivex.CDA.Data
{
    public class CDALaboratoryReportData
    {
        #region [private] {dati}
        private CDALaboratoryReportReader _CDALaboratoryReportReader;
        private valvivex.CDA.Reader.CDALaboratoryReportReader.CDAExaminationsReader _CDAExaminationsReader;
        private XDocument _CDA;
        private string _file;
        /// <summary>
        /// Both code-system lists start with the universal code system as their only entry;
        /// assigning a new list through the setter drops it unless the new list contains it.
        /// </summary>
        private List<string> _codesSystemExamination = new List<string>(2) { valvivex.CDA.Reader.PublicCatalogs.OID.codeSystemUniversal };
        private List<string> _codesSystemAnalytes = new List<string>(2) { valvivex.CDA.Reader.PublicCatalogs.OID.codeSystemUniversal };
        private string _orderIdRoot = valvivex.CDA.Reader.PublicCatalogs.OID.NumeroRicettaElettronico;
        #endregion
        #region [public] {costruttori}
        public CDALaboratoryReportData(string file)
        {
            _file = file;
        }
        public CDALaboratoryReportData(XDocument CDA)
        {
            _CDA = CDA;
        }
        #endregion
        #region [public] {proprietà}
        public string OrderIdRoot
        {
            get { return _orderIdRoot; }
            set { _orderIdRoot = value; }
        }
        /// <summary>
        /// Lista Codifiche sistema
        /// da leggere come codeSystem = Analisi
        /// </summary>
        public List<string> CodesSystemExamination
        {
            get { return _codesSystemExamination; }
            set { _codesSystemExamination = value; }
        }
        /// <summary>
        /// Lista Codifiche sistema
        /// da leggere come codeSystem = Analiti
        /// </summary>
        public List<string> CodesSystemAnalytes
        {
            get { return _codesSystemAnalytes; }
            set { _codesSystemAnalytes = value; }
        }
        #endregion
        #region [private] {metodi}
        /// <summary>
        /// Builds the reader once and caches it, preferring the file path over the XDocument; if
        /// neither was supplied it returns null.
        /// </summary>
        private CDALaboratoryReportReader GetCDALaboratoryReportReader()
        {
            if (_CDALaboratoryReportReader == null)
            {
                if (!String.IsNullOrEmpty(_file))
                {
                    _CDALaboratoryReportReader = new CDALaboratoryReportReader(_file);
                }
                else if (_CDA != null)
                {
                    _CDALaboratoryReportReader = new CDALaboratoryReportReader(_CDA);
                }
            }
            return _CDALaboratoryReportReader;
        }
        #endregion
        #region [public] {dati di testata}
        /// <summary>
        /// Any exception raised while creating the header reader is caught: a CDAException yields
        /// its code and message, and any other exception yields only its message. OrderIdRoot is
        /// read on every call.
        /// </summary>
        public void ReadHeader(out CDAItems data, out string codeFailed, out string msgFailed)
        {
            data = new CDAItems();
            codeFailed = msgFailed = null;
            CDALaboratoryReportReader.CDADocumentHeaderReader r = null;
            try
            {
                r = GetCDALaboratoryReportReader().GetCDADocumentHeaderReader(this.OrderIdRoot);
            }
            catch (CDAException cdaEx)
            {
                codeFailed = cdaEx.Code;
                msgFailed = cdaEx.Message;
                return;
            }
            catch (Exception ex)
            {
                codeFailed = null;
                msgFailed = ex.Message;
                return;
            }
            // If the header cannot be read, a fixed message is returned with a null code, and data
            // stays an empty CDAItems.
            if (r.Read())
            {
                r.TryGetDocumentHeader(out data, out codeFailed, out msgFailed);
            }
            else
            {
                codeFailed = null;
                msgFailed = "CDA header non leggibile";
            }
        }
        #endregion
        #region [public] {lettura degli esami}
        /// <summary>
        /// CodesSystemExamination is read only here, when the reader is first created, so later
        /// changes to it do not affect examinations already being read.
        /// </summary>
        private CDALaboratoryReportReader.CDAExaminationsReader GetCDAExaminationReader()
        {
            if (_CDAExaminationsReader == null)
            {
                _CDAExaminationsReader = GetCDALaboratoryReportReader().GetCDAExaminationReader(CodesSystemExamination);
            }
            return _CDAExaminationsReader;
        }
        /// <summary>
        /// Returns false only when no examinations remain. It also returns true when reading
        /// failed, so callers must check msgFailed to tell success from failure.
        /// </summary>
        public bool ReadExamination(out CDAItems examination, out List<CDAItems> analytes, out string codeFailed, out string msgFailed)
        {
            examination = new CDAItems();
            analytes = new List<CDAItems>();
            codeFailed = msgFailed = null;
            if (!GetCDAExaminationReader().Read())
                return false;
            if (GetCDAExaminationReader().IsExaminationComposed())
            { // Lettura dati della testata dell'esame
                // If the composed examination's own data fails to read, its analytes are not read
                // at all.
                if (GetCDAExaminationReader().TryGetExamination(out examination, out codeFailed, out msgFailed))
                {
                    // The analyte reader is created anew for each composed examination and uses
                    // CodesSystemAnalytes as it stands at that moment.
                    CDALaboratoryReportReader.CDAExaminationsReader.CDAComposedExaminationReader r = GetCDAExaminationReader().GetCDAComposedExaminationReader(this.CodesSystemAnalytes);
                    // Lettura degli analiti di un esame composto
                    while (r.Read())
                    {
                        CDAItems analyte;
                        if (r.TryGetExamination(out analyte, out codeFailed, out msgFailed))
                        {
                            analytes.Add(analyte);
                        }
                        else
                        {
                            // An analyte failure discards the whole examination: both outputs are
                            // emptied, and the analyte's failure code and message are kept.
                            examination.Clear();
                            analytes.Clear();
                            break;
                        }
                    }
                }
            }
            else
            { // Esame
                // A simple examination has no analytes, so the analytes list stays empty.
                GetCDAExaminationReader().TryGetExamination(out examination, out codeFailed, out msgFailed);
            }
            return true;
        }
        #endregion
    }
}
