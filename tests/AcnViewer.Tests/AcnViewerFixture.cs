using System;
using System.Data;
using System.Data.SqlClient;
using System.Data.SqlServerCe;
using System.IO;
using System.Linq;
using System.Text;

namespace AcnViewer.Tests
{
    /// <summary>
    /// A private application-data folder (XDG_CONFIG_HOME) holding the ACN2009 file archive, and the
    /// SQL Server stand-in on a free port holding the group archive.
    /// </summary>
    public class AcnViewerFixture : IDisposable
    {
        /// <summary>
        /// MedicoA authors ACN-1, ACN-2 and GRP-1, and MedicoB authors ACN-3 and ACN-4, so per-user
        /// listings split two and two in the local file.
        /// </summary>
        public const string MedicoA = "VRDGPP60C10H501K", MedicoB = "NRELCU72D55F205J";
        /// <summary>
        /// Stored as ACN-1's blob; the rendering test looks for its NRE and its yyyyMMddHHmmss
        /// dates, reformatted, in the HTML.
        /// </summary>
        public const string Ricetta = "<Ricetta><NRE>1200A4000101</NRE><DataCompilazione>20261201091500</DataCompilazione><Assistito><Cognome>ROSSI</Cognome><DataNascita>19500101</DataNascita></Assistito></Ricetta>";
        /// <summary>
        /// A GUID-named folder per fixture instance keeps concurrent runs from sharing files or
        /// databases.
        /// </summary>
        public readonly string Root = Path.Combine(Path.GetTempPath(), "acnviewer-tests-" + Guid.NewGuid().ToString("N"));
        public readonly string Sdf;
        public readonly string ServerName;
        readonly SqlServerStandIn.Server server;

        public AcnViewerFixture()
        {
            // Must come before anything reads application data, so that every settings and
            // database path the viewer builds lands under Root.
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Root);
            string script = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ACN2009Db.sql");
            // Same folder layout that the settings-import test expects the viewer to derive, which
            // is why it compares SqlCEPath with this value.
            Sdf = Path.Combine(Root, "VALVIVEX", "Integra", "ACN2009", "ACN2009Db.sdf");
            Directory.CreateDirectory(Path.GetDirectoryName(Sdf));
            string cs = "Data Source=" + Sdf;
            new SqlCeEngine(cs).CreateDatabase();
            using (var c = new SqlCeConnection(cs))
            {
                c.Open();
                // Drops whole lines starting with "--", then splits on ';' and runs each non-blank
                // piece, so the script must not hold a semicolon except as a statement end.
                foreach (string stmt in string.Join("\n", File.ReadAllLines(script).Where(l => !l.TrimStart().StartsWith("--"))).Split(';').Where(s => s.Trim().Length > 0))
                    new SqlCeCommand(stmt, c).ExecuteNonQuery();
                // StatoSAC codes 1, 2, 6 and 9 and the metadata names are the inputs the label and
                // error tests check. ACN-4 has no patient and, with null metadata, no metadata
                // row.
                Insert(c, "ACN-1", "PRESCRIZIONEFARMACEUTICA", 1, MedicoA, "ROSSI", "MARIO", "RSSMRA50A01H501Q", "SACProtInvio", "120000000001");
                Insert(c, "ACN-2", "PRESCRIZIONESPECIALISTICA", 2, MedicoA, "BIANCHI", "ANNA", "BNCNNA68M41F205Z", "SACErrInvio", "Codice prestazione non valido");
                Insert(c, "ACN-3", "CERTIFICATOINPS", 6, MedicoB, "ROSSI", "LUCA", "RSSLCU80A01F205X", "SACErrAnnull", "Annullamento rifiutato");
                Insert(c, "ACN-4", "ALTRO", 9, MedicoB, null, null, null, null, null);
                Exec(c, "INSERT INTO DocumentBlobs (ContentId, Content) VALUES (@id, @content)", "ACN-1", Encoding.UTF8.GetBytes(Ricetta));
            }

            // Start(0) leaves the port choice to the server, and ServerName is built from the Port
            // it reports afterwards.
            server = new SqlServerStandIn.Server(Path.Combine(Root, "sqlserver"));
            server.Load("ACN2009Db", script);
            server.Start(0);
            ServerName = "127.0.0.1," + server.Port;
            using (var c = new SqlConnection("Data Source=" + ServerName + ";Initial Catalog=ACN2009Db;User Id=cgmop;Password=YOUR_PASSWORD"))
            {
                c.Open();
                // The group archive holds only this row, so a group-mode listing returns just
                // GRP-1.
                Insert(c, "GRP-1", "CERTIFICATOINPS", 7, MedicoA, "ESPOSITO", "LUCA", "SPSLCU77H05F839T", "SACErrAnnull", "Certificato gia' trasmesso");
            }
        }

        /// <summary>
        /// Every document gets the same creation time, with the author code used as data enterer
        /// too. A metadata row is written only when a metadata name is given.
        /// </summary>
        static void Insert(IDbConnection c, string id, string tipo, int stato, string autore, string cognome, string nome, string cf, string metadata, string value)
        {
            Exec(c, "INSERT INTO Documenti (IdDocumento, Tipo, StatoSAC, DataCreazione, CodiceFiscaleAutore, CodiceFiscaleDataEnterer, CognomePaziente, NomePaziente, CodiceFiscalePaziente) " +
                "VALUES (@id, @tipo, @stato, @data, @autore, @autore, @cognome, @nome, @cf)",
                id, tipo, stato, new DateTime(2026, 12, 1, 9, 0, 0), autore, cognome, nome, cf);
            if (metadata != null)
                Exec(c, "INSERT INTO DocumentMetadata (DocumentId, MetadataName, MetadataValue) VALUES (@id, @name, @value)", id, metadata, value);
        }

        static void Exec(IDbConnection c, string sql, params object[] values)
        {
            var cmd = c.CreateCommand();
            cmd.CommandText = sql;
            var names = System.Text.RegularExpressions.Regex.Matches(sql, @"@\w+").Cast<System.Text.RegularExpressions.Match>().Select(m => m.Value).Distinct().ToList();
            for (int i = 0; i < names.Count; i++)
            {
                var p = cmd.CreateParameter();
                p.ParameterName = names[i];
                p.Value = values[i] ?? DBNull.Value;
                cmd.Parameters.Add(p);
            }
            cmd.ExecuteNonQuery();
        }

        public void Dispose()
        {
            server.Stop();
            Directory.Delete(Root, true);
        }
    }
}
