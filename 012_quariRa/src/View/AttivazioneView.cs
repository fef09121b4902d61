/*
 * WinForms dialog that hands the typed fiscal code, user name and password to its controller when
 * OK is pressed, or tells the controller when Annulla is pressed.
 */
using System;
using System.Windows.Forms;

namespace quariRa.View
{
    using quariRa.Controller;

    //form di attivazione licenza: codice fiscale, nome utente e password del medico
    public class AttivazioneView : Form
    {
        private AttivazioneController controller;

        private Label lblCF;
        private Label lblUserName;
        private Label lblPassword;
        private TextBox txtCF;
        private TextBox txtUserName;
        private TextBox txtPassword;
        private Button btnOK;
        private Button btnAnnulla;

        public AttivazioneView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Must be called before either button is clicked; otherwise controller is null and the
        /// click handlers throw NullReferenceException.
        /// </summary>
        public void AddListener(AttivazioneController controller)
        {
            this.controller = controller;
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            // The texts are passed exactly as typed, with no trimming or checks here.
            controller.OnClickOK(txtCF.Text, txtUserName.Text, txtPassword.Text);
        }

        private void btnAnnulla_Click(object sender, EventArgs e)
        {
            controller.OnClickAnnulla();
        }

        /// <summary>
        /// Builds a fixed-size, centered dialog with the password masked by '*'. The tab order runs
        /// fiscal code, user name, password, OK, Annulla.
        /// </summary>
        private void InitializeComponent()
        {
            this.lblCF = new Label();
            this.lblUserName = new Label();
            this.lblPassword = new Label();
            this.txtCF = new TextBox();
            this.txtUserName = new TextBox();
            this.txtPassword = new TextBox();
            this.btnOK = new Button();
            this.btnAnnulla = new Button();
            this.SuspendLayout();
            // 
            // lblCF
            // 
            this.lblCF.Location = new System.Drawing.Point(12, 15);
            this.lblCF.Name = "lblCF";
            this.lblCF.Size = new System.Drawing.Size(100, 20);
            this.lblCF.Text = "Codice Fiscale";
            // 
            // lblUserName
            // 
            this.lblUserName.Location = new System.Drawing.Point(12, 45);
            this.lblUserName.Name = "lblUserName";
            this.lblUserName.Size = new System.Drawing.Size(100, 20);
            this.lblUserName.Text = "Nome utente";
            // 
            // lblPassword
            // 
            this.lblPassword.Location = new System.Drawing.Point(12, 75);
            this.lblPassword.Name = "lblPassword";
            this.lblPassword.Size = new System.Drawing.Size(100, 20);
            this.lblPassword.Text = "Password";
            // 
            // txtCF
            // 
            this.txtCF.Location = new System.Drawing.Point(118, 12);
            this.txtCF.Name = "txtCF";
            this.txtCF.Size = new System.Drawing.Size(180, 20);
            this.txtCF.TabIndex = 0;
            // 
            // txtUserName
            // 
            this.txtUserName.Location = new System.Drawing.Point(118, 42);
            this.txtUserName.Name = "txtUserName";
            this.txtUserName.Size = new System.Drawing.Size(180, 20);
            this.txtUserName.TabIndex = 1;
            // 
            // txtPassword
            // 
            this.txtPassword.Location = new System.Drawing.Point(118, 72);
            this.txtPassword.Name = "txtPassword";
            this.txtPassword.PasswordChar = '*';
            this.txtPassword.Size = new System.Drawing.Size(180, 20);
            this.txtPassword.TabIndex = 2;
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(142, 108);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 23);
            this.btnOK.TabIndex = 3;
            this.btnOK.Text = "OK";
            this.btnOK.Click += new EventHandler(this.btnOK_Click);
            // 
            // btnAnnulla
            // 
            this.btnAnnulla.Location = new System.Drawing.Point(223, 108);
            this.btnAnnulla.Name = "btnAnnulla";
            this.btnAnnulla.Size = new System.Drawing.Size(75, 23);
            this.btnAnnulla.TabIndex = 4;
            this.btnAnnulla.Text = "Annulla";
            this.btnAnnulla.Click += new EventHandler(this.btnAnnulla_Click);
            // 
            // AttivazioneView
            // 
            this.ClientSize = new System.Drawing.Size(312, 143);
            this.Controls.Add(this.lblCF);
            this.Controls.Add(this.lblUserName);
            this.Controls.Add(this.lblPassword);
            this.Controls.Add(this.txtCF);
            this.Controls.Add(this.txtUserName);
            this.Controls.Add(this.txtPassword);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.btnAnnulla);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "AttivazioneView";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "Integra Licensing - Attivazione";
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
