/*
 * Talks to a remote XML web service for update checks, settings-file downloads, user registration
 * and license operations, and shows a dialog when the user must decide. Each method builds a fresh
 * client through GetXClient, sends one request object and turns the typed response into a bool, a
 * file path or the response itself. Check and CheckSettings first fill in operating system details
 * on the request through OSHelper. The service address comes from the SERVICE_URL application
 * setting, with a built-in default when that key is absent.
 */
using System;
using ServiceStack.ServiceClient.Web;
using valvivex.it.LiveUpdates.Commons;
using valvivex.it.LiveUpdates.Commons.Behaviors;
using System.Net;
using System.Windows.Forms;
using valvivex.it.LiveUpdates.Helpers;
using System.IO;

namespace valvivex.it.LiveUpdates
{
    public enum CheckStatus
    {
        ToUpdate,
        Updated
    }

    public enum RegisterStatus
    {
        OK,
        Error
    }

    public enum SendInfoStatus
    {
        OK,
        Error
    }

    public enum ProductLicenseVersionStatus
    {
        Submitted,
        Error
    }

    public enum ActivationLicenseStatus
    {
        Succesfully,
        Error
    }

    public enum CheckActivationLicenseStatus
    {
        Succesfully,
        ToActivate,
        Error
    }

    public class UpdatesManager
    {

        /// <summary>
        /// Read once per instance. A missing SERVICE_URL key yields null, so the fallback address
        /// is used instead.
        /// </summary>
        public readonly string SERVICE_URL = System.Configuration.ConfigurationManager.AppSettings["SERVICE_URL"] ?? "http://updates.example/checkupdates/";

        #region Public Method

        /// <summary>
        /// Check for updates
        /// </summary>
        /// <param name="productFeatures">Product features for current check updates</param>
        /// <returns>True when product is to update</returns>
        public bool Check(Model.Check productFeatures)
        {
            // Stays false unless the service reports ToUpdate and the user closes the message form
            // with OK. Any exception during the call also leaves it false.
            bool res = false;
            XmlServiceClient client = GetXClient();

            try
            {
                // OS information is set before Send so that the request carries it to the service.
                Helpers.OSHelper.SetOSInformation(productFeatures);

                CheckResponse responseCheck = client.Send<CheckResponse>(productFeatures);
                if (responseCheck.Status == CheckStatus.ToUpdate)
                {
                    MessageForm msgForm = new MessageForm(
                        productFeatures,
                        responseCheck,
                        string.Empty);

                    DialogResult result = msgForm.ShowDialog();
                    // Only an OK result counts as agreeing to update. Cancel or closing the form
                    // returns false.
                    res = result == DialogResult.OK;
                }
            }
            catch (Exception)
            {
            }

            return res;
        }

        /// <summary>
        /// Check for custom messages
        /// </summary>
        /// <param name="productFeatures">Features for request updates</param>
        /// <returns>Path for file saved</returns>
        public string CheckSettings(Model.CheckSettings productFeatures)
        {
            CheckSettingsResponse responseCheck = null;
            XmlServiceClient client = GetXClient();
            try
            {
                Helpers.OSHelper.SetOSInformation(productFeatures);

                responseCheck = client.Send<CheckSettingsResponse>(productFeatures);
                // The local path is computed before the status is tested, so it can be checked for
                // existence and handed to the message form.
                string path = Helpers.FileHelper.ComposeFilename(productFeatures, responseCheck);

                DialogResult? dialogResult = null;
                if (responseCheck.Status == CheckStatus.ToUpdate)
                {
                    bool isExists = File.Exists(path);

                    // With Overwrite.once an existing file is kept and the method returns empty
                    // without showing anything. Other Overwrite values fall through to the checks
                    // below.
                    if (responseCheck.Overwrite == Overwrite.once)
                    {
                        // Overwrite flag is once and file is Exists yet
                        if (isExists)
                        {
                            // Do nothing
                            return string.Empty;
                        }
                    }

                    // A message form appears only when the service sent a message and the file is
                    // not on disk yet. Otherwise the file is downloaded straight to path. For
                    // example, an existing file with a non-once overwrite mode is downloaded
                    // again, and a missing file with an empty message is downloaded without
                    // asking.
                    if (!string.IsNullOrEmpty(responseCheck.Message) && !isExists)
                    {
                        // Show message form for download choise
                        MessageForm msgForm = new MessageForm(
                            productFeatures,
                            responseCheck,
                            path);

                        dialogResult = msgForm.ShowDialog();
                        // The path is returned only for an OK dialog result. Any other result
                        // reaches the final empty return.
                        if (dialogResult == DialogResult.OK && dialogResult.HasValue)
                            return path;
                    }
                    else
                    {
                        // Download file
                        WebClient webClient = new WebClient();
                        // The response Link is the download source and path the target. A failed
                        // download is caught below, logged, and ends in an empty return.
                        webClient.DownloadFile(new Uri(responseCheck.Link), path);

                        return path;
                    }
                }
            }
            catch (Exception ee)
            {
                // Errors are logged, and the caller gets the same empty string as when nothing was
                // done.
                Helpers.LoggerHelper.Logger(ee);
            }

            return string.Empty;
        }

        public bool RegisterUser(Model.RegisterUser userToRegister)
        {
            bool res = false;
            XmlServiceClient client = GetXClient();
            try
            {
                // A new RegisterUser is built from the argument field by field, so only the
                // properties listed here are sent.
                RegisterUserResponse resRegisterResponse = client.Send<RegisterUserResponse>(
                    new Model.RegisterUser()
                    {
                        ProductCode = userToRegister.ProductCode,
                        IsDemo = userToRegister.IsDemo,

                        Surname = userToRegister.Surname,
                        Name = userToRegister.Name,
                        Address = userToRegister.Address,
                        City = userToRegister.City,
                        Phone = userToRegister.Phone,
                        Mail = userToRegister.Mail,
                        DeviceID = userToRegister.DeviceID,

                        Parameters = userToRegister.Parameters
                    });

                res = resRegisterResponse.Status == RegisterStatus.OK;
            }
            catch (Exception ex)
            {
                // ERRORE REGISTRAZIONE
                System.Windows.Forms.MessageBox.Show("Errore durante la registrazione: \n" + ex.Message + "\n\nVerificare che la connessione internet sia attiva.",
                    "Registrazione",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error);
            }

            // On failure the user has already seen an error message box pointing to the internet
            // connection, and false is returned.
            return res;
        }

        /// <summary>
        /// Associa una versione di prodotto a una licenza
        /// </summary>
        public bool SetProductLicenseVersion(SetProductLicenseVersion productLicenseVersion)
        {
            bool res = false;
            XmlServiceClient client = GetXClient();
            try
            {
                SetProductLicenseVersionResponse resSetProductVersionLicenseResponse = client.Send<SetProductLicenseVersionResponse>(productLicenseVersion);
                // True only when the service reports Submitted.
                res = resSetProductVersionLicenseResponse.Status == ProductLicenseVersionStatus.Submitted;
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return res;
        }

        public ActivationLicenseResponse ActivateLicense(ActivationLicense activationLicense)
        {
            // License calls use a 30 second timeout instead of the default 10, and exceptions from
            // Send reach the caller.
            XmlServiceClient client = GetXClient(30);
            return client.Send<ActivationLicenseResponse>(activationLicense);
        }

        public CheckActivationLicenseResponse CheckActivateLicense(CheckActivationLicense activationLicense)
        {
            // Same 30 second client as ActivateLicense. The typed response is returned unchanged
            // for the caller to inspect.
            XmlServiceClient client = GetXClient(30);
            return client.Send<CheckActivationLicenseResponse>(activationLicense);
        }

        #endregion

        /// <summary>
        /// Check for updates without user interaction
        /// </summary>
        /// <param name="productFeatures">Product features for current check updates</param>
        /// <returns>Response of the check, or null on error</returns>
        private CheckResponse SilentCheck(Model.Check productFeatures)
        {
            // Unlike Check, this sets no OS information and shows no form. Any error leaves the
            // result null.
            XmlServiceClient client = GetXClient();
            CheckResponse responseCheck = null;

            try
            {
                responseCheck = client.Send<CheckResponse>(productFeatures);
            }
            catch (Exception)
            {
            }

            return responseCheck;
        }

        /// <summary>
        /// Create a Client
        /// </summary>
        /// <returns>Instane for connection with Service</returns>
        private XmlServiceClient GetXClient(int timeout = 10)
        {
            // Turns off the Expect: 100-continue handshake through the static ServicePointManager,
            // so request bodies are sent without waiting for an interim server reply. The setting
            // applies process-wide, not just to this client.
            ServicePointManager.Expect100Continue = false;

            XmlServiceClient client = new XmlServiceClient(SERVICE_URL);
            // The timeout argument is in seconds: the default 10 gives a 10 second limit, and 30
            // gives half a minute.
            client.Timeout = new TimeSpan(0, 0, timeout);

            return client;
        }
    }
}
