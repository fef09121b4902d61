namespace AcnViewerControl
{
	partial class AcnViewerControl
	{
		private System.ComponentModel.IContainer components = null;

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Component Designer generated code

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(AcnViewerControl));
			this.labelVisualizzaNumMaxDocs = new System.Windows.Forms.Label();
			this.panelUp = new System.Windows.Forms.Panel();
			this.groupBoxFilters = new System.Windows.Forms.GroupBox();
			this.textBoxProtocolloSACFilter = new System.Windows.Forms.TextBox();
			this.textBoxPazienteFilter = new System.Windows.Forms.TextBox();
			this.buttonFiltroApplyDocumenti = new System.Windows.Forms.Button();
			this.label3 = new System.Windows.Forms.Label();
			this.comboBoxTipoDocumentoFilter = new System.Windows.Forms.ComboBox();
			this.textBoxIdDocumentoFilter = new System.Windows.Forms.TextBox();
			this.label1 = new System.Windows.Forms.Label();
			this.comboBoxStatoDocumentoFilter = new System.Windows.Forms.ComboBox();
			this.label2 = new System.Windows.Forms.Label();
			this.label4 = new System.Windows.Forms.Label();
			this.lblStatoDoc = new System.Windows.Forms.Label();
			this.comboBoxTopFilter = new System.Windows.Forms.ComboBox();
			this.richTextBoxDocumentError = new System.Windows.Forms.RichTextBox();
			this.splitContainerDx = new System.Windows.Forms.SplitContainer();
			this.DocumentoWebBrowser = new System.Windows.Forms.WebBrowser();
			this.pictureBoxErrorInfo = new System.Windows.Forms.PictureBox();
			this.dataGridViewDocs = new System.Windows.Forms.DataGridView();
			this.splitContainer1 = new System.Windows.Forms.SplitContainer();
			this.buttonRefreshSqlServer = new System.Windows.Forms.Button();
			this.panelDown = new System.Windows.Forms.Panel();
			this.serverNameComboBox = new System.Windows.Forms.ComboBox();
			this.buttonSelectSqlCE = new System.Windows.Forms.Button();
			this.radioButtonGruppo = new System.Windows.Forms.RadioButton();
			this.radioButtonPostazioneSingola = new System.Windows.Forms.RadioButton();
			this.textBoxSqlCE = new System.Windows.Forms.TextBox();
			this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
			this.panelUp.SuspendLayout();
			this.groupBoxFilters.SuspendLayout();
			this.splitContainerDx.Panel1.SuspendLayout();
			this.splitContainerDx.Panel2.SuspendLayout();
			this.splitContainerDx.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.pictureBoxErrorInfo)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.dataGridViewDocs)).BeginInit();
			this.splitContainer1.Panel1.SuspendLayout();
			this.splitContainer1.Panel2.SuspendLayout();
			this.splitContainer1.SuspendLayout();
			this.panelDown.SuspendLayout();
			this.SuspendLayout();
			// 
			// labelVisualizzaNumMaxDocs
			// 
			this.labelVisualizzaNumMaxDocs.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.labelVisualizzaNumMaxDocs.AutoSize = true;
			this.labelVisualizzaNumMaxDocs.Location = new System.Drawing.Point(931, 41);
			this.labelVisualizzaNumMaxDocs.Name = "labelVisualizzaNumMaxDocs";
			this.labelVisualizzaNumMaxDocs.Size = new System.Drawing.Size(53, 13);
			this.labelVisualizzaNumMaxDocs.TabIndex = 12;
			this.labelVisualizzaNumMaxDocs.Text = "Visualizza";
			// 
			// panelUp
			// 
			this.panelUp.BackColor = System.Drawing.SystemColors.ControlLight;
			this.panelUp.Controls.Add(this.groupBoxFilters);
			this.panelUp.Dock = System.Windows.Forms.DockStyle.Top;
			this.panelUp.Location = new System.Drawing.Point(0, 0);
			this.panelUp.Name = "panelUp";
			this.panelUp.Size = new System.Drawing.Size(791, 61);
			this.panelUp.TabIndex = 4;
			// 
			// groupBoxFilters
			// 
			this.groupBoxFilters.BackColor = System.Drawing.SystemColors.ControlLight;
			this.groupBoxFilters.Controls.Add(this.textBoxProtocolloSACFilter);
			this.groupBoxFilters.Controls.Add(this.textBoxPazienteFilter);
			this.groupBoxFilters.Controls.Add(this.buttonFiltroApplyDocumenti);
			this.groupBoxFilters.Controls.Add(this.label3);
			this.groupBoxFilters.Controls.Add(this.comboBoxTipoDocumentoFilter);
			this.groupBoxFilters.Controls.Add(this.textBoxIdDocumentoFilter);
			this.groupBoxFilters.Controls.Add(this.label1);
			this.groupBoxFilters.Controls.Add(this.comboBoxStatoDocumentoFilter);
			this.groupBoxFilters.Controls.Add(this.label2);
			this.groupBoxFilters.Controls.Add(this.label4);
			this.groupBoxFilters.Controls.Add(this.lblStatoDoc);
			this.groupBoxFilters.Dock = System.Windows.Forms.DockStyle.Top;
			this.groupBoxFilters.Location = new System.Drawing.Point(0, 0);
			this.groupBoxFilters.Name = "groupBoxFilters";
			this.groupBoxFilters.Size = new System.Drawing.Size(791, 58);
			this.groupBoxFilters.TabIndex = 14;
			this.groupBoxFilters.TabStop = false;
			// 
			// textBoxProtocolloSACFilter
			// 
			this.textBoxProtocolloSACFilter.Location = new System.Drawing.Point(463, 12);
			this.textBoxProtocolloSACFilter.Name = "textBoxProtocolloSACFilter";
			this.textBoxProtocolloSACFilter.Size = new System.Drawing.Size(139, 20);
			this.textBoxProtocolloSACFilter.TabIndex = 20;
			// 
			// textBoxPazienteFilter
			// 
			this.textBoxPazienteFilter.Location = new System.Drawing.Point(239, 35);
			this.textBoxPazienteFilter.Name = "textBoxPazienteFilter";
			this.textBoxPazienteFilter.Size = new System.Drawing.Size(363, 20);
			this.textBoxPazienteFilter.TabIndex = 18;
			// 
			// buttonFiltroApplyDocumenti
			// 
			this.buttonFiltroApplyDocumenti.Image = ((System.Drawing.Image)(resources.GetObject("buttonFiltroApplyDocumenti.Image")));
			this.buttonFiltroApplyDocumenti.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.buttonFiltroApplyDocumenti.Location = new System.Drawing.Point(605, 13);
			this.buttonFiltroApplyDocumenti.Name = "buttonFiltroApplyDocumenti";
			this.buttonFiltroApplyDocumenti.Size = new System.Drawing.Size(41, 42);
			this.buttonFiltroApplyDocumenti.TabIndex = 2;
			this.buttonFiltroApplyDocumenti.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
			this.toolTip1.SetToolTip(this.buttonFiltroApplyDocumenti, "Aggiorna lista");
			this.buttonFiltroApplyDocumenti.UseVisualStyleBackColor = true;
			this.buttonFiltroApplyDocumenti.Click += new System.EventHandler(this.buttonFiltroDocumenti_Click);
			this.buttonFiltroApplyDocumenti.MouseEnter += new System.EventHandler(this.button_MouseEnter);
			this.buttonFiltroApplyDocumenti.MouseLeave += new System.EventHandler(this.button_MouseLeave);
			// 
			// label3
			// 
			this.label3.AutoSize = true;
			this.label3.Location = new System.Drawing.Point(189, 38);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(48, 13);
			this.label3.TabIndex = 17;
			this.label3.Text = "Paziente";
			// 
			// comboBoxTipoDocumentoFilter
			// 
			this.comboBoxTipoDocumentoFilter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBoxTipoDocumentoFilter.FormattingEnabled = true;
			this.comboBoxTipoDocumentoFilter.Location = new System.Drawing.Point(34, 33);
			this.comboBoxTipoDocumentoFilter.Name = "comboBoxTipoDocumentoFilter";
			this.comboBoxTipoDocumentoFilter.Size = new System.Drawing.Size(149, 21);
			this.comboBoxTipoDocumentoFilter.TabIndex = 15;
			// 
			// textBoxIdDocumentoFilter
			// 
			this.textBoxIdDocumentoFilter.Location = new System.Drawing.Point(239, 12);
			this.textBoxIdDocumentoFilter.Name = "textBoxIdDocumentoFilter";
			this.textBoxIdDocumentoFilter.Size = new System.Drawing.Size(139, 20);
			this.textBoxIdDocumentoFilter.TabIndex = 14;
			// 
			// label1
			// 
			this.label1.AutoSize = true;
			this.label1.Location = new System.Drawing.Point(166, 16);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(67, 13);
			this.label1.TabIndex = 13;
			this.label1.Text = "Identificativo";
			// 
			// comboBoxStatoDocumentoFilter
			// 
			this.comboBoxStatoDocumentoFilter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBoxStatoDocumentoFilter.FormattingEnabled = true;
			this.comboBoxStatoDocumentoFilter.Location = new System.Drawing.Point(34, 10);
			this.comboBoxStatoDocumentoFilter.Name = "comboBoxStatoDocumentoFilter";
			this.comboBoxStatoDocumentoFilter.Size = new System.Drawing.Size(117, 21);
			this.comboBoxStatoDocumentoFilter.TabIndex = 12;
			// 
			// label2
			// 
			this.label2.AutoSize = true;
			this.label2.Location = new System.Drawing.Point(9, 38);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(28, 13);
			this.label2.TabIndex = 16;
			this.label2.Text = "Tipo";
			// 
			// label4
			// 
			this.label4.AutoSize = true;
			this.label4.Location = new System.Drawing.Point(385, 16);
			this.label4.Name = "label4";
			this.label4.Size = new System.Drawing.Size(78, 13);
			this.label4.TabIndex = 19;
			this.label4.Text = "Protocollo SAC";
			// 
			// lblStatoDoc
			// 
			this.lblStatoDoc.AutoSize = true;
			this.lblStatoDoc.Location = new System.Drawing.Point(5, 16);
			this.lblStatoDoc.Name = "lblStatoDoc";
			this.lblStatoDoc.Size = new System.Drawing.Size(32, 13);
			this.lblStatoDoc.TabIndex = 0;
			this.lblStatoDoc.Text = "Stato";
			// 
			// comboBoxTopFilter
			// 
			this.comboBoxTopFilter.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.comboBoxTopFilter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBoxTopFilter.FormattingEnabled = true;
			this.comboBoxTopFilter.Location = new System.Drawing.Point(981, 35);
			this.comboBoxTopFilter.Name = "comboBoxTopFilter";
			this.comboBoxTopFilter.Size = new System.Drawing.Size(135, 21);
			this.comboBoxTopFilter.TabIndex = 5;
			this.comboBoxTopFilter.SelectedIndexChanged += new System.EventHandler(this.comboBoxTopFilter_SelectedIndexChanged);
			// 
			// richTextBoxDocumentError
			// 
			this.richTextBoxDocumentError.Dock = System.Windows.Forms.DockStyle.Fill;
			this.richTextBoxDocumentError.Location = new System.Drawing.Point(0, 0);
			this.richTextBoxDocumentError.Name = "richTextBoxDocumentError";
			this.richTextBoxDocumentError.ReadOnly = true;
			this.richTextBoxDocumentError.Size = new System.Drawing.Size(296, 226);
			this.richTextBoxDocumentError.TabIndex = 10;
			this.richTextBoxDocumentError.TabStop = false;
			this.richTextBoxDocumentError.Text = "";
			// 
			// splitContainerDx
			// 
			this.splitContainerDx.BackColor = System.Drawing.SystemColors.ControlLight;
			this.splitContainerDx.Dock = System.Windows.Forms.DockStyle.Fill;
			this.splitContainerDx.Location = new System.Drawing.Point(0, 0);
			this.splitContainerDx.Name = "splitContainerDx";
			this.splitContainerDx.Orientation = System.Windows.Forms.Orientation.Horizontal;
			// 
			// splitContainerDx.Panel1
			// 
			this.splitContainerDx.Panel1.Controls.Add(this.DocumentoWebBrowser);
			// 
			// splitContainerDx.Panel2
			// 
			this.splitContainerDx.Panel2.Controls.Add(this.richTextBoxDocumentError);
			this.splitContainerDx.Panel2.Controls.Add(this.pictureBoxErrorInfo);
			this.splitContainerDx.Size = new System.Drawing.Size(334, 710);
			this.splitContainerDx.SplitterDistance = 480;
			this.splitContainerDx.TabIndex = 0;
			// 
			// DocumentoWebBrowser
			// 
			this.DocumentoWebBrowser.Dock = System.Windows.Forms.DockStyle.Fill;
			this.DocumentoWebBrowser.Location = new System.Drawing.Point(0, 0);
			this.DocumentoWebBrowser.MinimumSize = new System.Drawing.Size(20, 20);
			this.DocumentoWebBrowser.Name = "DocumentoWebBrowser";
			this.DocumentoWebBrowser.Size = new System.Drawing.Size(334, 480);
			this.DocumentoWebBrowser.TabIndex = 4;
			// 
			// pictureBoxErrorInfo
			// 
			this.pictureBoxErrorInfo.BackColor = System.Drawing.SystemColors.ControlLight;
			this.pictureBoxErrorInfo.Dock = System.Windows.Forms.DockStyle.Right;
			this.pictureBoxErrorInfo.Image = ((System.Drawing.Image)(resources.GetObject("pictureBoxErrorInfo.Image")));
			this.pictureBoxErrorInfo.Location = new System.Drawing.Point(296, 0);
			this.pictureBoxErrorInfo.Name = "pictureBoxErrorInfo";
			this.pictureBoxErrorInfo.Padding = new System.Windows.Forms.Padding(0, 10, 0, 0);
			this.pictureBoxErrorInfo.Size = new System.Drawing.Size(38, 226);
			this.pictureBoxErrorInfo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
			this.pictureBoxErrorInfo.TabIndex = 8;
			this.pictureBoxErrorInfo.TabStop = false;
			this.toolTip1.SetToolTip(this.pictureBoxErrorInfo, "Dettaglio errore invio documento");
			// 
			// dataGridViewDocs
			// 
			this.dataGridViewDocs.AllowUserToAddRows = false;
			this.dataGridViewDocs.AllowUserToDeleteRows = false;
			this.dataGridViewDocs.AllowUserToResizeRows = false;
			this.dataGridViewDocs.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells;
			this.dataGridViewDocs.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.Sunken;
			this.dataGridViewDocs.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
			this.dataGridViewDocs.Dock = System.Windows.Forms.DockStyle.Fill;
			this.dataGridViewDocs.Location = new System.Drawing.Point(0, 61);
			this.dataGridViewDocs.MultiSelect = false;
			this.dataGridViewDocs.Name = "dataGridViewDocs";
			this.dataGridViewDocs.ReadOnly = true;
			this.dataGridViewDocs.RowHeadersVisible = false;
			this.dataGridViewDocs.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
			this.dataGridViewDocs.Size = new System.Drawing.Size(791, 649);
			this.dataGridViewDocs.TabIndex = 6;
			this.dataGridViewDocs.SelectionChanged += new System.EventHandler(this.dataGridViewDocs_SelectionChanged);
			// 
			// splitContainer1
			// 
			this.splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.splitContainer1.Location = new System.Drawing.Point(0, 0);
			this.splitContainer1.Name = "splitContainer1";
			// 
			// splitContainer1.Panel1
			// 
			this.splitContainer1.Panel1.Controls.Add(this.dataGridViewDocs);
			this.splitContainer1.Panel1.Controls.Add(this.panelUp);
			// 
			// splitContainer1.Panel2
			// 
			this.splitContainer1.Panel2.Controls.Add(this.splitContainerDx);
			this.splitContainer1.Size = new System.Drawing.Size(1129, 710);
			this.splitContainer1.SplitterDistance = 791;
			this.splitContainer1.TabIndex = 4;
			// 
			// buttonRefreshSqlServer
			// 
			this.buttonRefreshSqlServer.Enabled = false;
			this.buttonRefreshSqlServer.Image = ((System.Drawing.Image)(resources.GetObject("buttonRefreshSqlServer.Image")));
			this.buttonRefreshSqlServer.Location = new System.Drawing.Point(695, 35);
			this.buttonRefreshSqlServer.Name = "buttonRefreshSqlServer";
			this.buttonRefreshSqlServer.Size = new System.Drawing.Size(32, 23);
			this.buttonRefreshSqlServer.TabIndex = 6;
			this.toolTip1.SetToolTip(this.buttonRefreshSqlServer, "Aggiorna elenco archivi di gruppo");
			this.buttonRefreshSqlServer.UseVisualStyleBackColor = true;
			this.buttonRefreshSqlServer.Click += new System.EventHandler(this.buttonRefreshServer_Click);
			this.buttonRefreshSqlServer.MouseEnter += new System.EventHandler(this.button_MouseEnter);
			this.buttonRefreshSqlServer.MouseLeave += new System.EventHandler(this.button_MouseLeave);
			// 
			// panelDown
			// 
			this.panelDown.BackColor = System.Drawing.SystemColors.ControlLight;
			this.panelDown.Controls.Add(this.comboBoxTopFilter);
			this.panelDown.Controls.Add(this.buttonRefreshSqlServer);
			this.panelDown.Controls.Add(this.serverNameComboBox);
			this.panelDown.Controls.Add(this.labelVisualizzaNumMaxDocs);
			this.panelDown.Controls.Add(this.buttonSelectSqlCE);
			this.panelDown.Controls.Add(this.radioButtonGruppo);
			this.panelDown.Controls.Add(this.radioButtonPostazioneSingola);
			this.panelDown.Controls.Add(this.textBoxSqlCE);
			this.panelDown.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.panelDown.Location = new System.Drawing.Point(0, 710);
			this.panelDown.Name = "panelDown";
			this.panelDown.Size = new System.Drawing.Size(1129, 68);
			this.panelDown.TabIndex = 3;
			// 
			// serverNameComboBox
			// 
			this.serverNameComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.serverNameComboBox.Enabled = false;
			this.serverNameComboBox.FormattingEnabled = true;
			this.serverNameComboBox.Location = new System.Drawing.Point(159, 35);
			this.serverNameComboBox.Name = "serverNameComboBox";
			this.serverNameComboBox.Size = new System.Drawing.Size(531, 21);
			this.serverNameComboBox.TabIndex = 5;
			this.serverNameComboBox.DropDown += new System.EventHandler(this.serverNameComboBox_DropDown);
			this.serverNameComboBox.SelectedValueChanged += new System.EventHandler(this.serverNameComboBox_SelectedValueChanged);
			// 
			// buttonSelectSqlCE
			// 
			this.buttonSelectSqlCE.Enabled = false;
			this.buttonSelectSqlCE.Image = ((System.Drawing.Image)(resources.GetObject("buttonSelectSqlCE.Image")));
			this.buttonSelectSqlCE.Location = new System.Drawing.Point(694, 10);
			this.buttonSelectSqlCE.Name = "buttonSelectSqlCE";
			this.buttonSelectSqlCE.Size = new System.Drawing.Size(33, 23);
			this.buttonSelectSqlCE.TabIndex = 4;
			this.buttonSelectSqlCE.Text = "...";
			this.toolTip1.SetToolTip(this.buttonSelectSqlCE, "Seleziona archivio utente");
			this.buttonSelectSqlCE.UseVisualStyleBackColor = true;
			this.buttonSelectSqlCE.Click += new System.EventHandler(this.buttonSelectSqlCE_Click);
			this.buttonSelectSqlCE.MouseEnter += new System.EventHandler(this.button_MouseEnter);
			this.buttonSelectSqlCE.MouseLeave += new System.EventHandler(this.button_MouseLeave);
			// 
			// radioButtonGruppo
			// 
			this.radioButtonGruppo.AutoSize = true;
			this.radioButtonGruppo.Location = new System.Drawing.Point(8, 37);
			this.radioButtonGruppo.Name = "radioButtonGruppo";
			this.radioButtonGruppo.Size = new System.Drawing.Size(155, 17);
			this.radioButtonGruppo.TabIndex = 3;
			this.radioButtonGruppo.TabStop = true;
			this.radioButtonGruppo.Text = "Gruppo (Postazione Server)";
			this.radioButtonGruppo.UseVisualStyleBackColor = true;
			this.radioButtonGruppo.CheckedChanged += new System.EventHandler(this.radioButtonGruppo_CheckedChanged);
			// 
			// radioButtonPostazioneSingola
			// 
			this.radioButtonPostazioneSingola.AutoSize = true;
			this.radioButtonPostazioneSingola.Location = new System.Drawing.Point(8, 11);
			this.radioButtonPostazioneSingola.Name = "radioButtonPostazioneSingola";
			this.radioButtonPostazioneSingola.Size = new System.Drawing.Size(115, 17);
			this.radioButtonPostazioneSingola.TabIndex = 2;
			this.radioButtonPostazioneSingola.TabStop = true;
			this.radioButtonPostazioneSingola.Text = "Postazione Singola";
			this.radioButtonPostazioneSingola.UseVisualStyleBackColor = true;
			this.radioButtonPostazioneSingola.CheckedChanged += new System.EventHandler(this.radioButtonPostazioneSingola_CheckedChanged);
			// 
			// textBoxSqlCE
			// 
			this.textBoxSqlCE.Location = new System.Drawing.Point(159, 10);
			this.textBoxSqlCE.Name = "textBoxSqlCE";
			this.textBoxSqlCE.ReadOnly = true;
			this.textBoxSqlCE.Size = new System.Drawing.Size(531, 20);
			this.textBoxSqlCE.TabIndex = 1;
			this.textBoxSqlCE.TabStop = false;
			// 
			// AcnViewerControl
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.splitContainer1);
			this.Controls.Add(this.panelDown);
			this.Name = "AcnViewerControl";
			this.Size = new System.Drawing.Size(1129, 778);
			this.Load += new System.EventHandler(this.AcnViewerControl_Load);
			this.panelUp.ResumeLayout(false);
			this.groupBoxFilters.ResumeLayout(false);
			this.groupBoxFilters.PerformLayout();
			this.splitContainerDx.Panel1.ResumeLayout(false);
			this.splitContainerDx.Panel2.ResumeLayout(false);
			this.splitContainerDx.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.pictureBoxErrorInfo)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.dataGridViewDocs)).EndInit();
			this.splitContainer1.Panel1.ResumeLayout(false);
			this.splitContainer1.Panel2.ResumeLayout(false);
			this.splitContainer1.ResumeLayout(false);
			this.panelDown.ResumeLayout(false);
			this.panelDown.PerformLayout();
			this.ResumeLayout(false);
		}

		#endregion

		private System.Windows.Forms.Label labelVisualizzaNumMaxDocs;
		private System.Windows.Forms.Panel panelUp;
		private System.Windows.Forms.GroupBox groupBoxFilters;
		private System.Windows.Forms.ToolTip toolTip1;
		private System.Windows.Forms.TextBox textBoxProtocolloSACFilter;
		private System.Windows.Forms.TextBox textBoxPazienteFilter;
		private System.Windows.Forms.Button buttonFiltroApplyDocumenti;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.ComboBox comboBoxTipoDocumentoFilter;
		private System.Windows.Forms.TextBox textBoxIdDocumentoFilter;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.ComboBox comboBoxStatoDocumentoFilter;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.Label label4;
		private System.Windows.Forms.Label lblStatoDoc;
		private System.Windows.Forms.ComboBox comboBoxTopFilter;
		private System.Windows.Forms.RichTextBox richTextBoxDocumentError;
		private System.Windows.Forms.SplitContainer splitContainerDx;
		private System.Windows.Forms.WebBrowser DocumentoWebBrowser;
		private System.Windows.Forms.PictureBox pictureBoxErrorInfo;
		private System.Windows.Forms.DataGridView dataGridViewDocs;
		private System.Windows.Forms.SplitContainer splitContainer1;
		private System.Windows.Forms.Button buttonRefreshSqlServer;
		private System.Windows.Forms.Panel panelDown;
		private System.Windows.Forms.ComboBox serverNameComboBox;
		private System.Windows.Forms.Button buttonSelectSqlCE;
		private System.Windows.Forms.RadioButton radioButtonGruppo;
		private System.Windows.Forms.RadioButton radioButtonPostazioneSingola;
		private System.Windows.Forms.TextBox textBoxSqlCE;
	}
}
