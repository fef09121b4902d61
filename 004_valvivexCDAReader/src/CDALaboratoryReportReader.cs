using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;

namespace valvivex.CDA.Reader
{
	/// <summary>
	/// Reader for laboratory report CDA documents. The base constructor's checks run Check, so a
	/// document whose realm code, document code or document code system differ from the expected
	/// values is rejected there.
	/// </summary>
	public class CDALaboratoryReportReader : CDAReader
	{
		public CDALaboratoryReportReader(string file) : base(file) { }
		public CDALaboratoryReportReader(XDocument CDA) : base(CDA) { }

		/// <summary>
		/// Validates that the document is a laboratory report, in this order: realm code, document
		/// code, document code system. The first mismatch throws, and later checks are not reached.
		/// A missing attribute and a wrong value both throw, with the found value passed on (null
		/// when the attribute is absent).
		/// </summary>
		protected override void Check()
		{
			CDAItems clinicalDocument_realmCode_All = GetElement(Document, PrivateCatalogs.CDAElements.ClinicalDocument_realmCode, true);
			CDAItem clinicalDocument_realmCode = clinicalDocument_realmCode_All.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_realmCode_code);
			if (clinicalDocument_realmCode == null || !clinicalDocument_realmCode.Value.Equals(PrivateCatalogs.CDALaboratoryReportValues.ClinicalDocument_realmCode))
			{
				// The found realm code goes into the error so the caller can see what the document
				// declared instead.
				ExceptionHelper.ThrowApplicationException(PrivateCatalogs.ErrorMessage.ERRC0004, clinicalDocument_realmCode == null ? null : clinicalDocument_realmCode.Value);
			}

			CDAItems clinicalDocument_code_All = GetElement(Document, PrivateCatalogs.CDAElements.ClinicalDocument_code, true);
			CDAItem clinicalDocument_code = clinicalDocument_code_All.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_code_code);
			if (clinicalDocument_code == null || !clinicalDocument_code.Value.Equals(PrivateCatalogs.CDALaboratoryReportValues.ClinicalDocument_code_code))
			{
				ExceptionHelper.ThrowApplicationException(PrivateCatalogs.ErrorMessage.ERRC0006, clinicalDocument_code == null ? null : clinicalDocument_code.Value);
			}
			// This reuses the items read for ClinicalDocument/code, so the code and its code
			// system must sit on the same element.
			CDAItem clinicalDocument_code_codeSystem = clinicalDocument_code_All.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_code_codeSystem);
			if (clinicalDocument_code_codeSystem == null || !clinicalDocument_code_codeSystem.Value.Equals(PrivateCatalogs.CDALaboratoryReportValues.ClinicalDocument_code_codeSystem))
			{
				ExceptionHelper.ThrowApplicationException(PrivateCatalogs.ErrorMessage.ERRC0007, clinicalDocument_code_codeSystem == null ? null : clinicalDocument_code_codeSystem.Value);
			}
		}

		/// <summary>
		/// Left empty: this reader only validates and hands out the header and examination readers,
		/// each of which sets its own navigable elements.
		/// </summary>
		protected override void SetNavigableElements()
		{
		}

		///<summary>Returns an object with capabilities to navigate over all examinations including examinations with composed details on each examination.
		///<para>NOTE: In case we don't find any examination which match with at least one element in the 'codesSystem' collection an exception is raised.</para>
		///</summary>
		///<param name="codesSystem">OID of the code systems which represent the examinations. Use <seealso cref="GetCDAExaminationReader()"/> to work with the default value</param>
		///<returns>An object with capabilities to navigate over all examinations</returns>
		public CDAExaminationsReader GetCDAExaminationReader(List<string> codesSystem)
		{
			// Both a null list and an empty list fall back to the universal code system, so the
			// examination reader always has at least one code system to match.
			if (codesSystem == null || codesSystem.Count == 0)
			{
				codesSystem = new List<string>() { PublicCatalogs.OID.codeSystemUniversal };
			}
            // The examination reader gets its own copy of the document, so moving through its
            // examinations never touches this reader or other readers built from it.
            return new CDAExaminationsReader(new XDocument(Document), codesSystem);
		}

		///<summary>Returns an object with capabilities to navigate over all examinations including examinations with composed details on each examination.
		///<para>NOTE: In case we don't find any examination which match ('codesSystem' = PublicCatalogs.OID.codeSystemUniversal) an exception is raised.</para>
		///</summary>		
		///<returns>An object with capabilities to navigate over all examinations</returns>
        public CDAExaminationsReader GetCDAExaminationReader() { return GetCDAExaminationReader(null); }

		///<summary>Returns an object with capabilities to retrieve some information from the CDA's document header. 
		///</summary>
		///<param name="orderIdRoot">Root value of the document order (value of <ClinicalDocument/inFulfillmentOf/order/id/@root>) to retrieve</param>
		///<returns>An object with capabilities to retrieve some information from the CDA's document header</returns>
		public CDADocumentHeaderReader GetCDADocumentHeaderReader(string orderIdRoot)
		{
			// The header reader also works on its own copy of the document, and it keeps the order
			// root so it can pick the matching order id.
			return new CDADocumentHeaderReader(new XDocument(Document), orderIdRoot);
		}

		///<summary>This class expose the CDA document header informatiom
		///<para>If you want to avoid something project prerequisite please check carefully the project's documentation</para>
		///</summary>
		public class CDADocumentHeaderReader : CDAReader
		{
			private string _orderIdRoot;

			public CDADocumentHeaderReader(XDocument CDA, string orderIdRoot) : base(CDA) { _orderIdRoot = orderIdRoot; }

			///<summary>Root value of the document order (value of <ClinicalDocument/inFulfillmentOf/order/id/@root>) to retrieve</summary>
			public string OrderIdRoot { get { return _orderIdRoot; } }

			/// <summary>
			/// No checks here: the outer reader has already validated the document.
			/// </summary>
			protected override void Check ()
			{
			}

			/// <summary>
			/// Selects the ClinicalDocument element itself, so the enumerator yields at most one
			/// element. The caller must advance it once before calling TryGetDocumentHeader.
			/// </summary>
			protected override void SetNavigableElements ()
			{
                string xPath = CreateXPath(
                    PrivateCatalogs.CDAElements.ClinicalDocument
                );
                NavigableElements = Document.XPathSelectElements(xPath).GetEnumerator();
			}

			#region TryGetDocumentHeader
			///<summary>Try to get examination fields: Document.EffectiveTime, Document.Id, Patient.CF, Patient.STP, Patient.TEAM, Prescription.Id.
			///<para>NOTE: 'Prescription.Id' field is the value of the <ClinicalDocument/inFulfillmentOf/order/id/@extension> element which matches with attribute 'orderIdRoot' value of the <ClinicalDocument/inFulfillmentOf/order/id/@root></para>
			///</summary>
			///<param name="data">The document header's information</param>
			///<param name="codeFailed">Error code in case of error</param>
			///<param name="msgFailed">Error message in case of error</param>
			///<returns>True if we could retrieve the information, False in another case (e.g. rule violation when we want to set EffectiveTime value)</returns>
			///<para>NOTE: <paramref name="data"/> is clean at the begining of the function</para>
			public virtual bool TryGetDocumentHeader (out CDAItems data, out string codeFailed, out string msgFailed)
			{
				data = new CDAItems();
				codeFailed = msgFailed = null;
				try
				{
                    // Relies on the enumerator already being positioned on the ClinicalDocument
                    // element. Queries run on a copy of that element, so the XPath expressions
                    // start again at ClinicalDocument.
                    XDocument currentExamDocument = new XDocument(this.NavigableElements.Current);
					

                    string xPath = CreateXPath(
                        PrivateCatalogs.CDAElements.ClinicalDocument,
                        PrivateCatalogs.CDAElements.ClinicalDocument_effectiveTime
                    );
					IEnumerable<XElement> clinicalDocument_effectiveTime_All = currentExamDocument.XPathSelectElements(xPath);
                    // The selected elements are wrapped in a new document so GetElement reads
                    // attributes from effectiveTime alone. When there are several, the wrapper's
                    // single-root rule decides what can be read.
                    CDAItems clinicalDocument_effectiveTime = GetElement(new XDocument(clinicalDocument_effectiveTime_All), PrivateCatalogs.CDAElements.ClinicalDocument_effectiveTime, true);

					if (clinicalDocument_effectiveTime.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_effectiveTime_ATTRvalue) != null)
					{
						string effectiveTime = clinicalDocument_effectiveTime.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_effectiveTime_ATTRvalue).Value;
						data.Add(new CDAItem(PublicCatalogs.DocumentHeaderFields.Document_EffectiveTime, effectiveTime));
					}
                    
                    xPath = CreateXPath(
                        PrivateCatalogs.CDAElements.ClinicalDocument,
                        PrivateCatalogs.CDAElements.ClinicalDocument_recordTarget,
                        PrivateCatalogs.CDAElements.ClinicalDocument_recordTarget_patientRole,
                        PrivateCatalogs.CDAElements.ClinicalDocument_recordTarget_patientRole_id
                    );
				    IEnumerable<XElement> clinicalDocument_recordTarget_patientRole_id_All = currentExamDocument.XPathSelectElements(xPath);

					#region Patient_CF, Patient_STP or Patient_TEAM
                    // Only the first patientRole/id whose root is one of the CF, STP or TEAM roots
                    // is kept, and the loop stops there. When a patient carries several of these,
                    // document order decides which one is returned, never the order of the checks
                    // below. Ids missing root or extension are skipped.
                    if (clinicalDocument_recordTarget_patientRole_id_All != null)
					{
						foreach (XElement clinicalDocument_recordTarget_patientRole_id in clinicalDocument_recordTarget_patientRole_id_All)
						{
                            CDAItems clinicalDocument_recordTarget_patientRole_id_Item = GetElement(new XDocument(clinicalDocument_recordTarget_patientRole_id), PrivateCatalogs.CDAElements.ClinicalDocument_recordTarget_patientRole_id, true);
                            if (clinicalDocument_recordTarget_patientRole_id_Item.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_recordTarget_patientRole_id_ATTRroot) != null &&
                                clinicalDocument_recordTarget_patientRole_id_Item.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_recordTarget_patientRole_id_ATTRextension) != null
                            )
							{
								if (clinicalDocument_recordTarget_patientRole_id_Item.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_recordTarget_patientRole_id_ATTRroot).Value == PrivateCatalogs.CDALaboratoryReportValues.ClinicalDocument_recordTarget_patientRole_id_root_CF)
								{
									data.Add(new CDAItem(PublicCatalogs.DocumentHeaderFields.Patient_CF, clinicalDocument_recordTarget_patientRole_id_Item.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_recordTarget_patientRole_id_ATTRextension).Value));
									break;
								}
								else if (clinicalDocument_recordTarget_patientRole_id_Item.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_recordTarget_patientRole_id_ATTRroot).Value == PrivateCatalogs.CDALaboratoryReportValues.ClinicalDocument_recordTarget_patientRole_id_root_STP)
								{
									data.Add(new CDAItem(PublicCatalogs.DocumentHeaderFields.Patient_STP, clinicalDocument_recordTarget_patientRole_id_Item.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_recordTarget_patientRole_id_ATTRextension).Value));
									break;
								}
                                else if (clinicalDocument_recordTarget_patientRole_id_Item.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_recordTarget_patientRole_id_ATTRroot).Value == PrivateCatalogs.CDALaboratoryReportValues.ClinicalDocument_recordTarget_patientRole_id_root_TEAM)
								{
									data.Add(new CDAItem(PublicCatalogs.DocumentHeaderFields.Patient_TEAM, clinicalDocument_recordTarget_patientRole_id_Item.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_recordTarget_patientRole_id_ATTRextension).Value));
									break;
								}
							}
						}
					}
					#endregion

                    xPath = CreateXPath(
                        PrivateCatalogs.CDAElements.ClinicalDocument,
                        PrivateCatalogs.CDAElements.ClinicalDocument_id
                    );
				    IEnumerable<XElement> clinicalDocument_id_All = currentExamDocument.XPathSelectElements(xPath);
                    
					#region Document_Id
					// Only the first ClinicalDocument/id is read. Its extension becomes
					// Document_Id, and its root is ignored.
					if (clinicalDocument_id_All != null && clinicalDocument_id_All.Count() > 0)
                    {
                        XElement clinicalDocument_id = clinicalDocument_id_All.First();
                        CDAItems clinicalDocument_id_Item = GetElement(new XDocument(clinicalDocument_id), PrivateCatalogs.CDAElements.ClinicalDocument_id, true);
                        if (clinicalDocument_id_Item.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_id_ATTRextension) != null)
						{
							data.Add(new CDAItem(PublicCatalogs.DocumentHeaderFields.Document_Id, clinicalDocument_id_Item.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_id_ATTRextension).Value));
						}
					}
					#endregion

                    xPath = CreateXPath(
                        PrivateCatalogs.CDAElements.ClinicalDocument,
                        PrivateCatalogs.CDAElements.ClinicalDocument_inFulfillmentOf,
                        PrivateCatalogs.CDAElements.ClinicalDocument_inFulfillmentOf_order,
                        PrivateCatalogs.CDAElements.ClinicalDocument_inFulfillmentOf_order_id
                    );
				    IEnumerable<XElement> clinicalDocument_inFulfillmentOf_order_id_All = currentExamDocument.XPathSelectElements(xPath);

					#region Prescription_Id
					// The first order id whose root equals OrderIdRoot and that has an extension
					// gives Prescription_Id. Later matching orders are ignored.
					if (clinicalDocument_inFulfillmentOf_order_id_All != null)
                    {
                        foreach (XElement order_id in clinicalDocument_inFulfillmentOf_order_id_All)
                        {
                            CDAItems order_id_Item = GetElement(new XDocument(order_id), PrivateCatalogs.CDAElements.ClinicalDocument_inFulfillmentOf_order_id, true);
                            if (order_id_Item.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_inFulfillmentOf_order_id_ATTRroot) != null &&
                                order_id_Item.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_inFulfillmentOf_order_id_ATTRextension) != null &&
                                order_id_Item.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_inFulfillmentOf_order_id_ATTRroot).Value.Equals(OrderIdRoot)
                            )
                            {
                                data.Add(new CDAItem(PublicCatalogs.DocumentHeaderFields.Prescription_Id, order_id_Item.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_inFulfillmentOf_order_id_ATTRextension).Value));
                                break;
                            }
                        }
                    }
					#endregion

					// An empty result is reported as false with no error code or message. This
					// lets the caller tell "nothing found" apart from a failure, which fills
					// codeFailed or msgFailed.
					return data.Count() > 0;
				}
				catch (CDAException exc) { codeFailed = exc.Code; msgFailed = exc.Message; data.Clear(); return false; }
				catch (Exception exc) { msgFailed = exc.ToString(); data.Clear(); return false; }
			}
			#endregion
		}

		///<summary>This class expose the exanimations of the CDA document</summary>
		///<para>NOTE: In case we don't find information on the document which matches with the parameters we set to work an exception is raised.</para>
		public class CDAExaminationsReader : CDAReader
		{
			private List<string> _codesSystem;

			public CDAExaminationsReader(XDocument CDA, List<string> codesSystem) : base(CDA) { _codesSystem = codesSystem; }
			public CDAExaminationsReader(XDocument CDA) : base(CDA) { }

			/// <summary>
			/// Set only by the two-argument constructor. The one-argument constructor leaves it
			/// null, and TryGetExaminationData then has no list to iterate.
			/// </summary>
			protected List<string> CodesSystem { get { return _codesSystem; } }

            /// <summary>
            /// Reader for the detail lines of one composite examination. Its document is a copy of
            /// one section component, and each navigable element is one organizer component with
            /// its own code, result, unit, flag and range.
            /// </summary>
            public class CDAComposedExaminationReader : CDAExaminationsReader
            {
                /// <summary>
                /// The default code system list holds only the universal code system, matching the
                /// outer readers' defaults.
                /// </summary>
                public CDAComposedExaminationReader(XDocument composedExamination) : this(composedExamination, new List<string>() { PublicCatalogs.OID.codeSystemUniversal }) { }
				///<param name="codesSystem">OID of the code systems which represent the examination. Use <seealso cref="CDAComposedExaminationReader(XDocument)"/> to work with the default value PublicCatalogs.OID.codeSystemUniversal</param>
                public CDAComposedExaminationReader(XDocument composedExamination, List<string> codesSystem) : base(composedExamination, codesSystem) {}

                protected override void Check ()
                {
                }

                protected override void SetNavigableElements ()
                {
                    // The path starts at the section component, because that is the root of the
                    // document this reader was built from.
                    string xPath = CreateXPath(
                        PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component,
                        PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section,
                        PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry,
                        PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act,
                        PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship,
                        PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer,
                        PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component
                    );
                    NavigableElements = Document.XPathSelectElements(xPath).GetEnumerator();
                }

                #region TryGetExamination
                /// <summary>
                /// Reads one organizer component. The code is mandatory and throws ERRC0010 with
                /// the code systems tried when no code matches. Result, unit, abnormal flag and
                /// range are optional and are added only when present. Any exception clears data
                /// and returns false.
                /// </summary>
                public override bool TryGetExamination (out CDAItems data, out string codeFailed, out string msgFailed)
                {
                    data = new CDAItems();
                    codeFailed = msgFailed = null;
                    try
                    {
                        XDocument currentExamDocument = new XDocument(this.NavigableElements.Current);
                        
                        // The organizer component's observation is the base for code, result, unit
                        // and range. The abnormal flag alone is read from the whole component
                        // further down.
                        XDocument organizer_component_observation_Root = GetSubDocument(currentExamDocument,
                            PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation, true);
                       #region Code
                        XDocument entryRelationship_observation_code_Root = GetSubDocument(organizer_component_observation_Root,
                            PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_code, true);
                        string code = null, description = null, codeSystem = null, codeSystemName = null;
                        // Code systems are tried in the order of CodesSystem. The first one that
                        // has a code on observation/code or one of its translations wins.
                        if (TryGetExaminationData(entryRelationship_observation_code_Root, CodesSystem, out code, out description, out codeSystem, out codeSystemName))
                        {
                            if (code != null)
                            {
                                data.Add(new CDAItem(PublicCatalogs.ExaminationFields.Code, code));
                            }
                            if (description != null)
                            {
                                data.Add(new CDAItem(PublicCatalogs.ExaminationFields.Description, description));
                            }                 
                            if (codeSystem != null)
                            {
                                data.Add(new CDAItem(PublicCatalogs.ExaminationFields.CodeSystem, codeSystem));
						    }
                            if (codeSystemName != null)
                            {
                                data.Add(new CDAItem(PublicCatalogs.ExaminationFields.CodeSystemName, codeSystemName));
						    }
                        }
                        else
                        {
                            ExceptionHelper.ThrowApplicationException(PrivateCatalogs.ErrorMessage.ERRC0010, "'" + string.Join(", ", CodesSystem) + "'");
                        }
                        #endregion Code

                        #region Value
                        string result;
                        // A result of false or null just leaves the field out. A detail line
                        // without a value is still returned as an examination.
                        if (TryGetExaminationResult(organizer_component_observation_Root, out result))
                        {
                            if (result != null)
                            {
                                data.Add(new CDAItem(PublicCatalogs.ExaminationFields.Result, result));
                            }                 
                        }

                        string measureUnit;
                        if (TryGetExaminationMeasureUnit(organizer_component_observation_Root, out measureUnit))
                        {
                            if (measureUnit != null)
                            {
                                data.Add(new CDAItem(PublicCatalogs.ExaminationFields.UnitOfMeasure, measureUnit));
                            }                 
                        }
                        #endregion Value

                        #region ObservationRange
                        string abnormalFlag;
                        // The flag is read from a copy of the whole organizer component instead of
                        // the observation document, because of where the interpretationCode path
                        // starts.
                        if (TryGetExaminationAbnormalFlag(new XDocument(currentExamDocument), out abnormalFlag))
                        {
                            if (abnormalFlag != null)
                            {
                                data.Add(new CDAItem(PublicCatalogs.ExaminationFields.AbnormalFlag, abnormalFlag));
                            }                 
                        }
                        // Only the first referenceRange/observationRange is used, and likewise
                        // only its first value below. Any further ranges are ignored.
                        XElement observationRange = organizer_component_observation_Root.XPathSelectElements(CreateXPath(
                            PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation, 
                            PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_referenceRange,
                            PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_referenceRange_observationRange
                            )).FirstOrDefault();
                        XElement value = new XDocument(observationRange)
                            .XPathSelectElements(
                                CreateXPath(
                                    PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_referenceRange_observationRange, 
                                    PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_referenceRange_observationRange_value
                                )
                            ).FirstOrDefault();
                        string lowValueObservationRange, highValueObservationRange;
                        // A RANGE typed value gives low and/or high, and only when neither is
                        // found is the value read as a single VALUE range. A composite line
                        // therefore never returns both kinds.
                        if (TryGetLowHighObservationRange(new XDocument(value), out lowValueObservationRange, out highValueObservationRange))
						{
							if (lowValueObservationRange != null)
                            {
                                data.Add(new CDAItem(PublicCatalogs.ExaminationFields.LowValueObservationRange, lowValueObservationRange));
							}
							if (highValueObservationRange != null)
                            {
								data.Add(new CDAItem(PublicCatalogs.ExaminationFields.HighValueObservationRange, highValueObservationRange));
                            }
                        }
                        else
						{
                            string valueObservationRange;
                            if (TryGetValueObservationRange(new XDocument(value), out valueObservationRange))
							{
								if (valueObservationRange != null)
                                {
                                    data.Add(new CDAItem(PublicCatalogs.ExaminationFields.ValueObservationRange, valueObservationRange));
                                }
                            }
                        }
                        #endregion ObservationRange
						
                        // True means the code was found. The optional fields may all be missing.
                        return true;
                    }
                    catch (CDAException exc) { codeFailed = exc.Code; msgFailed = exc.Message; data.Clear(); return false; }
                    catch (Exception exc) { msgFailed = exc.ToString(); data.Clear(); return false; }
                }
                #endregion
            }

            ///<summary>Returns an object with capabilities to navigate over all examinations including examinations with composed details on each examination.
            ///<para>NOTE: In case we don't find any examination which match ('codesSystem' = PublicCatalogs.OID.codeSystemUniversal) an exception is raised.</para>
            ///</summary>		
            ///<returns>An object with capabilities to navigate over all examinations</returns>
            public CDAComposedExaminationReader GetCDAComposedExaminationReader() { return GetCDAComposedExaminationReader(null); }

            ///<summary>Returns an object with capabilities to navigate over all examinations including examinations with composed details on each examination.
            ///<para>NOTE: In case we don't find any examination which match with at least one element in the 'codesSystem' collection an exception is raised.</para>
            ///</summary>
            ///<param name="codesSystem">OID of the code systems which represent the examinations. Use <seealso cref="GetCDAComposedExaminationReader()"/> to work with the default value</param>
            ///<returns>An object with capabilities to navigate over all examinations</returns>
            public CDAComposedExaminationReader GetCDAComposedExaminationReader(List<string> codesSystem)
            {
                // Null or empty lists fall back to the universal code system, as in
                // GetCDAExaminationReader.
                if (codesSystem == null || codesSystem.Count == 0)
                {
                    codesSystem = new List<string>() { PublicCatalogs.OID.codeSystemUniversal };
                }
                return new CDAComposedExaminationReader(new XDocument(NavigableElements.Current), codesSystem);
            }

            /// <summary>
            /// No checks here: the document was validated by the outer reader before this one was
            /// created.
            /// </summary>
            protected override void Check()
            {
            }
			
            /// <summary>
            /// One navigable element per section component under structuredBody. Each holds one
            /// examination, simple or composite.
            /// </summary>
            protected override void SetNavigableElements()
            {
                string xPath = CreateXPath(
                    PrivateCatalogs.CDAElements.ClinicalDocument,
                    PrivateCatalogs.CDAElements.ClinicalDocument_component,
                    PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody,
                    PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component,
                    PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section,
                    PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component
                );
                NavigableElements = Document.XPathSelectElements(xPath).GetEnumerator();
            }

			/// <summary>
			/// Determines whether the current element of 'NavigableElements' has details on each examination.
			/// </summary>
			/// <returns>
			///   true if has details on each examination; otherwise, false.
			/// </returns>
			public bool IsExaminationComposed()
			{
                XDocument entryComponent_Root = new XDocument(NavigableElements.Current);
				XDocument entry_Root = GetSubDocument(entryComponent_Root, PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry, true);
				XDocument entry_act_Root = GetSubDocument(entry_Root, PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act, true);
				XDocument entryRelationship_Root = GetSubDocument(entry_act_Root, PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship, true);
				CDAItems entryRelationship_organizer = GetElement(entryRelationship_Root,
                    PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer,
					false);

				// An entryRelationship without an organizer is a simple examination.
				if (entryRelationship_organizer.IsEmpty()) { return false; }
                
                string xPath = CreateXPath(
                    PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship,
                    PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer,
                    PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component
                );
				IEnumerable<XElement> entryRelationship_organizer_component_All = entryRelationship_Root.XPathSelectElements(xPath);
				// One or more organizer components make the examination composite.
				return entryRelationship_organizer_component_All.Count() > 0;
			}

			#region TryGetExamination
			///<summary>Try to get examination fields: Code, Description, Result, UnitOfMeasure (examination's measure unit), LowValueObservationRange, HighValueObservationRange.
			///</summary>
			///<param name="data">The examination's information</param>
            ///<param name="codeFailed">Error code in case of error</param>
            ///<param name="msgFailed">Error message in case of error</param>
			///<returns>True if we could retrieve the information, False in another case (e.g. no more examinations)</returns>
            ///<para>NOTE: <paramref name="data"/> is clean at the begining of the function</para>
			public virtual bool TryGetExamination (out CDAItems data, out string codeFailed, out string msgFailed)
			{
				data = new CDAItems();
				codeFailed = msgFailed = null;
				try
				{

                    XDocument examDocument = new XDocument(this.NavigableElements.Current);
                    // Section, entry and act are mandatory, so a component missing any of them
                    // fails with an error instead of returning partial data.
                    XDocument section_Root = GetSubDocument(examDocument, PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section, true);
                    XDocument entry_Root = GetSubDocument(section_Root, PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry, true);
                    XDocument entry_act_Root = GetSubDocument(entry_Root, PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act, true);

					#region Code
                    string code = null, description = null, codeSystem = null, codeSystemName = null;
                    // The code is looked up on entry/act/code and its translations, trying
                    // CodesSystem in list order.
                    if (TryGetExaminationData(entry_act_Root, CodesSystem, out code, out description, out codeSystem, out codeSystemName))
					{
						if (code != null)
                        {
                            data.Add(new CDAItem(PublicCatalogs.ExaminationFields.Code, code));
                        }								
                        if (description != null)
						{
							data.Add(new CDAItem(PublicCatalogs.ExaminationFields.Description, description));
                        }
                        if (codeSystem != null)
						{
							data.Add(new CDAItem(PublicCatalogs.ExaminationFields.CodeSystem, codeSystem));
						}
						if (codeSystemName != null)
						{
							data.Add(new CDAItem(PublicCatalogs.ExaminationFields.CodeSystemName, codeSystemName));
						}
                    }
                    else
					{
						ExceptionHelper.ThrowApplicationException(PrivateCatalogs.ErrorMessage.ERRC0009, "'" + string.Join(", ", CodesSystem) + "'");
                    }
					#endregion Code

					// This stops here so that organizer data is not read as if it were a single
					// observation value.
					if (IsExaminationComposed()) {return true;}					
					
					#region Value
                    // For a simple examination, entryRelationship and its observation value are
                    // mandatory. Without them the examination fails as a whole, even though the
                    // code was already found.
                    XDocument entryRelationship_Root = GetSubDocument(entry_act_Root, PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship, true);
                    XDocument entryRelationship_observation_value_Root = GetSubDocument(entryRelationship_Root, PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_observation_value, true);
					string result;
                    if (TryGetExaminationResult(entryRelationship_observation_value_Root, out result))
					{
						if (result != null)
						{
							data.Add(new CDAItem(PublicCatalogs.ExaminationFields.Result, result));
						}
					}

					string measureUnit;
                    if (TryGetExaminationMeasureUnit(entryRelationship_observation_value_Root, out measureUnit))
					{
						if (measureUnit != null)
                        {
							data.Add(new CDAItem(PublicCatalogs.ExaminationFields.UnitOfMeasure, measureUnit));
                        }
                    }
					#endregion Value

					#region ObservationRange
                    XDocument entryRelationship_observation_referenceRange_Root = GetSubDocument(entryRelationship_Root, PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_observation, true);
                    // The reference range is optional, and a null here skips range values and the
                    // abnormal flag.
                    XDocument referenceRange_Root = GetSubDocument(entryRelationship_observation_referenceRange_Root, PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_observation_referenceRange, false);
                    // Inside a reference range, observationRange and value are mandatory.
                    if (referenceRange_Root != null)
					{
                        XDocument observationRange_Root = GetSubDocument(referenceRange_Root, PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_observation_referenceRange_observationRange, true);
                        XDocument value_Root = GetSubDocument(referenceRange_Root, PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_observation_referenceRange_observationRange_value, true);
                        string lowValueObservationRange, highValueObservationRange;
                        // Low/high and the single value are both attempted. Each helper first
                        // checks the value's type attribute, so only the helper whose type matches
                        // returns data.
                        if (TryGetLowHighObservationRange(value_Root, out lowValueObservationRange, out highValueObservationRange))
                        {
                            if (lowValueObservationRange != null)
                            {
                                data.Add(new CDAItem(PublicCatalogs.ExaminationFields.LowValueObservationRange, lowValueObservationRange));
                            }
                            if (highValueObservationRange != null)
                            {
                                data.Add(new CDAItem(PublicCatalogs.ExaminationFields.HighValueObservationRange, highValueObservationRange));
                            }
						}
                        string valueObservationRange;
                        if (TryGetValueObservationRange(new XDocument(value_Root), out valueObservationRange))
						{
							if (valueObservationRange != null)
                            {
								data.Add(new CDAItem(PublicCatalogs.ExaminationFields.ValueObservationRange, valueObservationRange));
							}
						}

						string abnormalFlag;
                        // The abnormal flag is looked for from the observationRange document, so
                        // no flag is returned when the reference range is absent.
                        if (TryGetExaminationAbnormalFlag(observationRange_Root, out abnormalFlag))
						{
							if (abnormalFlag != null)
                            {
								data.Add(new CDAItem(PublicCatalogs.ExaminationFields.AbnormalFlag, abnormalFlag));
                            }
                        }
                    }
					#endregion ObservationRange
					return true;
				}
				catch (CDAException exc) { codeFailed = exc.Code; msgFailed = exc.Message; data.Clear(); return false; }
				catch (Exception exc) { msgFailed = exc.ToString(); data.Clear(); return false; }
			}
			#endregion

			#region Helpers
            ///<summary>Auxiliary method to retrieve the abnormalFlag from <organizer/component/observation/interpretationCode> XmlNode.
			///</summary>
			///<param name="document">A reference to <organizer/component/observation/interpretationCode> XNode</param>
			///<param name="abnormalFlag">abnormalFlag retrieved from <organizer/component/observation/interpretationCode> XNode</param>
			///<returns>True if we could retrieve the information, False in another case (e.g. rule violation when we want to set abnormalFlag value)</returns>
			///<para>NOTE: <paramref name="abnormalFlag"/> is null at the begining of the function</para>
			protected bool TryGetExaminationAbnormalFlag(XDocument document, out string abnormalFlag)
			{
				abnormalFlag = null;
				if (document != null && document.Root != null)
				{
					XDocument current_Root = document;
                    CDAItems abnormalFlagItem = GetElement(current_Root, PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_interpretationCode, false);
					// The element is requested as optional. A missing interpretationCode leaves
					// the code system lookup to find nothing, so the flag stays null.
					if (abnormalFlagItem != null)
					{
                        CDAItem codeSystemItem = abnormalFlagItem.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_interpretationCode_ATTRcodeSystem);
						if (codeSystemItem != null)
						{
							if (codeSystemItem.Value.Equals(PrivateCatalogs.CDALaboratoryReportValues.ClinicalDocument__observation_interpretationCode_codeSystem)
								|| codeSystemItem.Value.Equals(PrivateCatalogs.CDALaboratoryReportValues.ClinicalDocument__observation_interpretationSusceptibilityCode_codeSystem))
							{
                                // Once the code system matches, the code attribute is read as it
                                // stands and returned as the flag.
                                CDAItem codeItem = abnormalFlagItem.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_interpretationCode_ATTRcode, null);
								abnormalFlag = codeItem.Value;
							}
						}
					}
				}
				return abnormalFlag != null;
			}

			///<summary>Auxiliary method to retrieve the measureUnit from <entryRelationship/observation/value/@unit> or <organizer/component/observation/value/@unit> XmlNode.
			///</summary>
			///<param name="document">A reference to <entryRelationship/observation/value/@unit> or <organizer/component/observation/value/@unit> XNode</param>
			///<param name="measureUnit">measureUnit retrieved from <entryRelationship/observation/value/@unit> or <organizer/component/observation/value/@unit> XNode</param>
			///<returns>True if we could retrieve the information, False in another case (e.g. rule violation when we want to set measureUnit value)</returns>
			///<para>NOTE: <paramref name="measureUnit"/> is null at the begining of the function</para>
			protected bool TryGetExaminationMeasureUnit(XDocument document, out string measureUnit)
			{
				measureUnit = null;
				if (document != null && document.Root != null)
				{
					XDocument current_Root = document;
					CDAItem measureUnitValue = GetElement(current_Root, PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_value, true)
                        .GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_observation_value_ATTRunit);
                    measureUnit = measureUnitValue == null ? null : measureUnitValue.Value;
				}
				return measureUnit != null;
			}

			///<summary>Auxiliary method to retrieve the result from <entryRelationship/observation/value/@value> or <organizer/component/observation/value> XmlNode.
			///</summary>
			///<param name="document">A reference to <entryRelationship/observation/value/@value> or <organizer/component/observation/value> XNode</param>
			///<param name="result">Result retrieved from <entryRelationship/observation/value/@value> or <organizer/component/observation/value> XNode</param>
			///<returns>True if we could retrieve the information, False in another case (e.g. rule violation when we want to set measureUnit value)</returns>
			///<para>NOTE: <paramref name="result"/> is null at the begining of the function</para>
			protected bool TryGetExaminationResult(XDocument document, out string result)
			{
				result = null;
				if (document != null && document.Root != null)
				{
					XDocument current_Root = document;
                    CDAItem resultValue = GetElement(current_Root, PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_observation_value, true)
                        .GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_observation_value_ATTRvalue);
                    if (resultValue == null)
					{
                        XDocument xValue = GetSubDocument(
                            current_Root,
                            PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_observation_value,
                            true
                        );
                        // xValue.Root.Value concatenates all text beneath the value element, so
                        // nested text is joined without separators.
                        result = xValue == null ? null : xValue.Root.Value;
                    }
                    else { result = resultValue.Value; }
                }
				return result != null;
			}

			///<summary>Auxiliary method to retrieve the lowValue and highValue from <entryRelationship/observation/referenceRange/observationRange/value/low/@value> and <entryRelationship/observation/referenceRange/observationRange/value/high/@value> XmlNode.
			///</summary>
			///<param name="document">A reference to <entryRelationship/observation/referenceRange/observationRange/value/low/@value> and <entryRelationship/observation/referenceRange/observationRange/value/high/@value> XNode</param>
			///<param name="highValueObservationRange">highValue retrieved from <entryRelationship/observation/referenceRange/observationRange/value/high/@value> XNode</param>
			///<param name="lowValueObservationRange">lowValue retrieved from <entryRelationship/observation/referenceRange/observationRange/value/low/@value> XNode</param>
			///<returns>True if we could retrieve the information, False in another case (e.g. rule violation when we want to set lowValue and highValue values)</returns>
			///<para>NOTE: <paramref name="highValueObservationRange"/> and <paramref name="lowValueObservationRange"/> are null at the begining of the function</para>
			protected bool TryGetLowHighObservationRange(XDocument document, out string lowValueObservationRange, out string highValueObservationRange)
			{
                lowValueObservationRange = highValueObservationRange = null;
				if (document != null && document.Root != null)
				{
					XDocument current_Root = document;
					CDAItem lowValueItem, highValueItem;
                    if (GetElement(new XDocument(current_Root), PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_observation_referenceRange_observationRange_value, true)
                        .GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_referenceRange_observationRange_value_ATTRtype).Value ==  PrivateCatalogs.CDALaboratoryReportValues.ClinicalDocument__observationRange_value_typeRANGE)
					{
                        // Each bound is optional, so an open-ended range such as only a high value
                        // is kept.
                        XDocument low_Root = GetSubDocument(current_Root, PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_referenceRange_observationRange_value_low, false);
                        if (low_Root != null)
						{
                            lowValueItem = GetElement(low_Root, PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_referenceRange_observationRange_value_low, true)
								.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_referenceRange_observationRange_value_low_ATTRvalue);								
							lowValueObservationRange = lowValueItem.Value;
						}
                        XDocument high_Root = GetSubDocument(current_Root, PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_referenceRange_observationRange_value_high, false);
                        if (high_Root != null)
						{
							highValueItem = GetElement(high_Root, PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_referenceRange_observationRange_value_high, true)
								.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_referenceRange_observationRange_value_high_ATTRvalue);
							highValueObservationRange = highValueItem.Value;
						}
					}
				}
				// Empty strings count as not found, so a range whose low and high attributes are
				// both empty returns false. Both strings are still passed back unchanged.
				return !string.IsNullOrEmpty(lowValueObservationRange) || !string.IsNullOrEmpty(highValueObservationRange);
			}

			///<summary>Auxiliary method to retrieve the valueObservationRange from <entryRelationship/observation/referenceRange/observationRange/value/@value> XmlNode.
			///</summary>
			///<param name="document">A reference to <entryRelationship/observation/referenceRange/observationRange/value/@value> and <entryRelationship/observation/referenceRange/observationRange/value/@value> XNode</param>
			///<param name="valueObservationRange">valueObservationRange retrieved from <entryRelationship/observation/referenceRange/observationRange/value/@value> XNode</param>
			///<returns>True if we could retrieve the information, False in another case (e.g. rule violation when we want to set valueObservationRange value)</returns>
			///<para>NOTE: <paramref name="valueObservationRange"/> is null at the begining of the function</para>
			protected bool TryGetValueObservationRange(XDocument document, out string valueObservationRange)
			{
                valueObservationRange = null;
				if (document != null && document.Root != null)
				{
					XDocument current_Root = document;
                    if (GetElement(new XDocument(current_Root), PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_observation_referenceRange_observationRange_value, true)
						.GetByKey((PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_entryRelationship_organizer_component_observation_referenceRange_observationRange_value_ATTRtype)).Value == PrivateCatalogs.CDALaboratoryReportValues.ClinicalDocument__observationRange_value_typeVALUE)
					{
							// Takes all text under the document root, the same concatenation rule
							// as the text result.
							valueObservationRange = current_Root.Document.Root.Value;
						}
				}
				return valueObservationRange != null;
			}

			///<summary>Auxiliary method to retrieve the code, description, codeSystem and codeSystemName from <entry/act/code/> and <entry/act/code/translation/> XmlNode.
			///<para>NOTE: Associates to each CDAItems reference value its codeSystemName value. The codeSystemName value is obtained by matching the <paramref name="codesSystem"/> value with the codeSystem attribute.</para>
			///</summary>
			///<param name="document">A reference to <entry/act/code/> and <entry/act/code/translation/> XNode</param>
			///<param name="codesSystem">OID of the code systems from which we want to retrieve the examination information</param>
			///<param name="examinationCode">Value of the examination retrieved from <entry/act/code/translation/> or <entry/act/code/> XNode matching with the parameter <paramref name="codesSystem"/></param>
			///<param name="examinationDescription">Value of the description of the examination retrieved from <entry/act/code/> or <entry/act/code/translation/> XNode matching with the parameter <paramref name="codesSystem"/></param>
			///<param name="examinationCodeSystem">Value of ../OID of the code systems from which the examination code and description were retrieved.<para>NOTE: ..\ is <entry/act/code/translation/@displayName> or <entry/act/code/@displayName> whichever matches with the value setted on the parameter <paramref name="codesSystem"/></para></param>
			///<param name="examinationCodeSystemName">Value of the name of the code systems from which the examination code and description were retrieved. <para>NOTE: see above NOTE</para></param>
			///<returns>True if we could retrieve the information, False in another case (e.g. rule violation when we want to set examination code, description or examinationCodeSystem values)</returns>
			///<para>NOTE: <paramref name="examinationCode"/>, <paramref name="examinationDescription"/>, <paramref name="examinationCodeSystem"/> and <paramref name="examinationCodeSystemName"/> are null at the begining of the function</para>
			protected bool TryGetExaminationData(XDocument document, List<string> codesSystem, out string examinationCode, out string examinationDescription, out string examinationCodeSystem, out string examinationCodeSystemName)
			{
                examinationCode = examinationDescription = examinationCodeSystem = examinationCodeSystemName = null;
				CDAItems[] ca = new CDAItems[0]; CDAItems cmatch = null;
                if (document != null && document.Root != null)
				{
					XDocument current_Root = document;
					
                    // act/code is mandatory here, so a missing code element throws instead of
                    // returning false.
                    CDAItems code = GetElement(current_Root, PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_code, true);
					Array.Resize(ref ca, ca.Count() + 1);
					ca[0] = code;
					XDocument code_Root = GetSubDocument(current_Root, PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_code, true);
                    string xPath = CreateXPath(
                        PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_code,
                        PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_code_translation
                    );
					IEnumerable<XElement> translation = code_Root.XPathSelectElements(xPath);
                    // The loop pre-increments, so the first translation lands at index 1 right
                    // after act/code.
                    int i = 0;
					foreach (XElement translationElement in translation)
					{
                        CDAItems translationItem = GetElement(new XDocument(translationElement), PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_code_translation, true);
						Array.Resize(ref ca, ca.Count() + 1);
						ca[++i] = translationItem;
					}

					foreach (string codeSystem in codesSystem)
                    {
                        // Stops at the first code system that produced a match. Later code systems
                        // are not tried.
                        if (cmatch != null) { break; }
						if (!string.IsNullOrEmpty(codeSystem))
                        {
							foreach (CDAItems item in ca)
							{
                                if (item != null && item.Count() != 0)
								{
                                    CDAItem ocodeSystem = item.GetByKey(PublicCatalogs.ExaminationFields.CodeSystem, null);
                                    // Matching goes through MatchCodeSystem, not plain equality,
                                    // so the rule for when an OID counts as a match lives in that
                                    // extension.
                                    if (codeSystem.MatchCodeSystem(ocodeSystem.Value) && !string.IsNullOrEmpty(item.GetByKey(PublicCatalogs.ExaminationFields.Code, null).Value))
                                    {
                                        cmatch = item;
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }
				
                if (cmatch != null)
                {
                    // Code, code system and code system name all come from the matched candidate,
                    // whether that is act/code or a translation.
                    examinationCode = cmatch.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_code).Value;
						
                    examinationDescription = cmatch.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_code_translation_ATTRdisplayName, null).Value;
                    // Description fallback order: the matched candidate's displayName, then
                    // act/code's displayName. Only when there is exactly one translation is that
                    // translation's displayName used, so with two or more translations the
                    // description can stay empty.
                    if (string.IsNullOrEmpty(examinationDescription))
					{
                        examinationDescription = ca[0].GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_code_ATTRdisplayName, null).Value;
                        if (string.IsNullOrEmpty(examinationDescription) && ca.Length == 2)
                        {
                            examinationDescription = ca[1].GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_code_translation_ATTRdisplayName, null)?.Value;
						}
					}
					examinationCodeSystem = cmatch.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_code_ATTRcodeSystem, null).Value;
					examinationCodeSystemName = cmatch.GetByKey(PrivateCatalogs.CDAElements.ClinicalDocument_component_structuredBody_component_section_component_section_entry_act_code_ATTRcodeSystemName, null).Value;
                }
                // True means a code system matched. The description may still be null or empty at
                // that point.
                return cmatch != null;
            }
			#endregion Helpers

		}
	}
}
