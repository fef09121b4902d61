using System;
using System.Collections.Generic;

namespace valvivex.CDA.Reader
{
    public class PublicCatalogs
    {

        /// <summary>
        /// Elenco Oid usati nel sistema
        /// </summary>
        public static class OID
        {

            /// <summary>
            /// Sistemi di codifica
            /// </summary>
            public readonly static String codeSystemSISS = "2.16.840.1.113883.2.9.2.30.6.11";
            public readonly static String codeSystemLOINC = "2.16.840.1.113883.6.1";
            /// <summary>
            /// Wildcard used by MatchCodeSystem. When used alone it accepts any code system, and
            /// inside a string it stands for any sequence of characters.
            /// </summary>
            public readonly static String codeSystemUniversal = "*";

            /// <summary>
            /// Aree applicative	
            /// </summary>
            public readonly static String NumeroRicettaElettronico = "2.16.840.1.113883.2.9.4.3.8";
            public readonly static String NumeroRicettaSSN = "2.16.840.1.113883.2.9.4.3.4";
            public readonly static String IdentificativoPrescrizioneSOLERER = "2.16.840.1.113883.2.9.2.80.3.1.4.8";
        }

        /// <summary>
        /// Elenco campi usati nelle varie classi
        /// </summary>
        public static class DocumentHeaderFields
        {
            public readonly static String Patient_CF = "Patient_CF";
            public readonly static String Patient_TEAM = "Patient_TEAM";
            public readonly static String Patient_STP = "Patient_STP";

            public readonly static String Document_EffectiveTime = "Document_EffectiveTime";
            public readonly static String Document_Id = "Document_Id";
            public readonly static String Prescription_Id = "Prescription_Id";
            
        }

        /// <summary>
        /// Elenco campi usati nelle varie classi
        /// </summary>
        public static class ExaminationFields
        {
            /// <summary>
            /// Codice (sorgente) dell’esame refertato.
            /// </summary>
            public readonly static String Code = "code";
            /// <summary>
            /// Identificativo univoco del codice.
            /// </summary>
            public readonly static String CodeSystem = "codeSystem";
            /// <summary>
            /// Nome leggibile del sistema di codifica rappresentato come OID in CDARootOID.
            /// </summary>
            public readonly static String CodeSystemName = "codeSystemName";
            /// <summary>
            /// Nome leggibile dell’esame refertato.
            /// </summary>
            public readonly static String Description = "description";
            /// <summary>
            /// Risultato associato al referto nella forma codice - decodifica.
            /// </summary>
            public readonly static String Result = "result";
            /// <summary>
            /// Flag di indicazione del risultato come nelle linee guida HL7 CDA R2 .
            /// </summary>
            public readonly static String AbnormalFlag = "abnormalFlag";
            

            /// <summary>
            /// UOM normalizzata (UCUM) del risultato.
            /// </summary>
            public readonly static String UnitOfMeasure = "unitOfMeasure";
            /// <summary>
            /// Limite inferiore dell’intervallo di riferimento. È opzionale solo se HighObservationRange è presente.
            /// </summary>
            public readonly static String LowValueObservationRange="lowValueObservationRange";
            /// <summary>
            /// Limite superiore dell’intervallo di riferimento. E’ opzionale solo se LowObservationRange è presente.
            /// </summary>
            public readonly static String HighValueObservationRange = "highValueObservationRange";
            /// <summary>
            /// Valore dell’intervallo di riferimento. E’ obbligatorio se nè LowObservationRange nè HighObservationRange è presente.
            /// </summary>
            public readonly static String ValueObservationRange = "valueObservationRange";
        }

        /// <summary>
        /// Code systems that are accepted by default. Each item is a pattern for MatchCodeSystem.
        /// </summary>
        public static class DefaultCodeSystems
        {
            //Identificativi dei sistemi di esami per pardon del codeSystem *
            public readonly static List<String> Esame = new List<String>() { OID.codeSystemSISS, OID.codeSystemLOINC, OID.codeSystemUniversal };
            public readonly static List<String> Analita = new List<String>() { OID.codeSystemUniversal };
        }

    }
}
