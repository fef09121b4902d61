/*
 * Holds the internal string tables the readers build on: error texts, XML local names of CDA
 * elements and attributes, and expected attribute values for a laboratory report. PrivateCatalogs
 * has no access modifier, so it is internal and visible only inside this assembly, unlike
 * PublicCatalogs. Error texts carry a bracketed code that CDAException splits off. Element names
 * are bare local names, matched without namespace either by LocalName comparison, as in
 * GetElement, or through the local-name() steps that CreateXPath emits. Fields are static readonly
 * rather than const, so they are read at run time.
 */
using System;

namespace valvivex.CDA.Reader
{
    /// <summary>
    /// Catalogo che contiene tutte le costanti usate nelle varie classi
    /// </summary>
    class PrivateCatalogs
    {
        /// <summary>
        /// Messaggi di errore
        /// </summary>
        public static class ErrorMessage
        {
            /// <summary>
            /// CDAException turns this text into Code "ERRC0001" and Message "File non trovato".
            /// The Document getter raises it when the path given to the file constructor does not
            /// exist.
            /// </summary>
            public readonly static String ERRC0001 = "[ERRC0001] File non trovato";
            /// <summary>
            /// Raised when loading the file throws anything other than a CDAException, including
            /// malformed XML or a DTD, which the reader settings prohibit.
            /// </summary>
            public readonly static String ERRC0002 = "[ERRC0002] Formato CDA non valido";
            /// <summary>
            /// GetElement and GetSubDocument pass extra arguments to ExceptionHelper, which joins
            /// them with spaces. Message then becomes, for example, "Elemento del CDA non trovato
            /// realmCode", while Code stays ERRC0003.
            /// </summary>
            public readonly static String ERRC0003 = "[ERRC0003] Elemento del CDA non trovato";

            public readonly static String ERRC0004 = "[ERRC0004] Dominio di appartenenza del documento non valido";
            /// <summary>
            /// The document-type check is split by attribute: code and codeSystem of the
            /// ClinicalDocument code element. The expected values for both sit in
            /// CDALaboratoryReportValues.
            /// </summary>
            public readonly static String ERRC0006 = "[ERRC0006] Tipologia di documento non valida (attributo code)";
            public readonly static String ERRC0007 = "[ERRC0007] Tipologia di documento non valida (attributo codeSystem)";

            /// <summary>
            /// The text ends where a list of code systems is expected. Arguments appended through
            /// ExceptionHelper follow after a space and stay in Message, because only the first ']'
            /// ends the code.
            /// </summary>
            public readonly static String ERRC0009 = "[ERRC0009] Esame non riconosciuto. Nessun codeSystem rilevato tra i seguenti";
            /// <summary>
            /// Same shape as ERRC0009. DefaultCodeSystems.Analita holds only the '*' wildcard.
            /// </summary>
            public readonly static String ERRC0010 = "[ERRC0010] Analita non riconosciuto. Nessun codeSystem rilevato tra i seguenti";
        }

        /// <summary>
        /// Each value is a single local name, not a path, so strings such as "code", "component" or
        /// "section" recur under many fields. The field name, not the value, tells the position in
        /// the tree. Attribute names such as root, extension and value sit next to the element
        /// names.
        /// </summary>
        public static class CDAElements
        {
            public readonly static String ClinicalDocument_realmCode = "realmCode";
            /// <summary>
            /// MapXElementToCDAItems turns this attribute into the CDAItem key "code". Keys are
            /// compared with Equals after trimming, so case must match exactly.
            /// </summary>
            public readonly static String ClinicalDocument_realmCode_code = "code";

            public readonly static String ClinicalDocument_typeId = "typeId";

            /// <summary>
            /// templateId may repeat in a CDA, and GetElement returns only the first match in
            /// document order.
            /// </summary>
            public readonly static String ClinicalDocument_templateId = "templateId";
            public readonly static String ClinicalDocument_templateId_root = "root";


            /// <summary>
            /// Shares the local name "code" with the attribute below and with the deeper section
            /// and act code elements. A GetElement search for "code" therefore stops at the first
            /// such element in document order, which need not be this one.
            /// </summary>
            public readonly static String ClinicalDocument_code = "code";
            public readonly static String ClinicalDocument_code_code = "code";
            public readonly static String ClinicalDocument_code_codeSystem = "codeSystem";

            public readonly static String ClinicalDocument = "ClinicalDocument";

            public readonly static String ClinicalDocument_inFulfillmentOf = "inFulfillmentOf";
            public readonly static String ClinicalDocument_inFulfillmentOf_order = "order";
            /// <summary>
            /// The id element holds an OID in root and the identifier in extension. Both become
            /// CDAItem keys, read with GetByKey("root") and GetByKey("extension").
            /// </summary>
            public readonly static String ClinicalDocument_inFulfillmentOf_order_id = "id";
            public readonly static String ClinicalDocument_inFulfillmentOf_order_id_ATTRroot = "root";
            public readonly static String ClinicalDocument_inFulfillmentOf_order_id_ATTRextension = "extension";

            /// <summary>
            /// The document id uses the same root/extension pair as the order id above.
            /// </summary>
            public readonly static String ClinicalDocument_id = "id";
            public readonly static String ClinicalDocument_id_ATTRroot = "root";
            public readonly static String ClinicalDocument_id_ATTRextension = "extension";

            public readonly static String ClinicalDocument_effectiveTime = "effectiveTime";
            /// <summary>
            /// This value attribute uses the timestamp form that Extensions.TryToLocalDateTime
            /// accepts: yyyyMMdd, optionally hhmmss, and then optionally ±hhmm.
            /// </summary>
            public readonly static String ClinicalDocument_effectiveTime_ATTRvalue = "value";

            #region  [ Patient ] 

            public readonly static String ClinicalDocument_recordTarget = "recordTarget";
            public readonly static String ClinicalDocument_recordTarget_patientRole = "patientRole";
            /// <summary>
            /// The root of patientRole/id is one of the patient-kind OIDs in
            /// CDALaboratoryReportValues, and its extension holds the identifier itself.
            /// </summary>
            public readonly static String ClinicalDocument_recordTarget_patientRole_id = "id";

            public readonly static String ClinicalDocument_recordTarget_patientRole_id_ATTRroot = "root";
            public readonly static String ClinicalDocument_recordTarget_patientRole_id_ATTRextension = "extension";

            #endregion

            public readonly static String ClinicalDocument_component = "component";
            public readonly static String ClinicalDocument_component_structuredBody = "structuredBody";
            public readonly static String ClinicalDocument_component_structuredBody_component = "component";
            public readonly static String ClinicalDocument_component_structuredBody_component_section = "section";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component = "component";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section = "section";


            /// <summary>
            /// The code element of the inner section, read through its code and codeSystem
            /// attributes.
            /// </summary>
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_code = "code";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_code_ATTRcode = "code";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_code_ATTRcodeSystem = "codeSystem";


            #region [ Examination ] 

            /// <summary>
            /// Examination branch: entry/act/code carries the examination's code, codeSystem,
            /// codeSystemName and displayName.
            /// </summary>
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry = "entry";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act = "act";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_code = "code";

            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_code_ATTRcodeSystem = "codeSystem";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_code_ATTRcodeSystemName = "codeSystemName";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_code_ATTRcode = "code";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_code_ATTRdisplayName = "displayName";
            
            /// <summary>
            /// translation is a child of the act code with its own codeSystem and displayName,
            /// giving a second coding of the same element.
            /// </summary>
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_code_translation = "translation";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_code_translation_ATTRcodeSystem = "codeSystem";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_code_translation_ATTRdisplayName = "displayName";

            /// <summary>
            /// In the examination branch, entryRelationship/organizer/component/observation holds
            /// the results. The analyte branch further down places observation directly under
            /// entryRelationship, with no organizer.
            /// </summary>
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship = "entryRelationship";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer = "organizer";
            /// <summary>
            /// classCode is an attribute of organizer, not a child element.
            /// </summary>
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_ATTRclassCode = "classCode";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component = "component";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation = "observation";

            /// <summary>
            /// Its codeSystem attribute pairs by name with the two interpretation code-system
            /// values in CDALaboratoryReportValues.
            /// </summary>
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_interpretationCode = "interpretationCode";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_interpretationCode_ATTRcode = "code";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_interpretationCode_ATTRcodeSystem = "codeSystem";

            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_referenceRange = "referenceRange";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_referenceRange_observationRange = "observationRange";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_referenceRange_observationRange_value = "value";
            /// <summary>
            /// The local name of xsi:type is type, so the attribute maps to the key "type". Its
            /// value tells whether low/high children or a single value are present; see the
            /// typeRANGE and typeVALUE entries.
            /// </summary>
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_referenceRange_observationRange_value_ATTRtype = "type";
            /// <summary>
            /// low and high each carry their bound in a value attribute rather than in element
            /// text.
            /// </summary>
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_referenceRange_observationRange_value_low = "low";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_referenceRange_observationRange_value_low_ATTRvalue = "value";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_referenceRange_observationRange_value_high = "high";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_referenceRange_observationRange_value_high_ATTRvalue = "value";
            
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_code = "code";
            /// <summary>
            /// The observation's own value element, distinct from the observationRange value above.
            /// The displayName below is an attribute of the observation's code element.
            /// </summary>
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_value = "value";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_code_ATTRdisplayName = "displayName";
            
            #endregion

            #region [ Analyte ] 

            /// <summary>
            /// Analyte branch: the observation's value element carries the result in its value
            /// attribute and the unit in unit.
            /// </summary>
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_observation = "observation";

            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_observation_value = "value";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_observation_value_ATTRvalue = "value";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_observation_value_ATTRunit = "unit";

            /// <summary>
            /// Same referenceRange layout as the examination branch, repeated under this path so
            /// each branch has its own field names.
            /// </summary>
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_observation_referenceRange = "referenceRange";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_observation_referenceRange_observationRange = "observationRange";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_observation_referenceRange_observationRange_value = "value";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_observation_referenceRange_observationRange_value_ATTRtype = "type";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_observation_referenceRange_observationRange_value_low = "low";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_observation_referenceRange_observationRange_value_low_ATTRvalue = "value";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_observation_referenceRange_observationRange_value_high = "high";
            public readonly static String ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_observation_referenceRange_observationRange_value_high_ATTRvalue = "value";
            
            #endregion
        }

        /// <summary>
        /// Valori di default nel CDA
        /// </summary>
        public static class CDALaboratoryReportValues
        {
            /// <summary>
            /// Expected value of the code attribute of realmCode.
            /// </summary>
            public readonly static String ClinicalDocument_realmCode = "IT";

            //Identificativi per classificare il tipo di paziente
            public readonly static String ClinicalDocument_recordTarget_patientRole_id_root_CF = "2.16.840.1.113883.2.9.4.3.2";
            /// <summary>
            /// These roots tell patient identifier kinds apart when compared with the root of
            /// patientRole/id. They line up by name with DocumentHeaderFields Patient_CF,
            /// Patient_TEAM and Patient_STP.
            /// </summary>
            public readonly static String ClinicalDocument_recordTarget_patientRole_id_root_TEAM = "2.16.840.1.113883.2.9.4.3.3";
            public readonly static String ClinicalDocument_recordTarget_patientRole_id_root_STP = "???????????????????";

            //Identificativi per classificare il tipo di documento
            public readonly static String ClinicalDocument_code_code = "11502-2";
            /// <summary>
            /// Same string as PublicCatalogs.OID.codeSystemLOINC. The two are separate fields, so
            /// editing one leaves the other unchanged.
            /// </summary>
            public readonly static String ClinicalDocument_code_codeSystem = "2.16.840.1.113883.6.1";

            /// <summary>
            /// Expected values of the type attribute on observationRange value: IVL_PQ for a
            /// low/high interval and ST for a single text value.
            /// </summary>
            public readonly static String ClinicalDocument__observationRange_value_typeRANGE = "IVL_PQ";
            public readonly static String ClinicalDocument__observationRange_value_typeVALUE = "ST";

            /// <summary>
            /// Compared with the codeSystem attribute of interpretationCode. The next entry is a
            /// separate system that its name ties to susceptibility codes.
            /// </summary>
            public readonly static String ClinicalDocument__observation_interpretationCode_codeSystem = "2.16.840.1.113883.5.83";
            public readonly static String ClinicalDocument__observation_interpretationSusceptibilityCode_codeSystem = "2.16.840.1.113883.11.10219";
        }
    }
}
