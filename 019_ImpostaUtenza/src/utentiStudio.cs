/*
 * Dialog that lets the operator pick an installed clinical-record application and tick which of
 * its users should have the integration features on, or untick them in deactivation mode. The
 * constructor fills the combo from Helper.GetApplicativiStudioInstallati. Choosing an entry
 * resolves the matching ApplicativoStudio and loads its users, pre-ticked from their current
 * Integrato flag. Ok rewrites every loaded user's flag from the ticks and hands the list to
 * Helper.UtentiConfigurati before closing.
 */
namespace ImpostaUtenza
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Drawing;
    using System.Windows.Forms;

    internal class utentiStudio : Form
    {
        private IContainer components;
        private GroupBox ApplicativoGroupBox;
        private ComboBox ApplicativoComboBox;
        private GroupBox groupBox1;
        private Button OkButton;
        private Panel Infopanel;
        private Label InfoLabel;
        private PictureBox InfoPictureBox;
        private Timer timerBringToFront;
        /// <summary>
        /// Replaced wholesale by fillComboApplicazioni; the combo holds only each value's Tipo
        /// text, so a selection is mapped back through this dictionary.
        /// </summary>
        private Dictionary<string, ApplicativoStudio> Applicativi = new Dictionary<string, ApplicativoStudio>();
        private List<UtenteStudio> Utenti = new List<UtenteStudio>();
        private List<UtenteStudio> utentiConfigurati = new List<UtenteStudio>();
        private CheckedListBox utentiCheckedListBox;
        /// <summary>
        /// Set once in the constructor; when true, OkButton_Click skips the "no user activated"
        /// confirmation.
        /// </summary>
        private bool modoDisattiva = false;
        /// <summary>
        /// Stays null until a combo entry matches; fillListaUtenti and OkButton_Click both read it.
        /// </summary>
        private ApplicativoStudio applicativoSelezionato = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            components = new Container();
            ComponentResourceManager resources = new ComponentResourceManager(typeof(utentiStudio));
            ApplicativoGroupBox = new GroupBox();
            ApplicativoComboBox = new ComboBox();
            groupBox1 = new GroupBox();
            utentiCheckedListBox = new CheckedListBox();
            OkButton = new Button();
            Infopanel = new Panel();
            InfoPictureBox = new PictureBox();
            InfoLabel = new Label();
            timerBringToFront = new Timer(components);
            ApplicativoGroupBox.SuspendLayout();
            groupBox1.SuspendLayout();
            Infopanel.SuspendLayout();
            ((ISupportInitialize)InfoPictureBox).BeginInit();
            SuspendLayout();
            // 
            // ApplicativoGroupBox
            // 
            ApplicativoGroupBox.Controls.Add(ApplicativoComboBox);
            ApplicativoGroupBox.Location = new Point(5, 87);
            ApplicativoGroupBox.Name = "ApplicativoGroupBox";
            ApplicativoGroupBox.Size = new Size(487, 49);
            ApplicativoGroupBox.TabIndex = 1;
            ApplicativoGroupBox.TabStop = false;
            ApplicativoGroupBox.Text = "Applicativo di cartella clinica";
            // 
            // ApplicativoComboBox
            // 
            ApplicativoComboBox.DropDownStyle = ComboBoxStyle.DropDownList;
            ApplicativoComboBox.FormattingEnabled = true;
            ApplicativoComboBox.Location = new Point(8, 19);
            ApplicativoComboBox.Name = "ApplicativoComboBox";
            ApplicativoComboBox.Size = new Size(469, 21);
            ApplicativoComboBox.TabIndex = 0;
            ApplicativoComboBox.SelectedIndexChanged += new EventHandler(ApplicativoComboBox_SelectedIndexChanged);
            // 
            // groupBox1
            // 
            groupBox1.Controls.Add(utentiCheckedListBox);
            groupBox1.Location = new Point(5, 142);
            groupBox1.Name = "groupBox1";
            groupBox1.Size = new Size(487, 171);
            groupBox1.TabIndex = 2;
            groupBox1.TabStop = false;
            groupBox1.Text = "Utenti";
            // 
            // utentiCheckedListBox
            // 
            utentiCheckedListBox.CheckOnClick = true;
            utentiCheckedListBox.FormattingEnabled = true;
            utentiCheckedListBox.Location = new Point(8, 19);
            utentiCheckedListBox.Name = "utentiCheckedListBox";
            utentiCheckedListBox.Size = new Size(469, 139);
            utentiCheckedListBox.TabIndex = 1;
            utentiCheckedListBox.SelectedIndexChanged += new EventHandler(utentiCheckedListBox_SelectedIndexChanged);
            // 
            // OkButton
            // 
            OkButton.Location = new Point(394, 321);
            OkButton.Name = "OkButton";
            OkButton.Size = new Size(88, 23);
            OkButton.TabIndex = 3;
            OkButton.Text = "Ok";
            OkButton.UseVisualStyleBackColor = true;
            OkButton.Click += new EventHandler(OkButton_Click);
            // 
            // Infopanel
            // 
            Infopanel.BackColor = Color.White;
            Infopanel.BorderStyle = BorderStyle.FixedSingle;
            Infopanel.Controls.Add(InfoPictureBox);
            Infopanel.Controls.Add(InfoLabel);
            Infopanel.Location = new Point(5, 6);
            Infopanel.Name = "Infopanel";
            Infopanel.Size = new Size(487, 65);
            Infopanel.TabIndex = 4;
            // 
            // InfoPictureBox
            // 
            InfoPictureBox.BackColor = Color.Transparent;
            InfoPictureBox.Image = (Image)resources.GetObject("InfoPictureBox.Image");
            InfoPictureBox.Location = new Point(3, 3);
            InfoPictureBox.Name = "InfoPictureBox";
            InfoPictureBox.Size = new Size(104, 58);
            InfoPictureBox.SizeMode = PictureBoxSizeMode.AutoSize;
            InfoPictureBox.TabIndex = 2;
            InfoPictureBox.TabStop = false;
            // 
            // InfoLabel
            // 
            InfoLabel.Font = new Font("Microsoft Sans Serif", 9F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            InfoLabel.ForeColor = SystemColors.WindowText;
            InfoLabel.Location = new Point(121, 5);
            InfoLabel.Name = "InfoLabel";
            InfoLabel.Size = new Size(355, 53);
            InfoLabel.TabIndex = 1;
            // 
            // timerBringToFront
            // 
            timerBringToFront.Interval = 500;
            timerBringToFront.Tick += new EventHandler(timerBringToFront_Tick);
            // 
            // utentiStudio
            // 
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(499, 356);
            Controls.Add(Infopanel);
            Controls.Add(OkButton);
            Controls.Add(groupBox1);
            Controls.Add(ApplicativoGroupBox);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            Icon = (Icon)resources.GetObject("$this.Icon");
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "utentiStudio";
            StartPosition = FormStartPosition.CenterParent;
            Text = "Configurazione utenze";
            Load += new EventHandler(utentiStudio_Load);
            ApplicativoGroupBox.ResumeLayout(false);
            groupBox1.ResumeLayout(false);
            Infopanel.ResumeLayout(false);
            Infopanel.PerformLayout();
            ((ISupportInitialize)InfoPictureBox).EndInit();
            ResumeLayout(false);
        }

        internal utentiStudio(bool disattivazione)
        {
            InitializeComponent();
            modoDisattiva = disattivazione;
            if(disattivazione)
            {
                InfoLabel.Text = string.Format("Specificare l'applicativo di cartella clinica e rimuovere la spunta alle utenze per cui disattivare le funzionalità di {0}.",
                                                Properties.Settings.Default.DescrizioneIntegrazione);
            }
            else
            {
                InfoLabel.Text = string.Format("Specificare l'applicativo di cartella clinica e spuntare le utenze per cui attivare le funzionalità di {0}.",
                                                Properties.Settings.Default.DescrizioneIntegrazione);
            }
            fillComboApplicazioni();
        }

        /// <summary>
        /// Matching is by substring: the first application, in dictionary order, whose Tipo text is
        /// contained in the combo text is taken, its users are loaded, and the loop stops.
        /// </summary>
        private void ApplicativoComboBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            foreach (var app in Applicativi)
            {
                if (ApplicativoComboBox.Text.Contains(app.Value.Tipo.ToString()))
                {
                    applicativoSelezionato = app.Value;

                    fillListaUtenti();
                    break;
                }
            }

        }

        private void fillComboApplicazioni()
        {
            Applicativi = Helper.GetApplicativiStudioInstallati();
            
            ApplicativoComboBox.Items.Clear();
            foreach (KeyValuePair<string, ApplicativoStudio> app in Applicativi)
            {
                ApplicativoComboBox.Items.Add(app.Value.Tipo.ToString());
            }

            // Setting SelectedIndex here raises SelectedIndexChanged, which loads that
            // application's users. The combo is then locked, with window colours reapplied so it
            // does not look greyed out.
            if(Applicativi.Count == 1)
            {
                ApplicativoComboBox.SelectedIndex = 0;
                ApplicativoComboBox.Enabled = false;
                ApplicativoComboBox.BackColor = SystemColors.Window;
                ApplicativoComboBox.ForeColor = SystemColors.WindowText;
            }
        }

        private void fillListaUtenti()
        {   
            
            Utenti = Helper.GetListaUtenti(applicativoSelezionato);

            utentiCheckedListBox.Items.Clear();
            foreach (UtenteStudio utente in Utenti)
            {
                // Row text has the shape "[RecId] - [CodiceStudio] - Cognome Nome", and the tick
                // starts from Integrato. OkButton_Click rebuilds this exact string to find the
                // checked users, so both formats must stay identical.
                utentiCheckedListBox.Items.Add("[" + utente.RecId.ToString() + "] - [" + utente.CodiceStudio + "] - " + utente.Cognome + " " + utente.Nome, utente.Integrato);
            }
        }

        /// <summary>
        /// Every loaded user is reset to not integrated and bound to the selected application, then
        /// flagged again if its row text is among the checked items. Unchecked users are still
        /// added, so the result carries both activations and deactivations.
        /// </summary>
        private void OkButton_Click(object sender, EventArgs e)
        {
            bool close = true;
            utentiConfigurati.Clear();
            foreach (var utente in Utenti)
            {
                utente.Integrato = false;
                utente.Applicativo = applicativoSelezionato;

                foreach (var item in utentiCheckedListBox.CheckedItems)
                {
                    if (item.ToString() == "[" + utente.RecId.ToString() + "] - [" + utente.CodiceStudio + "] - " + utente.Cognome + " " + utente.Nome)
                    {
                        utente.Integrato = true;
                    }
                }
                utentiConfigurati.Add(utente);
            }

            //se non è stato selezionato nessun utente si avvisa l'utente
            if (utentiCheckedListBox.CheckedItems.Count == 0 && !modoDisattiva)
            {
                if (MessageBox.Show("Attenzione. Non è stata attivata nessuna utenza, si desidera comunque procedere?", "Impostazione utenza", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) == DialogResult.No)                
                    close = false;
            }

            // Answering No keeps the dialog open and leaves Helper.UtentiConfigurati unchanged.
            if (close)
            {
                Helper.UtentiConfigurati = utentiConfigurati;
                Close();
            }
        }

        /// <summary>
        /// Focuses the form, raises it and pins it topmost; this runs on Load and on each timer
        /// tick.
        /// </summary>
        private void workaroundBringToFrontVista()
        {
            this.Focus();
            BringToFront();
            TopMost = true;
        }

        private void timerBringToFront_Tick(object sender, EventArgs e)
        {
            workaroundBringToFrontVista();
        }

        private void utentiCheckedListBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Any selection change in the user list stops the timer, ending the repeated
            // bring-to-front calls.
            timerBringToFront.Enabled = false;
        }

        private void utentiStudio_Load(object sender, EventArgs e)
        {
            workaroundBringToFrontVista();
        }
    }
}
