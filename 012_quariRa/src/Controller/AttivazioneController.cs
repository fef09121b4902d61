/*
 * Drives the activation dialog. The OK handler checks that the tax code, user and password are
 * filled in, compares the tax code with the one stored for the current customer, then
 * authenticates on a background worker. The completion handler runs back on the UI thread. It
 * reports errors or an unauthenticated customer; otherwise it stores the returned assets on the
 * model, sets ServiceResult and closes the view. The model thus carries the outcome back to
 * whoever opened the dialog.
 */
using System;
using System.ServiceModel;
using System.Windows.Forms;
using System.ComponentModel;
namespace quariRa.Controller
{
    using quariRa.View;
    using quariRa.Model;
    using quariRa.DAL;
    using quariRa.Common;
    using quariRa.UserManager;
  
    public class AttivazioneController
        {
        public AttivazioneView ViewAttivazione;
        public AttivazioneModel ModelAttivazione;
        /// <summary>
        /// One worker per controller, with its handlers wired once in the constructor.
        /// </summary>
        private BackgroundWorker requestWorker = new BackgroundWorker();//richiesta asincrona al servizio
      
        public AttivazioneController(AttivazioneModel model, AttivazioneView view)
        {
            try
            {
                ModelAttivazione = model;
                ViewAttivazione = view;
                ViewAttivazione.AddListener(this);
                requestWorker.DoWork += new DoWorkEventHandler(requestWorker_DoWork);
                requestWorker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(requestWorker_RunWorkerCompleted);
            }
            catch (Exception ex)
            {
                Utils.ErrorLogger(ex);
            }
        }

        public void OnClickOK(string CF, string user, string pw)
        {
            try
            {
                if (!VerifyDataInsert(CF, user, pw))
                {
                    MessageBox.Show("Inserire tutti i campi", "Integra Licensing");
                    return;
                }

                // The tax code must equal the one stored for the customer's InternalId; a mismatch
                // stops before any network call.
                if (CF != DataAccess.GetCFutente(ModelAttivazione.cliente.InternalId))             
                {
                    MessageBox.Show("Codice Fiscale Errato", "Integra Licensing");
                    return;
                }

                // A click while a request is running is ignored, so at most one request is in
                // flight.
                if (!requestWorker.IsBusy)
                {
                    string[] param = { user, pw };
                    requestWorker.RunWorkerAsync(param);
                }

            }
            catch (Exception ex)
            {
                Utils.ErrorLogger(ex);
            }
        }

        public void OnClickAnnulla()
        {
            ModelAttivazione.result = false;
            ViewAttivazione.Close();
        }

        /// <summary>
        /// Only empty strings fail; whitespace passes.
        /// </summary>
        private bool VerifyDataInsert(string CF, string user, string pw)
        {
            if (CF == string.Empty)
            {
                return false;
            }

            if (user == string.Empty)
            {
                return false;
            }

            if (pw == string.Empty)
            {
                return false;
            }


            return true;
        }


        private void requestWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            string[] values = (string[])e.Argument;
            string user = values[0];
            string pw = values[1];
            AssetCollection assets = Helper.GetAssetsByAuthenticate(user, pw);


            // Credentials are kept on the model's customer even when authentication fails or
            // returns null.
            ModelAttivazione.cliente.UserName = values[0];
            ModelAttivazione.cliente.Password = values[1];
            
            e.Result = assets;
        }

        private void requestWorker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // GetAssetsByAuthenticate catches its own exceptions, so Error is set only by failures
            // elsewhere in DoWork, such as a missing customer on the model.
            if (e.Error != null)
            {
                MessageBox.Show("Si è verificato un errore nella richiesta al servizio." + e.Error.Message, "Integra Licensing");
                return;
            }

            if (e.Result == null)
            {
                MessageBox.Show("Mancata risposta dal Servizio", "Integra Licensing");
                return;
            }

            AssetCollection assets = e.Result as AssetCollection;
            // On a failed login the view stays open so the user can try again.
            if (!assets.Cliente.IsAuthenticated)
            {
                MessageBox.Show("Medico non abilitato", "Integra Licensing");
                return;
            }
            
            ModelAttivazione.Assets = assets;

            ModelAttivazione.ServiceResult = true;
            ViewAttivazione.Close();

        }


    }
}
