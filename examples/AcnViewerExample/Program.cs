// Esempio di AcnViewerControl: un form che lo ospita (sotto Xvfb) e ne mostra i documenti ACN2009
// di un medico nelle due modalita' (postazione singola: file SQL CE; gruppo: SQL Server), con i
// filtri, l'anteprima di un documento e l'errore di invio al SAC; stampa cio' che il controllo elenca.
//   xvfb-run -a mono AcnViewerExample.exe
// I documenti vengono da documenti.xml; il SQL Server e' lo stand-in di stubs/SqlServer.
using System;
using System.Data.SqlClient;
using System.Data.SqlServerCe;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;

namespace AcnViewerExample
{
    static class Program
    {
        /// <summary>
        /// The user the viewer is opened for; the printed headings repeat it.
        /// </summary>
        const string Medico = "VRDGPP60C10H501K";
        /// <summary>
        /// Folder of the executable, from which ACN2009Db.sql and documenti.xml are read.
        /// </summary>
        static string dir = AppDomain.CurrentDomain.BaseDirectory;

        [STAThread]
        static int Main(string[] args)
        {
            string appData = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);

            // Postazione singola: il file dell'archivio dove ACN2009 lo tiene.
            string sdf = Path.Combine(appData, "VALVIVEX", "Integra", "ACN2009", "ACN2009Db.sdf");
            Directory.CreateDirectory(Path.GetDirectoryName(sdf));
            // SqlCeEngine.CreateDatabase fails when the file already exists, so the old file is
            // deleted and each run starts from an empty archive.
            if (File.Exists(sdf)) File.Delete(sdf);
            string ceConn = "Data Source=" + sdf + "; Password='YOUR_PASSWORD'";
            using (var engine = new SqlCeEngine(ceConn)) engine.CreateDatabase();
            using (var conn = new SqlCeConnection(ceConn))
            {
                conn.Open();
                // Lines starting with "--" are dropped, the rest is joined and cut at each ';',
                // and blank pieces are skipped, such as the one after the final ';'. Each piece
                // runs as its own command, because SQL CE executes one statement per command.
                foreach (string stmt in string.Join("\n", File.ReadAllLines(Path.Combine(dir, "ACN2009Db.sql")).Where(l => !l.TrimStart().StartsWith("--"))).Split(';').Where(s => s.Trim().Length > 0))
                    new SqlCeCommand(stmt, conn).ExecuteNonQuery();
                // Archive "0" selects the documents for the single-workstation file. The lambda
                // lets Load build SqlCeCommand objects without knowing the provider.
                Console.WriteLine("Archivio SQL CE: " + sdf + ", documenti caricati: " + Load(conn, "0", (t, c) => new SqlCeCommand(t, (SqlCeConnection)c)));
            }

            // Gruppo: il catalogo ACN2009Db sul SQL Server (lo stand-in, su una porta libera).
            var server = new SqlServerStandIn.Server(Path.Combine(Path.GetTempPath(), "acnviewer-sqlserver-" + Guid.NewGuid().ToString("N")));
            // The same script builds the catalog on the server side.
            server.Load("ACN2009Db", Path.Combine(dir, "ACN2009Db.sql"));
            // Port 0 lets the server choose a free port, which is then read back from Port.
            server.Start(0);
            int port = server.Port;
            try
            {
                using (var conn = new SqlConnection("Data Source=127.0.0.1," + port + ";Initial Catalog=ACN2009Db;User Id=cgmop;Password=YOUR_PASSWORD"))
                {
                    conn.Open();
                    // Archive "1" selects the documents of the group archive.
                    Console.WriteLine("Archivio SQL Server: 127.0.0.1," + port + ", documenti caricati: " + Load(conn, "1", (t, c) => new SqlCommand(t, (SqlConnection)c)));
                }

                // Impostazioni del controllo (ACN2009Viewer.xml): modalita' postazione singola, e il
                // nome del server per la modalita' di gruppo. Con "host,porta" SqlClient si collega
                // alla porta e non chiede l'istanza al SQL Browser.
                string cfgDir = Path.Combine(appData, "VALVIVEX", "ACN2009Viewer");
                Directory.CreateDirectory(cfgDir);
                // The settings file is overwritten on every run, so the control always points at
                // this run's SQL CE file and server port.
                File.WriteAllText(Path.Combine(cfgDir, "ACN2009Viewer.xml"), "<AcnViewerSettings><dbType value=\"0\"/><sqlCEPath value=\"" + sdf + "\"/><sqlServerName value=\"127.0.0.1," + port + "\"/></AcnViewerSettings>");

                // RunForm returns only after the form closes, so the server stays up for the whole
                // UI session and is stopped only in finally.
                return RunForm();
            }
            finally
            {
                server.Stop();
                // The data folder was named with a new Guid, so deleting it removes only this
                // run's files.
                Directory.Delete(server.DataDir, true);
            }
        }

        /// <summary>Inserts the documents of one archive from documenti.xml, with parameters.</summary>
        static int Load(System.Data.IDbConnection conn, string archivio, Func<string, System.Data.IDbConnection, System.Data.IDbCommand> command)
        {
            var doc = new XmlDocument();
            doc.Load(Path.Combine(dir, "documenti.xml"));
            int n = 0;
            // The archivio attribute of each Documento decides which archive it is loaded into.
            foreach (XmlElement d in doc.SelectNodes("/Documenti/Documento[@archivio='" + archivio + "']"))
            {
                // The attribute names are also the column and parameter names. A missing attribute
                // reads as an empty string, which int.Parse rejects for StatoSAC.
                string[] cols = { "IdDocumento", "Tipo", "StatoSAC", "DataCreazione", "CodiceFiscaleAutore", "CodiceFiscaleDataEnterer", "CognomePaziente", "NomePaziente", "CodiceFiscalePaziente" };
                // Example: StatoSAC="2" is stored as the int 2, and DataCreazione is parsed as an
                // xs:dateTime with no time-zone conversion. The other seven columns are stored as
                // strings.
                Exec(conn, command, "INSERT INTO Documenti (" + string.Join(", ", cols) + ") VALUES (" + string.Join(", ", cols.Select(c => "@" + c)) + ")",
                    cols.Select(c => Tuple.Create(c, c == "StatoSAC" ? (object)int.Parse(d.GetAttribute(c)) : c == "DataCreazione" ? (object)XmlConvert.ToDateTime(d.GetAttribute(c), XmlDateTimeSerializationMode.Unspecified) : d.GetAttribute(c))).ToArray());
                // Each Metadata child becomes one row keyed by the document's id.
                foreach (XmlElement m in d.SelectNodes("Metadata"))
                    Exec(conn, command, "INSERT INTO DocumentMetadata (DocumentId, MetadataName, MetadataValue) VALUES (@id, @name, @value)",
                        Tuple.Create("id", (object)d.GetAttribute("IdDocumento")), Tuple.Create("name", (object)m.GetAttribute("Name")), Tuple.Create("value", (object)m.GetAttribute("Value")));
                // The blob holds the UTF-8 bytes of the first element under Content, the same XML
                // that PrintPreview renders. A Documento with no element under Content throws
                // here.
                Exec(conn, command, "INSERT INTO DocumentBlobs (ContentId, Content) VALUES (@id, @content)",
                    Tuple.Create("id", (object)d.GetAttribute("IdDocumento")), Tuple.Create("content", (object)Encoding.UTF8.GetBytes(((XmlElement)d.SelectSingleNode("Content/*")).OuterXml)));
                // The count covers documents only, not their metadata or blob rows.
                n++;
            }
            return n;
        }

        static void Exec(System.Data.IDbConnection conn, Func<string, System.Data.IDbConnection, System.Data.IDbCommand> command, string sql, params Tuple<string, object>[] values)
        {
            // Each statement runs on its own with no transaction, so rows inserted before a
            // failure stay in the archive.
            var cmd = command(sql, conn);
            foreach (var v in values)
            {
                var p = cmd.CreateParameter();
                // The "@" prefix matches the placeholders in the SQL text for both providers.
                p.ParameterName = "@" + v.Item1;
                p.Value = v.Item2;
                cmd.Parameters.Add(p);
            }
            cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// RunForm sets this field and Find reads it, so Find works only after RunForm has created
        /// the control.
        /// </summary>
        static AcnViewerControl.AcnViewerControl viewer;

        /// <summary>
        /// Searches the whole control tree by Name and takes the first match. A name that is not
        /// found throws IndexOutOfRangeException.
        /// </summary>
        static T Find<T>(string name) where T : Control { return (T)viewer.Controls.Find(name, true)[0]; }

        static int RunForm()
        {
            var form = new Form { Text = "ACN2009 Viewer", Width = 1200, Height = 850 };
            viewer = new AcnViewerControl.AcnViewerControl { Dock = DockStyle.Fill };
            form.Controls.Add(viewer);
            // The user is set before the form is shown. This is the early binding that the refresh
            // in Steps has to redo.
            viewer.SetUser(Medico);
            // Steps runs on the UI thread inside the Shown handler and then closes the form, so
            // Application.Run returns after the whole scripted session has been printed.
            form.Shown += (s, e) => { Steps(); form.Close(); };
            Application.Run(form);
            return 0;
        }

        /// <summary>
        /// Pumps the message loop 20 times with a 25 ms sleep each, about half a second, so the
        /// control can handle pending clicks, bindings and selection changes before the grid is
        /// read.
        /// </summary>
        static void Pause() { for (int i = 0; i < 20; i++) { Application.DoEvents(); System.Threading.Thread.Sleep(25); } }

        static void Steps()
        {
            var grid = Find<DataGridView>("dataGridViewDocs");
            Pause();
            // On Mono a grid bound before its form is shown gets its columns made again when shown,
            // which undoes the hidden Autore column: the list is refreshed (the "Aggiorna lista" button).
            Find<Button>("buttonFiltroApplyDocumenti").PerformClick();
            // PrintPreview reads SelectedRows[0], so a row is selected before each preview.
            Select(grid, 0);
            Console.WriteLine();
            Console.WriteLine("== Postazione singola, documenti di " + Medico + " ==");
            PrintGrid(grid);
            PrintPreview();

            Console.WriteLine();
            Console.WriteLine("== Filtro Stato = Fallito ==");
            Find<ComboBox>("comboBoxStatoDocumentoFilter").SelectedItem = "Fallito";
            Find<Button>("buttonFiltroApplyDocumenti").PerformClick();
            Pause();
            PrintGrid(grid);
            Select(grid, 0);
            PrintPreview();

            Console.WriteLine();
            Console.WriteLine("== Filtri azzerati, Paziente contiene 'rossi' ==");
            // SelectedIndex -1 clears the status filter, so only the patient text filters the next
            // listing.
            Find<ComboBox>("comboBoxStatoDocumentoFilter").SelectedIndex = -1;
            Find<TextBox>("textBoxPazienteFilter").Text = "rossi";
            Find<Button>("buttonFiltroApplyDocumenti").PerformClick();
            Pause();
            PrintGrid(grid);
            Find<TextBox>("textBoxPazienteFilter").Text = null;

            Console.WriteLine();
            Console.WriteLine("== Gruppo (SQL Server), documenti di " + Medico + " ==");
            // Switching mode is followed only by a pause, not by an apply click, before the grid
            // is printed.
            Find<RadioButton>("radioButtonGruppo").Checked = true;
            Pause();
            PrintGrid(grid);
            // Picks the first row whose Stato is not "Inviato" for the preview. First throws if
            // every row is "Inviato".
            Select(grid, grid.Rows.Cast<DataGridViewRow>().First(r => r.Cells["Stato"].Value.ToString() != "Inviato").Index);
            PrintPreview();

            Console.WriteLine();
            Console.WriteLine("== Gruppo, utente acnadmin (tutti i documenti, colonna Autore) ==");
            // PrintGrid prints only visible columns, so the Autore column appears here only if the
            // control shows it for this user.
            viewer.SetUser("acnadmin");
            Pause();
            PrintGrid(grid);
        }

        static void Select(DataGridView grid, int row)
        {
            // Clearing first leaves one selected row, the one PrintPreview reads.
            grid.ClearSelection();
            grid.Rows[row].Selected = true;
            Pause();
        }

        static void PrintGrid(DataGridView grid)
        {
            // Only visible columns are printed, in the order of the Columns collection.
            var cols = grid.Columns.Cast<DataGridViewColumn>().Where(c => c.Visible).ToList();
            Console.WriteLine(string.Join(" | ", cols.Select(c => c.HeaderText)));
            // Convert.ToString prints null and DBNull cells as empty text.
            foreach (DataGridViewRow r in grid.Rows)
                Console.WriteLine(string.Join(" | ", cols.Select(c => Convert.ToString(r.Cells[c.Index].Value))));
            Console.WriteLine("(" + grid.Rows.Count + " documenti)");
        }

        static void PrintPreview()
        {
            var grid = Find<DataGridView>("dataGridViewDocs");
            var row = grid.SelectedRows[0];
            // This id is the same value as the IdDocumento attribute that the XML lookup below
            // uses.
            string id = row.Cells["Identificativo"].Value.ToString();
            var browser = Find<WebBrowser>("DocumentoWebBrowser");
            string html = browser.DocumentText;
            if (string.IsNullOrEmpty(html))
            {
                // Mono's WebBrowser has no engine and keeps no text: the page the control gives it is
                // made again here the same way (the document's XML through the control's XSLT).
                var doc = new XmlDocument();
                doc.Load(Path.Combine(dir, "documenti.xml"));
                string xml = doc.SelectSingleNode("/Documenti/Documento[@IdDocumento='" + id + "']/Content/*").OuterXml;
                // Example: a row of type "Certificato INPS" is rendered with RicevutaInpsToHtml;
                // any other type uses RicettaToHtml.
                string xslt = row.Cells["Tipo"].Value.ToString() == "Certificato INPS" ? "RicevutaInpsToHtml" : "RicettaToHtml";
                // The stylesheet is read from the control assembly's embedded resource
                // AcnViewerControl.Modelli.<name>.xslt and applied to the document's XML.
                html = AcnViewerControl.AcnViewerControl.GetDocumentHtmlString(XmlReader.Create(new StringReader(xml)),
                    typeof(AcnViewerControl.AcnViewerControl).Assembly.GetManifestResourceStream("AcnViewerControl.Modelli." + xslt + ".xslt"));
            }
            Console.WriteLine("-- anteprima di " + id + ":");
            Console.WriteLine(html);
            var error = Find<RichTextBox>("richTextBoxDocumentError");
            // The error box is printed only when it holds text.
            if (!string.IsNullOrEmpty(error.Text)) Console.WriteLine("-- errore mostrato:\n" + error.Text);
        }
    }
}
