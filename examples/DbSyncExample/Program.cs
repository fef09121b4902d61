// Esempio di valvivex.Support.DbSync: consegna a SyncDB il modello LINQ to SQL (Model.cs, in questo
// stesso assembly) e allinea un database nuovo e uno esistente, in modalita' Compact35 (file .sdf,
// stand-in di stubs/SqlServerCe) e SqlServer (stand-in di stubs/SqlServer, avviato qui).
//   mono DbSyncExample.exe
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Data.SqlServerCe;
using System.IO;
using valvivex.Support.DbSync;

namespace DbSyncExample
{
    static class Program
    {
        /// <summary>
        /// Model is the path of the running assembly itself, so SyncDB reads both model versions
        /// from the same file, and the type name passed with it picks which version drives the
        /// schema.
        /// </summary>
        static readonly string Model = typeof(Program).Assembly.Location;

        static int Main()
        {
            // The work folder is deleted recursively first so each run starts with no .sdf files
            // or server data left over, and the new database really is new.
            string work = Path.Combine(Path.GetTempPath(), "dbsync-example");
            if (Directory.Exists(work)) Directory.Delete(work, true);
            Directory.CreateDirectory(work);

            Console.WriteLine("=== Compact35 ===");
            string nuovo = "Data Source=" + Path.Combine(work, "nuovo.sdf");
            // The existing database's name comes from the version: for "V1" the lambda gives
            // esistenteV1.sdf in the work folder, and open turns any of these strings into a
            // SqlCeConnection.
            Run(DbMode.Compact35, nuovo, v => "Data Source=" + Path.Combine(work, "esistente" + v + ".sdf"), cs => new SqlCeConnection(cs), "V1");

            Console.WriteLine();
            Console.WriteLine("=== SqlServer ===");
            var server = new SqlServerStandIn.Server(Path.Combine(work, "sqlserver"));
            server.Start(0);
            try
            {
                // The login string ends with Initial Catalog=, so appending a name completes it,
                // e.g. AmbulatorioEsistente plus V1; the port is read from the server started
                // above.
                string login = "Data Source=127.0.0.1," + server.Port + ";User Id=sa;Password=YOUR_PASSWORD;Initial Catalog=";
                Run(DbMode.SqlServer, login + "AmbulatorioNuovo", v => login + "AmbulatorioEsistente" + v, cs => new SqlConnection(cs), "V1");
            }
            finally
            {
                server.Stop();
            }
            return 0;
        }

        /// <summary>
        /// A database created straight from V2 comes first, then one existing database per name in
        /// versioni, built from that version and then aligned; with no names only the new database
        /// runs.
        /// </summary>
        static void Run(DbMode mode, string nuovo, Func<string, string> esistenti, Func<string, IDbConnection> open, params string[] versioni)
        {
            Step("database nuovo, modello V2: " + nuovo, () =>
            {
                new SyncDB(Model, "DbSyncExample.V2.Ambulatorio", nuovo, mode).Execute();
                PrintSchema(mode, open(nuovo));
            });
            foreach (var v in versioni) Allinea(mode, v, esistenti(v), open);
        }

        static void Allinea(DbMode mode, string versione, string esistente, Func<string, IDbConnection> open)
        {
            // If building the older database or inserting its rows fails, the method returns and
            // no alignment is attempted on that database.
            if (!Step("database esistente, creato dal modello " + versione + " con due pazienti: " + esistente, () =>
            {
                new SyncDB(Model, "DbSyncExample." + versione + ".Ambulatorio", esistente, mode).Execute();
                using (var c = open(esistente))
                {
                    c.Open();
                    // Only Id, Cognome and Nome are set, columns present in both model versions,
                    // so the same rows stay valid after the upgrade.
                    Exec(c, "INSERT INTO Pazienti (Id, Cognome, Nome) VALUES (@p0, @p1, @p2)", 1, "ROSSI", "MARIO");
                    Exec(c, "INSERT INTO Pazienti (Id, Cognome, Nome) VALUES (@p0, @p1, @p2)", 2, "BIANCHI", "ANNA");
                }
                PrintSchema(mode, open(esistente));
            })) return;

            // This step aligns the same database to V2 and then uses the Visite table, so a
            // missing table or column shows up as this step's failure.
            if (!Step("allineato al modello V2:", () =>
            {
                new SyncDB(Model, "DbSyncExample.V2.Ambulatorio", esistente, mode).Execute();
                PrintSchema(mode, open(esistente));
                using (var c = open(esistente))
                {
                    c.Open();
                    Exec(c, "INSERT INTO Visite (Id, PazienteId, Data, Note) VALUES (@p0, @p1, @p2, @p3)", 1, 2, new DateTime(2026, 12, 10, 9, 0, 0), "controllo");
                    // The left outer join keeps patients without visits: patient 1 has none, so
                    // its Data and Note come back as NULL through Rows.
                    Console.WriteLine("   righe: " + string.Join("; ", Rows(c, "SELECT p.Cognome, p.Nome, v.Data, v.Note FROM Pazienti p LEFT OUTER JOIN Visite v ON v.PazienteId = p.Id")));
                    try
                    {
                        // Patient 99 has no row in Pazienti, so this insert shows whether the
                        // synced schema enforces the key; either outcome is printed and the step
                        // continues.
                        Exec(c, "INSERT INTO Visite (Id, PazienteId, Data, Note) VALUES (@p0, @p1, @p2, @p3)", 2, 99, new DateTime(2026, 12, 10, 10, 0, 0), "paziente inesistente");
                        Console.WriteLine("   visita del paziente 99: inserita (la chiave esterna non e' applicata)");
                    }
                    catch (Exception ex) { Console.WriteLine("   visita del paziente 99 rifiutata dalla chiave esterna: " + ex.Message.Split('\n')[0]); }
                }
            }))
            {
                Console.WriteLine("   schema a quel punto:");
                PrintSchema(mode, open(esistente));
                return;
            }

            Step("di nuovo con il modello V2 (niente da cambiare):", () =>
            {
                new SyncDB(Model, "DbSyncExample.V2.Ambulatorio", esistente, mode).Execute();
                PrintSchema(mode, open(esistente));
            });
        }

        /// <summary>Runs one step; a failure is printed with where it stopped, and the next steps of
        /// that database are skipped.</summary>
        static bool Step(string title, Action step)
        {
            Console.WriteLine("-- " + title);
            try { step(); return true; }
            catch (Exception ex)
            {
                // Only the first line of the message, and of an inner exception's message when
                // there is one, is printed, keeping each failure on one line.
                Console.WriteLine("   fermo: " + ex.GetType().Name + ": " + ex.Message.Split('\n')[0] + (ex.InnerException != null ? " (" + ex.InnerException.Message.Split('\n')[0] + ")" : ""));
                return false;
            }
        }

        /// <summary>
        /// PrintSchema disposes the connection it receives, so callers pass a fresh open(...) each
        /// time. A row Pazienti|Id|int|NO becomes "Id int not null" under Pazienti; the sorted,
        /// case-insensitive dictionary prints tables alphabetically.
        /// </summary>
        static void PrintSchema(DbMode mode, IDbConnection c)
        {
            using (c)
            {
                c.Open();
                var cols = new SortedDictionary<string, List<string>>(StringComparer.OrdinalIgnoreCase);
                foreach (var r in Rows(c, "SELECT TABLE_NAME, COLUMN_NAME, DATA_TYPE, IS_NULLABLE FROM INFORMATION_SCHEMA.COLUMNS ORDER BY TABLE_NAME, ORDINAL_POSITION"))
                {
                    var f = r.Split('|');
                    if (!cols.ContainsKey(f[0])) cols[f[0]] = new List<string>();
                    cols[f[0]].Add(f[1] + " " + f[2] + (f[3] == "NO" ? " not null" : ""));
                }
                foreach (var t in cols) Console.WriteLine("   " + t.Key + "(" + string.Join(", ", t.Value) + ")");
                // Compact35 lists foreign keys with both table names in
                // INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS; SQL Server joins sys.foreign_keys to
                // sys.objects twice to name the child and referenced tables.
                string fk = mode == DbMode.Compact35
                    ? "SELECT CONSTRAINT_NAME, CONSTRAINT_TABLE_NAME, UNIQUE_CONSTRAINT_TABLE_NAME FROM INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS"
                    : "SELECT f.name, p.name, r.name FROM sys.foreign_keys f JOIN sys.objects p ON p.object_id = f.parent_object_id JOIN sys.objects r ON r.object_id = f.referenced_object_id";
                List<string> keys;
                try { keys = Rows(c, fk); }
                catch (Exception ex) { Console.WriteLine("   chiavi esterne non leggibili: " + ex.Message.Split('\n')[0]); return; }
                foreach (var r in keys) { var f = r.Split('|'); Console.WriteLine("   chiave esterna " + f[0] + ": " + f[1] + " -> " + f[2]); }
            }
        }

        static void Exec(IDbConnection c, string sql, params object[] values)
        {
            var cmd = c.CreateCommand();
            cmd.CommandText = sql;
            for (int i = 0; i < values.Length; i++)
            {
                var p = cmd.CreateParameter();
                p.ParameterName = "@p" + i;
                p.Value = values[i];
                cmd.Parameters.Add(p);
            }
            cmd.ExecuteNonQuery();
        }

        /// <summary>
        /// Each record becomes one string of fields joined by |: NULL for a database null, a
        /// DateTime as yyyy-MM-dd HH:mm, anything else through ToString; e.g. id 2 with a null note
        /// gives "2|NULL".
        /// </summary>
        static List<string> Rows(IDbConnection c, string sql)
        {
            var r = new List<string>();
            var cmd = c.CreateCommand();
            cmd.CommandText = sql;
            using (var rd = cmd.ExecuteReader())
                while (rd.Read())
                {
                    var f = new string[rd.FieldCount];
                    for (int i = 0; i < f.Length; i++) f[i] = rd.IsDBNull(i) ? "NULL" : rd.GetValue(i) is DateTime ? ((DateTime)rd.GetValue(i)).ToString("yyyy-MM-dd HH:mm") : rd.GetValue(i).ToString();
                    r.Add(string.Join("|", f));
                }
            return r;
        }
    }
}
