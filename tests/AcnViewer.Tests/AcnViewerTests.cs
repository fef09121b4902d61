/*
 * Exercises the viewer control and RetrieveData against the fixture's SQL CE file and group
 * server. xUnit builds a new instance for every test, so the constructor resets the process-wide
 * Context to the local file and user MedicoA each time. Tests that switch to group mode, clear the
 * user or import settings rely on that reset instead of restoring state themselves. Expected rows
 * and labels follow the fixture's seeded codes.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using AcnViewerControl;
using Xunit;

namespace AcnViewer.Tests
{
    // One class: the control keeps its user and settings process-wide (Context).
    public class AcnViewerTests : IClassFixture<AcnViewerFixture>
    {
        readonly AcnViewerFixture f;

        /// <summary>
        /// Running before each test, this undoes the group mode, null user or imported settings
        /// left in Context by an earlier test.
        /// </summary>
        public AcnViewerTests(AcnViewerFixture fixture)
        {
            f = fixture;
            // postazione singola on the fixture's file; the group server is named too
            Context.Database.UpdateDatabaseConfig("0", f.ServerName, f.Sdf);
            Context.User.Id = AcnViewerFixture.MedicoA;
        }

        /// <summary>
        /// Sorting makes comparisons independent of the order in which a query returns rows.
        /// </summary>
        static string[] Ids(DataTable t) { return t.Rows.Cast<DataRow>().Select(r => r["Identificativo"].ToString()).OrderBy(s => s).ToArray(); }

        [Fact] // VIEW-1
        public void SetUserListsTheUsersDocumentsAndAcnadminSeesAll()
        {
            // A fresh control per user. Find with true searches nested child controls for the grid
            // by name.
            Func<string, DataGridView> list = user =>
            {
                var viewer = new AcnViewerControl.AcnViewerControl();
                viewer.SetUser(user);
                return (DataGridView)viewer.Controls.Find("dataGridViewDocs", true)[0];
            };
            // An ordinary user sees only the documents they authored, with the author column
            // hidden. AcnAdmin sees all four rows with that column shown.
            var grid = list(AcnViewerFixture.MedicoA);
            Assert.Equal(new[] { "ACN-1", "ACN-2" }, Ids((DataTable)grid.DataSource));
            Assert.False(grid.Columns["Autore"].Visible);

            grid = list("AcnAdmin");
            Assert.Equal(new[] { "ACN-1", "ACN-2", "ACN-3", "ACN-4" }, Ids((DataTable)grid.DataSource));
            Assert.True(grid.Columns["Autore"].Visible);
        }

        [Fact] // VIEW-1, group mode
        public void ListsTheGroupArchiveOnTheSqlServerNamedInTheSettings()
        {
            Context.Database.UpdateDatabaseConfig("1", f.ServerName, f.Sdf);
            Assert.False(Context.Database.IsSqlCE);
            DataTable t = new RetrieveData().GetDocuments("50", null, null, null, null, null);
            Assert.Equal(new[] { "GRP-1" }, Ids(t));
            Assert.Equal("Non confermato", t.Rows[0]["Stato"]);
            Assert.Equal("Certificato gia' trasmesso", new RetrieveData().GetDocumentMetadataError("GRP-1"));
        }

        [Fact]
        public void FiltersCompareWithTheShownLabelsAndPatientText()
        {
            // With no user, no author filter applies and all four local rows come back. Stato maps
            // 1, 2, 6 and 9 to Inviato, Fallito, Da confermare and "???". Tipo leaves ALTRO as
            // stored. Paziente is surname, name, two spaces and the fiscal code in brackets.
            Context.User.Id = null;
            var r = new RetrieveData();
            DataTable all = r.GetDocuments(null, null, null, null, null, null);
            Assert.Equal(new[] { "Inviato", "Fallito", "Da confermare", "???" }, all.Rows.Cast<DataRow>().OrderBy(x => x["Identificativo"]).Select(x => x["Stato"]).ToArray());
            Assert.Equal(new[] { "Prescrizione Farmaceutica", "Prescrizione Specialistica", "Certificato INPS", "ALTRO" }, all.Rows.Cast<DataRow>().OrderBy(x => x["Identificativo"]).Select(x => x["Tipo"]).ToArray());
            Assert.Equal("ROSSI MARIO  (RSSMRA50A01H501Q)", all.Rows.Cast<DataRow>().Single(x => (string)x["Identificativo"] == "ACN-1")["Paziente"]);

            // Status and type filters take the shown labels. "rossi" matches surnames regardless
            // of case. The last argument matches metadata values, here ACN-1's protocol number.
            // Filters combine, so Inviato with Certificato INPS finds nothing. A first argument of
            // "2" yields two rows of the four.
            Assert.Equal(new[] { "ACN-3" }, Ids(r.GetDocuments(null, null, "Da confermare", null, null, null)));
            Assert.Equal(new[] { "ACN-3" }, Ids(r.GetDocuments(null, null, null, "Certificato INPS", null, null)));
            Assert.Equal(new[] { "ACN-1", "ACN-3" }, Ids(r.GetDocuments(null, null, null, null, "rossi", null)));
            Assert.Equal(new[] { "ACN-1" }, Ids(r.GetDocuments(null, null, null, null, "rossi", "120000000001")));
            Assert.Equal(new[] { "ACN-2" }, Ids(r.GetDocuments(null, "ACN-2", null, null, null, null)));
            Assert.Equal(2, r.GetDocuments("2", null, null, null, null, null).Rows.Count);
            Assert.Empty(Ids(r.GetDocuments(null, null, "Inviato", "Certificato INPS", null, null)));
        }

        [Fact] // VIEW-2
        public void RendersADocumentThroughTheEmbeddedStylesheets()
        {
            // Loads ACN-1's blob as XML and applies the stylesheet embedded as
            // AcnViewerControl.Modelli.<name>.xslt, turning 20261201091500 into 01/12/2026
            // 09:15:00 and 19500101 into 01/01/1950.
            Func<string, string> render = name => AcnViewerControl.AcnViewerControl.GetDocumentHtmlString(
                XmlReader.Create(new StringReader(new RetrieveData().GetDocumentBlob("ACN-1"))),
                typeof(AcnViewerControl.AcnViewerControl).Assembly.GetManifestResourceStream("AcnViewerControl.Modelli." + name + ".xslt"));

            string html = render("RicettaToHtml");
            Assert.StartsWith("<html>", html);
            Assert.Contains("<td>NRE</td><td>1200A4000101</td>", html);
            Assert.Contains("<td>DataCompilazione</td><td>01/12/2026 09:15:00</td>", html);
            Assert.Contains("<td>DataNascita</td><td>01/01/1950</td>", html);
            Assert.Contains("<h3>Ricevuta certificato INPS</h3>", render("RicevutaInpsToHtml"));
            // ACN-2 has no blob row, so GetDocumentBlob returns null.
            Assert.Null(new RetrieveData().GetDocumentBlob("ACN-2"));
        }

        [Fact] // VIEW-3
        public void ImportsTheDatabaseSettingsOfAcn2009ByTheirTypeCode()
        {
            // Deleting the viewer's own config before each InitDatabaseConfig makes it import from
            // the ACN2009 user settings. dbType 1 takes serverName with an empty CE path, while
            // dbType 0 yields the fixture's Sdf path with backslashes.
            string config = Path.Combine(f.Root, "VALVIVEX", "ACN2009Viewer", "ACN2009Viewer.xml");
            string settings = Path.Combine(f.Root, "VALVIVEX", "Integra", "ACN2009", "M", "IntegraUserSettings.xml");
            Directory.CreateDirectory(Path.GetDirectoryName(settings));
            try
            {
                File.WriteAllText(settings, "<Settings><dbType value=\"1\"/><serverName value=\"SRV01\"/></Settings>");
                File.Delete(config);
                AcnViewerControl.AcnViewerControl.InitDatabaseConfig();
                Assert.False(Context.Database.IsSqlCE);
                Assert.Equal("SRV01", Context.Database.SqlServerName);
                Assert.Equal("", Context.Database.SqlCEPath);
                Assert.True(AcnViewerConfig.IsConfigured());

                File.WriteAllText(settings, "<Settings><dbType value=\"0\"/></Settings>");
                File.Delete(config);
                AcnViewerControl.AcnViewerControl.InitDatabaseConfig();
                Assert.True(Context.Database.IsSqlCE);
                Assert.Equal(f.Sdf, Context.Database.SqlCEPath.Replace('\\', '/'));

                // a known type without the field it needs is not configured
                Context.Database.UpdateDatabaseConfig("1", null, f.Sdf);
                Assert.False(AcnViewerConfig.IsConfigured());
            }
            finally
            {
                // Removing the settings file keeps later InitDatabaseConfig calls from importing
                // these values.
                File.Delete(settings);
            }
        }

        [Fact] // VIEW-4
        public void ReturnsTheSendOrCancelErrorOfADocument()
        {
            var r = new RetrieveData();
            // Both the send error and the cancel error metadata are returned. ACN-1 has only a
            // protocol number, so it gives null.
            Assert.Equal("Codice prestazione non valido", r.GetDocumentMetadataError("ACN-2"));
            Assert.Equal("Annullamento rifiutato", r.GetDocumentMetadataError("ACN-3"));
            Assert.Null(r.GetDocumentMetadataError("ACN-1"));
        }
    }
}
