namespace valvivex.CDA.Reader
{
    using System;
    using System.Collections.Generic;
    using System.Xml.Linq;

    public class Validation
    {
        public static void ValidateCDA(XDocument cda)
        {
            // Uses the default code-system lists for exams and analytes.
            ValidateCDA(cda, PublicCatalogs.DefaultCodeSystems.Esame, PublicCatalogs.DefaultCodeSystems.Analita);
        }
        /// <summary>
        /// Effettua la validazione del documento specificato
        /// </summary>
        /// <param name="cda">Documento da esaminare</param>
        /// <param name="codesSystemEsame">Lista di CodesSystem esami</param>
        /// <param name="codesSystemAnalita">Lista di CodesSystem analiti</param>
        public static void ValidateCDA(XDocument cda, List<string> codesSystemEsame, List<string> codesSystemAnalita)
        {
            string msgFailed;
            CDALaboratoryReportReader cdaReader;
            // The body is validated only after the header passes, and it reuses the same reader
            // instead of parsing the document again. A single failure from either step becomes one
            // CDAException with code ERRC0002.
            bool result = ValidateHeaderCDA(cda, out cdaReader, out msgFailed);

            if (result)
                result = ValidateBodyCDA(cda, cdaReader, codesSystemEsame, codesSystemAnalita, out msgFailed);

            if (!result)
                throw new CDAException(PrivateCatalogs.ErrorMessage.ERRC0002 + " " + msgFailed);
        }

        /// <summary>
        /// Validazione della testata del documento
        /// </summary>
        /// <param name="cda">Documento CDA</param>
        /// <param name="cdaReader">Oggetto cdaReader istanza della validazione, per essere ritornato alle eletture successive ed evitare di ricreare l'oggetto</param>
        /// <param name="msgFailed">Messaggio di errore che può contenere il messaggio</param>
        private static bool ValidateHeaderCDA(XDocument cda, out CDALaboratoryReportReader cdaReader, out string msgFailed)
        {
            msgFailed = null;
            cdaReader = null;

            try
            {
                //istanza reader per la validazione della testata
                cdaReader = new CDALaboratoryReportReader(cda);
            }
            catch (CDAException ex)
            {
                msgFailed = ex.FullMessage;
            }

            // A failed reader construction is detected only through a non-empty message, so a
            // CDAException with an empty FullMessage would reach the next line with a null
            // cdaReader.
            if (!string.IsNullOrEmpty(msgFailed))
                return false;

            //Definisco il reader dell'intestazione del documento
            CDALaboratoryReportReader.CDADocumentHeaderReader documentReader = cdaReader.GetCDADocumentHeaderReader(PublicCatalogs.OID.NumeroRicettaElettronico);

            //Leggo l'intestazione
            if (documentReader.Read())
            {
                CDAItems cdaItemsHeader;
                string errorCode;
                // On failure the reader fills msgFailed, and the else branch prefixes it with the
                // error code in brackets.
                if (documentReader.TryGetDocumentHeader(out cdaItemsHeader, out errorCode, out msgFailed))
                {
                    CDAItem itemEffectiveTime = cdaItemsHeader.GetByKey(PublicCatalogs.DocumentHeaderFields.Document_EffectiveTime);
                    if (string.IsNullOrEmpty(itemEffectiveTime.Value))
                        msgFailed = "Il documento non contiene la data di emissione";

                    DateTime dtEffectiveTime;
                    // Runs even when the date is empty, so an empty date ends with this message
                    // rather than the missing-date one; if Value is null, the outcome depends on
                    // TryToLocalDateTime, which is not shown here.
                    if (!itemEffectiveTime.Value.TryToLocalDateTime(out dtEffectiveTime))
                        msgFailed = "Il documento contiene un valore non valido per la data di emissione del documento: " + itemEffectiveTime.Value;

                    // The header checks do not stop at the first failure: each one overwrites
                    // msgFailed, so when several fail, only the last message (the tax code, then
                    // the identifier, then the date) is reported.
                    if (string.IsNullOrEmpty(cdaItemsHeader.GetByKey(PublicCatalogs.DocumentHeaderFields.Document_Id).Value))
                        msgFailed = "Il documento non contiene l'identificativo del documento";

                    if (string.IsNullOrEmpty(cdaItemsHeader.GetByKey(PublicCatalogs.DocumentHeaderFields.Patient_CF).Value))
                        msgFailed = "Il documento non contiene il codice fiscale del paziente";
                }
                else
                    msgFailed = "[" + errorCode + "] " + msgFailed;
            }
            else
                msgFailed = "Intestazione del documento non leggibile";

            if (!string.IsNullOrEmpty(msgFailed))
                return false;

            return true;
        }

        /// <summary>
        /// Validazione del corpo del documento
        /// </summary>
        /// <param name="cda">Documento CDA</param>
        /// <param name="cdaReader">Oggetto cdaReader istanza della validazione</param>
        /// <param name="codesSystemEsame">Lista di CodesSystem esami</param>
        /// <param name="codesSystemAnalita">Lista di CodesSystem analiti</param>
        /// <param name="msgFailed">Messaggio di errore che può contenere il messaggio</param>
        private static bool ValidateBodyCDA(XDocument cda, CDALaboratoryReportReader cdaReader, List<string> codesSystemEsame, List<string> codesSystemAnalita, out string msgFailed)
        {
            msgFailed = null;

            CDALaboratoryReportReader.CDAExaminationsReader examinationsReader = cdaReader.GetCDAExaminationReader(codesSystemEsame);

            //Verifico CDA Body
            while (examinationsReader.Read())
            {
                CDAItems examination;
                string errorCode;
                // Returns at the first exam that cannot be read, so later exams are not checked.
                if (!examinationsReader.TryGetExamination(out examination, out errorCode, out msgFailed))
                {
                    msgFailed = "[" + errorCode + "] " + msgFailed;
                    return false;
                }

                CDAItem codeItem = examination.GetByKey(PublicCatalogs.ExaminationFields.Code);
                // A null item means the exam has no code element, while an empty value means the
                // code is present but blank; each gets its own message.
                if (codeItem == null)
                    msgFailed = "Il documento contiene un esame privo di codice (struttura CDA non conforme)";
                else if (string.IsNullOrEmpty(codeItem.Value))
                    msgFailed = "Il documento contiene un esame con codice non valorizzato";

                // msgFailed is set only by the checks above, so if it is non-empty here, the
                // current exam failed.
                if (!string.IsNullOrEmpty(msgFailed))
                    return false;

                //Se l'esame è un Esame disaggregabile  verifico gli analiti
                if (examinationsReader.IsExaminationComposed())
                {
                    CDALaboratoryReportReader.CDAExaminationsReader.CDAComposedExaminationReader composedReader = examinationsReader.GetCDAComposedExaminationReader(codesSystemAnalita);
                    while (composedReader.Read())
                    {
                        CDAItems composedExamination;
                        // Analytes are checked only for being readable. Their codes are not tested
                        // here, unlike the code check on the parent exam.
                        if (!composedReader.TryGetExamination(out composedExamination, out errorCode, out msgFailed))
                        {
                            msgFailed = "[" + errorCode + "] " + msgFailed;
                            return false;
                        }
                    }
                }
            }

            // Also reached when the document has no exams at all.
            return true;
        }
    }
}
