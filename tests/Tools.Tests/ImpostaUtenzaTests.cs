/*
 * Drives the ImpostaUtenza program and its Helper against SQLite files named like the studio
 * databases, rebuilt from SQL scripts before each test, with a Mono file registry pointing at a
 * temp folder. Avvia runs the program's entry point on one STA thread fed by a queue. A timer on
 * that thread finds the visible dialog, records its user rows, toggles the given rows and presses
 * Ok. Tests then read InfoConnector.xml and the tables to see which users were enabled, switched
 * off or given barcode positions.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Linq;
using ImpostaUtenza;
using Microsoft.Win32;
using Mono.Data.Sqlite;
using Xunit;

namespace Tools.Tests
{
    public class ImpostaUtenzaTests
    {
        /// <summary>
        /// The ProgId expected on the connector entries the program writes.
        /// </summary>
        const string Connettore = "valvivex.IntegraDOGE.Connector.StudioBridge";
        /// <summary>
        /// One temp folder per process, shared by all tests; the instance constructor resets its
        /// contents.
        /// </summary>
        static readonly string Dir = Comune.NuovaCartella();
        /// <summary>
        /// Work items for the single UI thread started in the static constructor.
        /// </summary>
        static readonly BlockingCollection<Action> Coda = new BlockingCollection<Action>();

        static ImpostaUtenzaTests()
        {
            // Mono reads MONO_REGISTRY_PATH for HKLM on first use: one studio folder per process.
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Dir, "reg"));
            // All four paths point into Dir or its application subfolder, so the program finds the
            // databases and InfoConnector.xml there.
            RegistryKey k = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Melredex\Profim2000");
            k.SetValue("Path Applicativo", Path.Combine(Dir, "Profim2000"));
            k.SetValue("Path Archivi Base", Dir);
            k.SetValue("Path Archivi Personalizzazione", Dir);
            k.SetValue("Path registry", Dir);
            k.Close();
            // Every form of the run lives on one thread, as in the program.
            Thread t = new Thread(() => { foreach (Action a in Coda.GetConsumingEnumerable()) a(); }) { IsBackground = true };
            // Windows Forms needs STA. The thread is a background thread, so it does not keep the
            // process alive once the tests end.
            t.SetApartmentState(ApartmentState.STA);
            t.Start();
        }

        public ImpostaUtenzaTests()
        {
            // Runs before every test. It removes InfoConnector.xml and recreates both databases
            // from their scripts, so each test starts from the same users and rows.
            Directory.CreateDirectory(Path.Combine(Dir, "Profim2000"));
            File.Delete(Path.Combine(Dir, "Profim2000", "InfoConnector.xml"));
            foreach (string db in new[] { "PROFB000", "FIMP0001" })
            {
                File.Delete(Path.Combine(Dir, db + ".MDB"));
                Sql(db, File.ReadAllText(Path.Combine(Comune.Bin, "Data", "019", db + ".sql")));
            }
        }

        /// <summary>
        /// Runs any SQL against the .MDB file, which here is a SQLite database, and returns each
        /// row of the reader as an object array. A statement that returns no rows gives an empty
        /// list.
        /// </summary>
        static List<object[]> Sql(string db, string sql)
        {
            List<object[]> righe = new List<object[]>();
            using (SqliteConnection c = new SqliteConnection("Data Source=" + Path.Combine(Dir, db + ".MDB")))
            {
                c.Open();
                using (SqliteDataReader r = new SqliteCommand(sql, c).ExecuteReader())
                    while (r.Read())
                    {
                        object[] v = new object[r.FieldCount];
                        r.GetValues(v);
                        righe.Add(v);
                    }
            }
            return righe;
        }

        // Starts the program as its Main does; when the dialog shows, toggles the listed rows
        // and presses Ok. Returns the rows the dialog listed, "x " in front of checked ones.
        static List<string> Avvia(string[] args, params int[] clic)
        {
            List<string> lista = new List<string>();
            Exception errore = null;
            ManualResetEvent fine = new ManualResetEvent(false);
            Coda.Add(() =>
            {
                // A Windows Forms timer ticks on this same thread while the entry point runs its
                // message loop, so it may touch the dialog. It polls every 200 ms until a form is
                // visible.
                System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 200 };
                timer.Tick += (s, e) =>
                {
                    Form form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible);
                    if (form == null) return;
                    timer.Stop();
                    // The list box and the button are private fields of the form, reached through
                    // Campo by reflection.
                    CheckedListBox utenti = (CheckedListBox)Campo(form, "utentiCheckedListBox");
                    for (int i = 0; i < utenti.Items.Count; i++)
                        lista.Add((utenti.GetItemChecked(i) ? "x " : "") + utenti.Items[i]);
                    // Each listed index is flipped, not set, so the same index clicked twice
                    // cancels out.
                    foreach (int i in clic)
                        utenti.SetItemChecked(i, !utenti.GetItemChecked(i));
                    ((Button)Campo(form, "OkButton")).PerformClick();
                };
                timer.Start();
                // Main returns once Ok closes the dialog. Any exception is kept, so it can be
                // rethrown on the test thread.
                try { typeof(Helper).Assembly.EntryPoint.Invoke(null, new object[] { args }); }
                catch (Exception ex) { errore = ex; }
                timer.Dispose();
                fine.Set();
            });
            // The test fails if the dialog has not closed within 60 seconds.
            Assert.True(fine.WaitOne(60000));
            if (errore != null) throw errore;
            return lista;
        }

        static object Campo(object o, string nome)
        {
            // GetField returns null for a missing field, so a wrong name ends in
            // NullReferenceException.
            return o.GetType().GetField(nome, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(o);
        }

        static XElement[] Connettori()
        {
            // Returns every Connector element anywhere in InfoConnector.xml.
            return XDocument.Load(Path.Combine(Dir, "Profim2000", "InfoConnector.xml")).Descendants("Connector").ToArray();
        }

        static UtenteStudio Utente(string codice, bool integrato)
        {
            return new UtenteStudio { CodiceStudio = codice, Integrato = integrato, Applicativo = new ApplicativoStudio(TipoApplicativo.PROFIM) };
        }

        [Fact]
        public void ChosenUserIsConfigured()
        {
            // Index 2 is the third row, MED01. MED03 already opens ticked.
            List<string> lista = Avvia(new string[0], 2);

            Assert.Equal(new[] { "[2] - [MED02] - Bianchi Lucia", "x [4] - [MED03] - Neri Giovanni", "[1] - [MED01] - Rossi Mario" }, lista);
            XElement rossi = Connettori().Single(c => (string)c.Attribute("user") == "MED01");
            Assert.Equal("on", (string)rossi.Attribute("status"));
            Assert.Equal(Connettore, (string)rossi.Element("ProgId"));
            Assert.DoesNotContain(Connettori(), c => (string)c.Attribute("user") == "MED02");
            // Both ticked users end up in PROGREXT, and each gets the two barcode rows, 28 and 29,
            // in PERSRICSSN.
            Assert.Equal(new object[] { "MED01", "MED03" }, Sql("FIMP0001", "SELECT sCodUt FROM PROGREXT ORDER BY sCodUt").Select(r => r[0]));
            Assert.Equal(4, Sql("FIMP0001", "SELECT * FROM PERSRICSSN WHERE nCodVar IN (28, 29) AND sCodUtente IN ('MED01', 'MED03')").Count);
            // In rec_id order, the rows with ids 1 and 4, the ticked users, get catalog UMB; the
            // others stay empty.
            Assert.Equal(new object[] { "UMB", "", "", "UMB" }, Sql("PROFB000", "SELECT sCodCatalogo FROM UTENTI ORDER BY rec_id").Select(r => r[0]));
        }

        [Fact]
        public void DeactivationSwitchesUntickedUsersOff()
        {
            Avvia(new string[0], 2);
            // With /disattivazione the dialog opens with both active users ticked. Clicking rows 1
            // and 2 unticks them, so every connector turns off and PROGREXT is emptied.
            List<string> lista = Avvia(new[] { "/disattivazione" }, 1, 2);

            Assert.Equal(new[] { "[2] - [MED02] - Bianchi Lucia", "x [4] - [MED03] - Neri Giovanni", "x [1] - [MED01] - Rossi Mario" }, lista);
            Assert.All(Connettori(), c => Assert.Equal("off", (string)c.Attribute("status")));
            // Switching off keeps the entry and its name rather than deleting it.
            Assert.Equal("Servizi SAU", (string)Connettori().Single(c => (string)c.Attribute("user") == "MED01").Attribute("name"));
            Assert.Empty(Sql("FIMP0001", "SELECT * FROM PROGREXT"));
        }

        [Fact]
        public void BarcodePositionsComeFromTheAnchorAndAreKeptOnUpdate()
        {
            Helper.SetBarcodeRicettario(Utente("MED02", false));
            // A user who is not integrated adds no rows, so the table holds only the two anchor
            // rows listed below under NN.
            Assert.Equal(2, Sql("FIMP0001", "SELECT * FROM PERSRICSSN").Count);

            Helper.SetBarcodeRicettario(Utente("MED01", true));
            Sql("FIMP0001", "UPDATE PERSRICSSN SET nLeft = 99, sFontName = 'x' WHERE sCodUtente = 'MED01' AND nCodVar = 28");
            // The second call keeps the edited left position, 99, but rewrites the font name, as
            // the last two expected rows show.
            Helper.SetBarcodeRicettario(Utente("MED01", true));

            // Positions are rounded to one decimal so they can be compared as text. The user's
            // rows sit at offsets from the NN anchors: both tops are 12.5 lower (40.8 gives 28.3,
            // and 35.7 gives 23.2), and row 29's left is 2.5 more (65.5 gives 68).
            List<object[]> righe = Sql("FIMP0001", "SELECT sTipoMod, sCodUtente, sCodReg, nCodVar, sFontName, round(nLeft, 1), round(nTop, 1) FROM PERSRICSSN WHERE nCodVar > 3 ORDER BY sTipoMod, nCodVar");
            Assert.Equal(new[]
            {
                "NN||99|28|3 of 9 Barcode|15.4|40.8",
                "NN||99|29|OCR-A BT|65.5|35.7",
                "U|MED01||28|3 of 9 Barcode|99|28.3",
                "U|MED01||29|OCR-A BT|68|23.2",
            }, righe.Select(r => string.Join("|", r)));
        }

        [Fact]
        public void InfoConnectorKeepsOneEntryPerUserAndProgId()
        {
            // For a user who is not integrated, the call returns true and writes a file with no
            // Connector entry.
            Assert.True(Helper.SetInfoConnector(Utente("MED02", false), Connettore, "Servizi SAU"));
            Assert.Empty(Connettori());

            Helper.SetInfoConnector(Utente("MED01", true), Connettore, "Servizi SAU");
            Helper.SetInfoConnector(Utente("MED01", true), "altro.Connettore", "Altro");
            // Entries are keyed by user and ProgId. A second ProgId adds a second entry. Calling
            // again for the same pair with integration off turns that entry off and keeps its
            // first name, not Ignorato.
            Helper.SetInfoConnector(Utente("MED01", false), Connettore, "Ignorato");

            Assert.Equal(new[] { "off|Servizi SAU|MED01|" + Connettore, "on|Altro|MED01|altro.Connettore" },
                Connettori().Select(c => c.Attribute("status").Value + "|" + c.Attribute("name").Value + "|" + c.Attribute("user").Value + "|" + c.Element("ProgId").Value));

            File.WriteAllText(Path.Combine(Dir, "Profim2000", "InfoConnector.xml"), "<Root/>");
            // With the file reduced to an empty Root element, the call returns false.
            Assert.False(Helper.SetInfoConnector(Utente("MED01", true), Connettore, "Servizi SAU"));
        }
    }
}
