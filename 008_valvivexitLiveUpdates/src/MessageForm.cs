/*
 * Dialog built in code that shows the message and link of a response. When a path is given, the OK
 * button reads "Scarica" and downloads the link to that path before closing with OK. Annulla
 * closes with Cancel and downloads nothing. Enter and Escape are mapped to the two buttons.
 */
using System;
using System.Drawing;
using System.Net;
using System.Windows.Forms;
using valvivex.it.LiveUpdates.Model;

namespace valvivex.it.LiveUpdates
{
    /// <summary>
    /// Shows the message of a response; with a path, OK downloads the linked file there
    /// </summary>
    public class MessageForm : Form
    {
        private readonly ICheckResponse _response;
        private readonly string _path;

        public MessageForm(ICheck productFeatures, ICheckResponse response, string path)
        {
            _response = response;
            _path = path;

            Text = productFeatures.ProductCode + " " + productFeatures.ProductVersion;
            ClientSize = new Size(400, 140);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterScreen;

            Label lblMessage = new Label() { Text = response.Message, Location = new Point(10, 10), Size = new Size(380, 60) };
            LinkLabel lnkLink = new LinkLabel() { Text = response.Link, Location = new Point(10, 75), Size = new Size(380, 20) };
            // The button text depends only on the path, not on whether a link exists.
            Button btnOk = new Button() { Text = string.IsNullOrEmpty(path) ? "OK" : "Scarica", Location = new Point(230, 105) };
            // The DialogResult on the button closes the form with Cancel without any handler.
            Button btnCancel = new Button() { Text = "Annulla", DialogResult = DialogResult.Cancel, Location = new Point(315, 105) };
            btnOk.Click += btnOk_Click;

            Controls.AddRange(new Control[] { lblMessage, lnkLink, btnOk, btnCancel });
            AcceptButton = btnOk;
            CancelButton = btnCancel;
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            if (!string.IsNullOrEmpty(_path))
            {
                WebClient webClient = new WebClient();
                // The download runs synchronously on the UI thread, so the dialog waits until it
                // ends. If it throws, DialogResult below is not set.
                webClient.DownloadFile(new Uri(_response.Link), _path);
            }

            // Setting DialogResult closes the modal form; without a path, this is all OK does.
            DialogResult = DialogResult.OK;
        }
    }
}
