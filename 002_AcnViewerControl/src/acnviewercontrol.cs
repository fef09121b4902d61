/*
 * Loads document rows through RetrieveData into the grid, filtered by state, type, identifier,
 * patient, SAC protocol and a row limit, and renders the selected row's stored XML as HTML in the
 * WebBrowser through an embedded XSLT, with any send error shown below it. The radio buttons at
 * the bottom choose between a single-station SQL CE file and a group SQL Server. The path, server
 * and radio handlers all funnel into UpdateDatabaseConfig, which stores the choice in
 * Context.Database and reloads the list. The host calls SetUser, which sets the user, reads the
 * database settings and fills the filters before choosing the first row limit, and that choice
 * triggers the first load. _formLoaded holds back document rendering and config saving until Load
 * has run.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Xsl;

namespace AcnViewerControl
{
	public partial class AcnViewerControl : UserControl
	{
		/// <summary>
		/// Stays false until Load; while false, grid selection renders nothing and
		/// UpdateDatabaseConfig does nothing, though the row-limit combo can still load the list.
		/// </summary>
		private bool _formLoaded = false;

		public AcnViewerControl()
		{
			InitializeComponent();

			dataGridViewDocs.DefaultCellStyle.SelectionBackColor = SystemColors.ControlDarkDark;
		}

		#region Events

		#region form events
		private void AcnViewerControl_Load(object sender, EventArgs e)
		{
			_formLoaded = true;
			// Toggling the first row off and on raises SelectionChanged now that _formLoaded is
			// true, so rows loaded before Load get their first document shown.
			if (dataGridViewDocs.RowCount > 0)
			{
				dataGridViewDocs.Rows[0].Selected = false;
				dataGridViewDocs.Rows[0].Selected = true;
			}
		}
		#endregion

		#region grid events
		private void dataGridViewDocs_SelectionChanged(object sender, EventArgs e)
		{
			if (_formLoaded && dataGridViewDocs.SelectedRows != null && dataGridViewDocs.SelectedRows.Count > 0)
			{
				// The DataTable from GetDocuments must expose columns named Identificativo, Tipo
				// and Stato for these lookups.
				string idDoc = dataGridViewDocs.SelectedRows[0].Cells["Identificativo"].Value.ToString();
				string tipoDoc = dataGridViewDocs.SelectedRows[0].Cells["Tipo"].Value.ToString();
                string statoDoc = dataGridViewDocs.SelectedRows[0].Cells["Stato"].Value.ToString();
				ShowDocumento(tipoDoc, idDoc, statoDoc);
			}
		}
		#endregion

		#region applyFiltersTSQL_clickEvent
		private void buttonFiltroDocumenti_Click(object sender, EventArgs e)
		{
			ShowDocumenti();
		}

		/// <summary>
		/// SetUser's SelectedIndex = 0 lands here, which is how the list is first filled.
		/// </summary>
		private void comboBoxTopFilter_SelectedIndexChanged(object sender, EventArgs e)
		{
			ShowDocumenti();
		}
		#endregion

		#region clearFiltersTSQL_clickEvent
		private void buttonClearFiltroDocumenti_Click(object sender, EventArgs e)
		{
			InitFilters();
			ShowDocumenti();
		}
		#endregion

		#region radioPostazione_clickEvent
		private void radioButtonGruppo_CheckedChanged(object sender, EventArgs e)
		{
			// show/hide server controls according to radio selection
			if (radioButtonGruppo.Checked)
			{
				// With an empty list and a saved server name, that name becomes the only item and
				// is selected without enumerating servers; otherwise the saved name is applied
				// through Text.
				if (serverNameComboBox.Items.Count == 0 && !string.IsNullOrEmpty(Context.Database.SqlServerName))
				{
					serverNameComboBox.Items.Add(new SqlInstanceInfo() { ServerName = Context.Database.SqlServerName });
					serverNameComboBox.SelectedIndex = 0;
				}
				else
				{
					serverNameComboBox.Text = Context.Database.SqlServerName;
				}
			}
			else
			{
				// Clearing the selection empties the combo text, so UpdateDatabaseConfig's
				// group-mode check cannot pick up a stale server.
				serverNameComboBox.SelectedIndex = -1;
			}
			
			serverNameComboBox.Enabled = radioButtonGruppo.Checked;
			buttonRefreshSqlServer.Enabled = radioButtonGruppo.Checked;
			UpdateDatabaseConfig();
		}
		#endregion

		#region serverName_Events

		private void PopolaComboServer()
		{
			// Servers are enumerated only when the list is empty, so repeated drop-downs reuse the
			// first result; a failure shows its message and leaves the list as it was.
			if (serverNameComboBox.Items.Count == 0)
			{
				try
				{
					Cursor = Cursors.WaitCursor;
					List<SqlInstanceInfo> serverList = SqlServerHelper.GetInstanceList("VALVIVEX");
					if (serverList.Count > 0)
					{
						serverNameComboBox.Items.AddRange(serverList.ToArray());
					}
				}
				catch (Exception ex)
				{
					MessageBox.Show(ex.Message);
				}
				finally
				{
					Cursor = Cursors.Default;
				}
			}

			// A single found server is auto-selected when nothing is chosen; otherwise the saved
			// server name is restored.
			if (serverNameComboBox.Items.Count == 1 && string.IsNullOrEmpty(serverNameComboBox.Text))
			{
				serverNameComboBox.SelectedIndex = 0;
			}
			else if (!string.IsNullOrEmpty(Context.Database.SqlServerName))
			{
				serverNameComboBox.Text = Context.Database.SqlServerName;
			}
		}

		private void buttonRefreshServer_Click(object sender, EventArgs e)
		{
			// Emptying the list forces PopolaComboServer to enumerate again.
			serverNameComboBox.Items.Clear();
			PopolaComboServer();
		}

		private void buttonSelectSqlCE_Click(object sender, EventArgs e)
		{
			OpenFileDialog dlg = new OpenFileDialog();
			dlg.Filter = "Sql CE files (*.sdf)|*.sdf";
			dlg.Title = "Seleziona file Sql CE";
			if (dlg.ShowDialog() == DialogResult.OK)
			{
				textBoxSqlCE.Text = dlg.FileName;
				UpdateDatabaseConfig();
			}
			else
			{
				// On cancel the path box is cleared without calling UpdateDatabaseConfig, so the
				// stored configuration keeps its previous file.
				textBoxSqlCE.Text = null;
			}
		}

		private void radioButtonPostazioneSingola_CheckedChanged(object sender, EventArgs e)
		{
			// show/hide sqlCE controls according to radio selection
			buttonSelectSqlCE.Enabled = radioButtonPostazioneSingola.Checked;
			// Checking the option restores the saved SQL CE path; unchecking clears the box.
			textBoxSqlCE.Text = radioButtonPostazioneSingola.Checked ? Context.Database.SqlCEPath : null;
			UpdateDatabaseConfig();
		}

		private void serverNameComboBox_DropDown(object sender, EventArgs e)
		{
			PopolaComboServer();
		}
		#endregion

		#region buttonMouse_Events
		private void buttonFiltroDocumenti_MouseEnter(object sender, EventArgs e)
		{
			SetButtonAppearance(sender, true);
		}

		private void buttonFiltroDocumenti_MouseLeave(object sender, EventArgs e)
		{
			SetButtonAppearance(sender, false);
		}

		private void button_MouseEnter(object sender, EventArgs e)
		{
			SetButtonAppearance(sender, true);
		}

		private void button_MouseLeave(object sender, EventArgs e)
		{
			SetButtonAppearance(sender, false);
		}
		#endregion

		private void serverNameComboBox_SelectedValueChanged(object sender, EventArgs e)
		{
			UpdateDatabaseConfig();
		}

		#endregion

		#region Methods

		/// <summary>
		/// Order matters: the user id and database settings must be in place before the list loads,
		/// and InitFilters must fill comboBoxTopFilter before SelectedIndex = 0, whose change event
		/// runs ShowDocumenti.
		/// </summary>
		public void SetUser(string cfUser)
		{
			// utente acnadmin = nessun filtro sulla visibilita' dei documenti di tutti i pazienti
			if (String.Compare(cfUser, "acnadmin", true) == 0)
			{
				cfUser = null;
			}

			InitContext(cfUser);
			InitDatabaseSettings();
			InitFilters();
			comboBoxTopFilter.SelectedIndex = 0;
			dataGridViewDocs.Focus();
		}

		private void InitContext(string cfUser)
		{
			// init GP
			Context.User.Id = cfUser;
		}

		public static void InitDatabaseConfig()
		{
			Context.Database.InitDatabaseConfig();
		}

		public void InitDatabaseSettings()
		{
			// Handlers are detached while both radios are set, so neither fires midway through the
			// pair; each is then run once by hand to sync the server and file controls before
			// being reattached.
			Context.Database.InitDatabaseConfig();

			radioButtonGruppo.CheckedChanged -= new EventHandler(this.radioButtonGruppo_CheckedChanged);
			radioButtonPostazioneSingola.CheckedChanged -= new EventHandler(this.radioButtonPostazioneSingola_CheckedChanged);
			radioButtonPostazioneSingola.Checked = Context.Database.IsSqlCE;
			radioButtonGruppo.Checked = !radioButtonPostazioneSingola.Checked;

			radioButtonGruppo_CheckedChanged(null, null);
			radioButtonPostazioneSingola_CheckedChanged(null, null);
			radioButtonGruppo.CheckedChanged += new EventHandler(this.radioButtonGruppo_CheckedChanged);
			radioButtonPostazioneSingola.CheckedChanged += new EventHandler(this.radioButtonPostazioneSingola_CheckedChanged);
		}

		private void InitFilters()
		{
			// CBO stato visualizzazione documenti
			if (comboBoxStatoDocumentoFilter.Items.Count == 0)
			{
				// The leading empty entry stands for no filter; SelectedIndex -1 leaves the box
				// blank so its Text is empty.
				comboBoxStatoDocumentoFilter.Items.AddRange(new string[] { string.Empty, "Inviato", "Annullato", "Fallito", "Da Inviare", "Da confermare", "Non confermato", "Non definito"});
			}
			comboBoxStatoDocumentoFilter.SelectedIndex = -1;

			// CBO tipo visualizzazione documenti
			if (comboBoxTipoDocumentoFilter.Items.Count == 0)
			{
				comboBoxTipoDocumentoFilter.Items.AddRange(new string[] { string.Empty, "Prescrizione Farmaceutica", "Prescrizione Specialistica", "Certificato INPS" });
			}
			comboBoxTipoDocumentoFilter.SelectedIndex = -1;

			if (comboBoxTopFilter.Items.Count == 0)
			{
				// ShowDocumenti casts SelectedItem to TopFilterItem and reads Value, so an item
				// must be selected before it runs; the last entry carries a null value.
				comboBoxTopFilter.Items.AddRange(new object[] { new Filters.TopFilterItem("50", "Ultimi 50 documenti"), new Filters.TopFilterItem("100", "Ultimi 100 documenti"), new Filters.TopFilterItem(null, "Tutti i documenti") });
			}

			// clear text filters
			textBoxIdDocumentoFilter.Text = textBoxProtocolloSACFilter.Text = textBoxPazienteFilter.Text = null;
		}

		private void ShowDocumenti()
		{
            try
			{
				Cursor = Cursors.WaitCursor;
				RetrieveData dataretriver = new RetrieveData();
				// Unset filters pass their empty control text, and the row limit passes the
				// selected item's Value.
				DataTable dt = dataretriver.GetDocuments(((Filters.TopFilterItem)comboBoxTopFilter.SelectedItem).Value, textBoxIdDocumentoFilter.Text, comboBoxStatoDocumentoFilter.Text, comboBoxTipoDocumentoFilter.Text, textBoxPazienteFilter.Text, textBoxProtocolloSACFilter.Text);
				dataGridViewDocs.DataSource = dt;
				// nascondo colonna autore tranne acnadmin
				if (!Context.User.IsAdmin)
				{
                    dataGridViewDocs.Columns["Autore"].Visible = false;
				}
                dataGridViewDocs.Columns["DataCreazione"].HeaderText = "Data Creazione";
                dataGridViewDocs.Columns["DataCreazione"].HeaderCell.Style.WrapMode = DataGridViewTriState.False;

                // allargamento splitContainer
                int dataGridWidth = 0;
                // The list pane is widened to the total width of visible columns but never
                // narrower than the filter box; for visible widths 120, 200 and 150 the sum is
                // 470, and with a 791-pixel filter box the splitter goes to 791.
                for (int i = 0; i < dataGridViewDocs.ColumnCount; i++) 
                    dataGridWidth += dataGridViewDocs.Columns[i].Visible ? dataGridViewDocs.Columns[i].Width : 0;
                splitContainer1.SplitterDistance = Math.Max(dataGridWidth, groupBoxFilters.Width);                
			}
			catch (Exception ex)
			{
				MessageBox.Show("Errore nel recupero dei dati: " + ex.Message, "Acn2009 Viewer error");
			}
			finally
			{
				Cursor = Cursors.Default;
			}
		}

		private void ShowDocumento(string tipoDoc, string idDoc, string statoDoc)
		{
			// If the blob is null, html stays empty and the browser is cleared; any exception
			// while reading or transforming replaces it with a red notice.
			string html = string.Empty;
			try
			{
				RetrieveData dataretriver = new RetrieveData();
				string xml = dataretriver.GetDocumentBlob(idDoc);
				if (xml != null)
				{
					Stream str = null;
					// Only the INPS certificate type uses its own stylesheet; every other type
					// uses the prescription one.
					if (tipoDoc == "Certificato INPS")
					{
						str = Assembly.GetExecutingAssembly().GetManifestResourceStream("AcnViewerControl.Modelli.RicevutaInpsToHtml.xslt");
					}
					else
					{
						str = Assembly.GetExecutingAssembly().GetManifestResourceStream("AcnViewerControl.Modelli.RicettaToHtml.xslt");
					}
					StringReader strReader = new StringReader(xml);
					XmlReader xmlReader = XmlReader.Create(strReader);
					html = GetDocumentHtmlString(xmlReader, str);
				}
			}
			catch
			{
				html = @"<html><head><p style=""color:red""><b>Anteprima non disponibile</b></p></head></html>";
			}

			// Once a document exists it is rewritten in place with OpenNew and Write; before that,
			// DocumentText does the first load.
			if (DocumentoWebBrowser.Document != null)
			{
				// utilizza WebBrowser.Document.Write
				DocumentoWebBrowser.Document.OpenNew(true);
				DocumentoWebBrowser.Document.Write(html);
			}
			else
			{
				// utilizza WebBrowser.DocumentText
				DocumentoWebBrowser.DocumentText = html;
			}

			// check if message stato error is correct
			richTextBoxDocumentError.Text = null;
			// Only documents not in the "Inviato" state are checked for a stored send error.
			if (statoDoc != "Inviato")
			{
				RetrieveData dataretriver = new RetrieveData();
				string errorSoapMessage = dataretriver.GetDocumentMetadataError(idDoc);
				if (!string.IsNullOrEmpty(errorSoapMessage))
				{
					string errorTitle = "Errore: Esito Invio Documento a Servizio di Accoglienza Centrale (SAC)";
					richTextBoxDocumentError.Text = errorTitle + "\r\n\r\n" + errorSoapMessage;
					// The title is selected so that only it gets the red colour and the font three
					// points larger.
					richTextBoxDocumentError.Select(0, errorTitle.Length);
					richTextBoxDocumentError.SelectionColor = Color.Red;
					richTextBoxDocumentError.SelectionFont = new Font(richTextBoxDocumentError.Font.FontFamily, (float)(richTextBoxDocumentError.Font.Size + 3));
					// paste error-icon to highlight title
					Clipboard.SetImage(pictureBoxErrorInfo.Image);
					richTextBoxDocumentError.Paste();
				}
			}
			// The icon beside the box is shown only when error text was written.
			pictureBoxErrorInfo.Visible = !string.IsNullOrEmpty(richTextBoxDocumentError.Text);
		}

		/// <summary>
		/// The stylesheet stream is disposed here, but the XmlReader passed in is not; the
		/// XsltFunctionHelper registered under urn:myExt serves the stylesheet's extension calls,
		/// and output is UTF-8 without BOM so the decoded string does not start with a BOM
		/// character before Trim.
		/// </summary>
		public static string GetDocumentHtmlString(XmlReader doc, Stream xslt)
		{
			string html = null;
			Stream outputStream = new MemoryStream();
			XmlTextWriter xmlTxtWriter = new XmlTextWriter(outputStream, new UTF8Encoding(false));
			using (Stream s = xslt)
			{
				using (XmlReader reader = XmlReader.Create(s))
				{
					XslCompiledTransform transformer = new XslCompiledTransform();
					transformer.Load(reader);
                    XsltArgumentList xsltArgs = new XsltArgumentList();
                    xsltArgs.AddExtensionObject("urn:myExt", new XsltFunctionHelper());
                    transformer.Transform(doc, xsltArgs, xmlTxtWriter);
                    outputStream.Position = 0;
					html = Encoding.UTF8.GetString(((MemoryStream)outputStream).ToArray()).Trim();
					outputStream.Close();
				}
			}
			return html;
		}
		
		private void SetButtonAppearance(object ctrl, bool enter)
		{
			Button b = ctrl as Button;
			if (b != null)
			{
				// Hovered buttons switch to Popup style and go back to Standard on leave; senders
				// that are not buttons are ignored.
				b.FlatStyle = (enter ? FlatStyle.Popup : FlatStyle.Standard);
			}
		}

		private void UpdateDatabaseConfig()
		{
			if (_formLoaded)
			{
				// Nothing is saved while the active mode lacks its SQL CE path or server name.
				if ((radioButtonPostazioneSingola.Checked && string.IsNullOrEmpty(textBoxSqlCE.Text)) || (radioButtonGruppo.Checked && string.IsNullOrEmpty(serverNameComboBox.Text)))
				{
					return;
				}
				// "0" selects single station and "1" group; the mode not in use passes its current
				// saved value back unchanged, then the list reloads from the new source.
				Context.Database.UpdateDatabaseConfig((radioButtonPostazioneSingola.Checked ? "0" : "1"),
				radioButtonPostazioneSingola.Checked ? Context.Database.SqlServerName : serverNameComboBox.Text,
				radioButtonPostazioneSingola.Checked ? textBoxSqlCE.Text : Context.Database.SqlCEPath
				);
				ShowDocumenti();
			}
		}

		#endregion
	}
}
