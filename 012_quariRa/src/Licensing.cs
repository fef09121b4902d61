/*
 * Decides whether a user holds a valid, unexpired asset for an integrated product. The product
 * arrives as a GUID, which GetProductCode turns into a two-letter code. Every public entry point
 * first fills the shared ModelAttivazione, then InizializedCliente resolves the user's internal
 * id, stored credentials and collaborator flag before any check runs. Collaborators are checked
 * against any stored asset for the product. Clients are checked against their own asset, which may
 * first be refreshed from the authentication service or created through the activation dialog.
 * CheckLicense reads its input as slot XML and answers in slot XML, while the other entry points
 * return plain values.
 */
using System;
using System.Windows.Forms;
using System.Xml;
using quariRa.DAL;
using quariRa.Common;
using quariRa.View;
using quariRa.Model;
using quariRa.Controller;
using quariRa.UserManager;

namespace quariRa
{
    /// <summary>
    /// One instance keeps its model, asset and cliente between calls. ModelAttivazione.result is
    /// only ever set to true in this class, so a true from one check stays in place for later calls
    /// on the same instance.
    /// </summary>
    public class Licensing : ILicensing
    {
        AttivazioneModel ModelAttivazione = new AttivazioneModel();
        /// <summary>
        /// Holds the last asset read; every check reloads it from DataAccess before judging expiry.
        /// </summary>
        Model.Asset asset;
        /// <summary>
        /// Local client record loaded by InizializedCliente; null means no local record, which
        /// CheckLicenseCliente treats as a case for activation.
        /// </summary>
        Model.Cliente cliente;

        #region IIntegraLicensing Members
        public string CheckLicense(string prms)
        {
            // ReadParameters must run first, because InizializedCliente and both checks read the
            // GUID, codice fiscale and internal id it stores in the model.
            ReadParameters(prms);
            InizializedCliente();

            if (ModelAttivazione.IsCollaboratore)
            {
                CheckLicenseCollaboratore();
            }
            else
            {
                CheckLicenseCliente();
            }

            // The caller's checkvalue and the boolean outcome both go into Crypto.IntegraCrypto,
            // and its output fills the checkresponse slot.
            string CryptoChk = Crypto.IntegraCrypto(ModelAttivazione.checkvalue, ModelAttivazione.result);
            // The demo slots are fixed here to "N" and 0 remaining days.
            return CreateResponse(CryptoChk, "N", 0);
        }
        /// <summary>
        /// Metodo per verificare la valitidità della licenza senza interazione dell'utente
        /// </summary>
        /// <param name="IDutente">Utente dell'assett da controllare</param>
        /// <param name="CF">Codice fiscale dell' utente</param>
        /// <param name="guid">GUID del programma integrato</param>
        /// <returns>Ritorna un valore che sta a indicare se l'asset è valido</returns>
        public bool CheckAssetLicense(int IDutente, string CF, string guid)
        {
            ModelAttivazione.productGuid = guid;
            ModelAttivazione.cliente.CodiceFiscale = CF;
            ModelAttivazione.cliente.InternalId = IDutente;
            // Runs before the empty-value checks below, so the client lookups by the given id
            // happen even when the GUID is empty.
            InizializedCliente();

            // An empty GUID fails without any product lookup. An unknown non-empty GUID instead
            // reaches the lookups with an empty product code.
            if (ModelAttivazione.productGuid == "") { return false; }
            if (ModelAttivazione.cliente.CodiceFiscale == "" || ModelAttivazione.cliente.InternalId == null) { return false; }

            if (ModelAttivazione.IsCollaboratore)
            {
                CheckLicenseCollaboratore();
            }
            else
            {
                CheckLicenseCliente();
            }

            return ModelAttivazione.result;


        }
        /// <summary>
        /// Metodo per verificare la valitidità della licenza senza interazione dell'utente.
        /// Intermedix non deve mai bloccare la normale operatività dell'utente.
        /// </summary>
        /// <param name="IDutente">Utente dell'assett da controllare</param>
        /// <param name="CF">Codice fiscale dell' utente</param>
        /// <returns>Ritorna un valore che sta a indicare se l'asset è valido</returns>
        public bool CheckIntermedixLicense(int IDutente, string CF)
        {
            // This fixed GUID maps to product code IX in GetProductCode.
            ModelAttivazione.productGuid = "BB3512C6-2BD3-4C8D-B60D-5682ED0D52ED";
            ModelAttivazione.cliente.CodiceFiscale = CF;
            ModelAttivazione.cliente.InternalId = IDutente;
            // The check returns false only when an asset is found and is expired. Missing data, a
            // missing asset and any exception all return true.
            try
            {
                InizializedCliente();

                if (ModelAttivazione.productGuid == "") { return true; }
                if (ModelAttivazione.cliente.CodiceFiscale == "" || ModelAttivazione.cliente.InternalId == null) { return true; }

                if (ModelAttivazione.IsCollaboratore)
                {
                    // Collaborators are matched against any stored asset for the product code.
                    // Unlike CheckLicenseCollaboratore, this path shows no message box.
                    asset = DataAccess.GetAsset(GetProductCode(ModelAttivazione.productGuid));
                    if (asset != null)
                    {
                        if (asset.IsExpired())
                        {
                            return false;
                        }
                    }
                }
                else
                {
                    // CheckLicenseCliente may refresh or activate the license first, so the asset
                    // is read again afterwards to judge expiry on current data.
                    CheckLicenseCliente();
                    asset = DataAccess.GetAsset(ModelAttivazione.cliente.InternalId.Value, GetProductCode(ModelAttivazione.productGuid));
                    if (asset != null)
                    {
                        if (asset.IsExpired())
                        {
                            return false;
                        }
                    }
                }

                return true;
            }
            catch (Exception)
            {
                return true;
            }


        }

        public int GetCodMedCCBASIC(int IDutente, string CF)
        {
            int CodMedCCBASIC = 0;
            // The credentials are those left in ModelAttivazione.cliente by InizializedCliente.
            // The result stays 0 when authentication returns null or CodMedBASIC does not parse as
            // an integer; for example, "abc" gives 0.
            AssetCollection AssetByAuthenticate = Helper.GetAssetsByAuthenticate(ModelAttivazione.cliente.UserName, ModelAttivazione.cliente.Password);
            if (AssetByAuthenticate != null)
            {
                int.TryParse(AssetByAuthenticate.Cliente.CodMedBASIC, out CodMedCCBASIC);
            }
            return CodMedCCBASIC;
        }
        /// <summary>
        /// Ricevo chiave cifrata codifico la passo al metodo per il decodifica
        /// </summary>
        /// <param name="IDutente">Utente dell'assett da controllare</param>
        /// <param name="CF">Codice fiscale dell' utente</param>
        /// <param name="guid">GUID del programma integrato</param>
        /// <returns>Ritorna la chiave in versione decodificata</returns>
        public string GetSerialNumber(int IDutente, string CF, string guid)
        {
            // If no asset is stored for this user and product, asset is null and reading
            // SerialNumber on the next line throws.
            asset = DataAccess.GetAsset(IDutente, GetProductCode(guid));


            return Crypto.DecryptStringAES(asset.SerialNumber, "AES_KEY_PLACEHOLDER");
        }
        #endregion

        #region Private Method
        /// <summary>
        /// Must run before any check. It fills InternalId from the codice fiscale when absent,
        /// copies the stored username and password that UpdateLicense authenticates with, and sets
        /// the IsCollaboratore flag that picks the branch.
        /// </summary>
        private void InizializedCliente()
        {
            if (ModelAttivazione.cliente.InternalId == null)
            {
                ModelAttivazione.cliente.InternalId = DataAccess.GetIDUtente(ModelAttivazione.cliente.CodiceFiscale);
            }
            // With no local record, cliente becomes null and the model's username and password
            // keep whatever values they already had.
            cliente = DataAccess.GetCliente(ModelAttivazione.cliente.InternalId);
            if (cliente != null)
            {
                ModelAttivazione.cliente.UserName = cliente.UserName;
                ModelAttivazione.cliente.Password = cliente.Password;
            }

            ModelAttivazione.IsCollaboratore = DataAccess.IsCollaboratore(ModelAttivazione.cliente.InternalId);
        }
        /// <summary>
        /// Looks up the product by code alone, not by user, so any unexpired asset for the product
        /// makes the check pass. Otherwise a message box reports that no doctor is licensed.
        /// </summary>
        private void CheckLicenseCollaboratore()
        {
            //Verifico validità licenza del collaboratore
            asset = DataAccess.GetAsset(GetProductCode(ModelAttivazione.productGuid));
            if (asset != null)
            {
                if (!asset.IsExpired())
                {
                    ModelAttivazione.result = true;
                }
            }
            if (!ModelAttivazione.result) { MessageBox.Show("Nessun Medico licenziato.", "Integra Licensing"); }
        }
        /// <summary>
        /// Four cases. An existing expired asset is refreshed through UpdateLicense. An existing
        /// valid asset needs nothing. A missing asset with no local client opens activation. A
        /// missing asset with a local client tries UpdateLicense.
        /// </summary>
        private void CheckLicenseCliente()
        {
            //Controllo esitenza Asset e validià del cliente richiedente la licenza
            asset = DataAccess.GetAsset(ModelAttivazione.cliente.InternalId.Value, GetProductCode(ModelAttivazione.productGuid));
            if (asset != null)
            {
                if (asset.IsExpired())
                {
                    //Verifico aggironamento licenza prelevando da web service di AxCube
                    UpdateLicense();
                }
            }
            else if (cliente == null)
            {
                //Se non ce il cliente faccio attivare
                AttivaCliente();
            }
            else
            {
                UpdateLicense();
            }
            // The asset is read again because an update or activation may have replaced the stored
            // assets. Only an unexpired asset found now sets result.
            VerificaAssetCliente();
        }
        /// <summary>
        /// Constructing the controller binds the shared model to the view. ShowDialog blocks until
        /// the dialog closes, and only a true ServiceResult then persists the new license.
        /// </summary>
        private void AttivaCliente()
        {
            AttivazioneView view = new AttivazioneView();
            AttivazioneController controller = new AttivazioneController(ModelAttivazione, view);
            view.ShowDialog();
            if (ModelAttivazione.ServiceResult)
            {
                //Salva nuova licenza sul PC locale
                SaveLicense();
            }
        }
        private void VerificaAssetCliente()
        {
            asset = DataAccess.GetAsset(ModelAttivazione.cliente.InternalId.Value, GetProductCode(ModelAttivazione.productGuid));
            if (asset != null)
            {
                if (!asset.IsExpired())
                {
                    //Licenza valida
                    ModelAttivazione.result = true;
                }
            }
        }
        /// <summary>
        /// Authenticates with the stored credentials; a null answer changes nothing. With no assets
        /// returned, an unauthenticated user goes to activation, while an authenticated user loses
        /// all local assets.
        /// </summary>
        private void UpdateLicense()
        {
            AssetCollection AssetByAuthenticate = Helper.GetAssetsByAuthenticate(ModelAttivazione.cliente.UserName, ModelAttivazione.cliente.Password);
            if (AssetByAuthenticate != null)
            {
                if (AssetByAuthenticate.Assets == null)
                {
                    //Apro attivazione cliente
                    if (!AssetByAuthenticate.Cliente.IsAuthenticated)
                    {
                        AttivaCliente();
                    }
                    else
                    {
                        // With every local asset removed, the following VerificaAssetCliente finds
                        // none and result stays unset.
                        DataAccess.DeleteAllAssets(ModelAttivazione.cliente.InternalId.Value);
                    }
                    return;
                }

                ModelAttivazione.Assets = AssetByAuthenticate;
                // The old assets are deleted before saving, so only the set returned by the
                // service remains stored.
                DataAccess.DeleteAllAssets(ModelAttivazione.cliente.InternalId.Value);
                DataAccess.SaveAssets(ModelAttivazione);
            }

        }

        private void SaveLicense()
        {
            //Pulizia spazzatura se presente
            DataAccess.DeleteCliente(ModelAttivazione.cliente.InternalId);
            DataAccess.DeleteAllAssets(ModelAttivazione.cliente.InternalId);

            DataAccess.SaveCliente(ModelAttivazione);
            DataAccess.SaveAssets(ModelAttivazione);
        }

        /// <summary>
        /// Expects an ArrayOfSlot document in the given namespace, where each Slot pairs a Chiave
        /// with a Valore. If a slot is missing, SelectSingleNode returns null and the InnerText
        /// access throws. That exception is logged and false is returned, while fields read before
        /// the failure keep their new values.
        /// </summary>
        private bool ReadParameters(string xmlResponse)
        {
            try
            {
                //Parse string con XmlDocument
                XmlDocument xd = new XmlDocument();
                xd.LoadXml(xmlResponse);

                XmlNamespaceManager nsmgr = new XmlNamespaceManager(xd.NameTable);
                nsmgr.AddNamespace("valvivex", "http://schemas.datacontract.org/2004/07/DrareFen.Integra.Model");

                //Attribuisco i valori ai campi
                ModelAttivazione.productGuid = xd.SelectSingleNode("//valvivex:ArrayOfSlot/valvivex:Slot[valvivex:Chiave='productguid']/valvivex:Valore", nsmgr).InnerText;
                ModelAttivazione.checkvalue = xd.SelectSingleNode("//valvivex:ArrayOfSlot/valvivex:Slot[valvivex:Chiave='checkvalue']/valvivex:Valore", nsmgr).InnerText;
                ModelAttivazione.cliente.CodiceFiscale = xd.SelectSingleNode("//valvivex:ArrayOfSlot/valvivex:Slot[valvivex:Chiave='usercode']/valvivex:Valore", nsmgr).InnerText;
                string s = xd.SelectSingleNode("//valvivex:ArrayOfSlot/valvivex:Slot[valvivex:Chiave='accusercode']/valvivex:Valore", nsmgr).InnerText;
                int val;
                // A non-numeric accusercode leaves InternalId unchanged.
                if (int.TryParse(s, out val))
                {
                    ModelAttivazione.cliente.InternalId = val;
                }

                // Fails only when both GUID and checkvalue are empty; either one alone is
                // accepted.
                if (ModelAttivazione.productGuid == "" && ModelAttivazione.checkvalue == "") { return false; }
                if (ModelAttivazione.cliente.CodiceFiscale == "" || ModelAttivazione.cliente.InternalId == null) { return false; }

                return true;
            }
            catch (Exception ex)
            {
                Utils.ErrorLogger(ex);
                return false;
            }
        }
        /// <summary>
        /// String switch matching is exact and case-sensitive, so the lowercase GUIDs below match
        /// only lowercase input. Any unknown GUID yields an empty code, which is passed on to the
        /// asset lookups.
        /// </summary>
        private string GetProductCode(string guidIntegrazione)
        {
            //Cycle checkup
            switch (guidIntegrazione)
            {
                case "BC628615-4DCA-4B75-B467-1EFDAE1B8DBB":
                    return "CE";
                case "2B7DEE09-F27A-4D26-97F2-78E1CA9D29A1":
                    return "SC";
                case "9C3890CB-80C2-47B4-9E06-D2A369DCA861":
                    return "RC";
                //Integra Plugii
                case "F2F4DB72-E8F0-11DF-B5F9-116FDFD72085":
                    return "CM";
                case "C3F30A66-7897-11DF-AEB9-0C48E0D72085":
                    return "CS";
                case "5E1AF208-538D-4852-AF8E-B5F0FC24D921":
                    return "SD";
                //New added Product
                case "D3B1C00D-6B9B-4443-A340-79093FA9AB6B":
                    return "CT";
                case "02CAFB55-74FE-4336-9382-1844C59545E3":
                    return "DY";
                case "062D6099-2AEB-43E7-94F7-AA19ED55CB4A":
                    return "CB";
                //Controllo referti
                case "614c02a0-7ddd-11df-8c4a-0800200c9a66":
                    return "CR";
                //Documenti Esterni
                case "3BD36361-008B-464f-A842-FC82DA2ADDE3":
                    return "CF";
                //Rimborso Ticket
                case "7d1591af-f5c4-4c04-9fae-eee92743aa6b":
                    return "CC";
                //Cartella CCI
                case "FF361561-1C51-4954-B619-8C26792B56BE":
                    return "CK";
                //Editor Integra 2.0
                case "FF2961BE-E6EA-47D2-BC91-7275F8482446":
                    return "CH";
                // Outcomes
                case "D8140928-7C53-480D-B341-2EB747328FF5":
                    return "CO";
                // Intermedix
                case "BB3512C6-2BD3-4C8D-B60D-5682ED0D52ED":
                    return "IX";
                //Ricettacolare web
                case "BD1A99A2-01AD-40DD-8888-F22EBC0CCFBA":
                    return "CW";
                case "78F1BD42-A63C-47DF-94BE-8E86A8336FFF":
                    return "CJ";
                case "C2CAA5D6-3EA6-41EF-A104-E9DAE20011D0":
                    return "TG";
                default:
                    return "";
            }
        }
        #endregion Private Method

        #region Response
        /// <summary>
        /// Builds three slots in a fixed order and serializes them; ggDemoResidui is written in its
        /// decimal string form.
        /// </summary>
        private string CreateResponse(string CryptoChk, string demo, long ggDemoResidui)
        {
            SlotCollection SlotCol = new SlotCollection();
            SlotCol.Add(new Slot("checkresponse", CryptoChk));
            SlotCol.Add(new Slot("demolicense", demo));
            SlotCol.Add(new Slot("demogg", ggDemoResidui.ToString()));
            return SlotCol.ToXmlString();
        }
        #endregion Response
    }
}
