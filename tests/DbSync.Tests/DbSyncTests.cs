/*
 * Tests SyncDB, which creates or aligns a SQL Server Compact 3.5 or SQL Server database to the
 * tables and associations that a LINQ to SQL DataContext maps. The nested namespaces hold
 * successive versions of the same Ospedale schema. A typical test runs SyncDB with one version,
 * inserts rows with plain SQL, then runs it with a later version. It then checks columns, rows and
 * foreign keys through INFORMATION_SCHEMA or sys.foreign_keys. Each test instance works in its own
 * temporary folder, which is deleted with its contents on Dispose. ScriptHelper.Column is also
 * tested directly against mapped metadata.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Data.Linq;
using System.Data.Linq.Mapping;
using System.Data.SqlServerCe;
using System.IO;
using System.Linq;
using valvivex.Support.DbSync;
using Xunit;

namespace DbSync.Tests
{
    // Old schema: Reparti(Id, Nome, Piano) with no Medici table.
    namespace V1
    {
        public class Ospedale : DataContext
        {
            public Ospedale(IDbConnection c) : base(c) { }
            public Table<Reparto> Reparti { get { return GetTable<Reparto>(); } }
        }

        [Table(Name = "Reparti")]
        public class Reparto
        {
            [Column(IsPrimaryKey = true)] public int Id;
            [Column] public string Nome;
            [Column] public string Piano;
        }
    }

    // V1 with a NOT NULL column more on Reparti.
    namespace V1Letti
    {
        public class Ospedale : DataContext
        {
            public Ospedale(IDbConnection c) : base(c) { }
            public Table<Reparto> Reparti { get { return GetTable<Reparto>(); } }
        }

        [Table(Name = "Reparti")]
        public class Reparto
        {
            [Column(IsPrimaryKey = true)] public int Id;
            [Column] public string Nome;
            [Column] public string Piano;
            [Column] public int Letti;
        }
    }

    // New schema: Reparti loses Piano and gains Posti; Medici references Reparti.
    namespace V2
    {
        public class Ospedale : DataContext
        {
            public Ospedale(IDbConnection c) : base(c) { }
            public Table<Reparto> Reparti { get { return GetTable<Reparto>(); } }
            public Table<Medico> Medici { get { return GetTable<Medico>(); } }
        }

        [Table(Name = "Reparti")]
        public class Reparto
        {
            [Column(IsPrimaryKey = true)] public int Id;
            [Column] public string Nome;
            [Column] public int? Posti;
            private EntitySet<Medico> _medici = new EntitySet<Medico>();
            /// <summary>
            /// The association Name is the constraint name SyncDB is expected to create, and to
            /// find again on later runs, as the FK_Medici_Reparti assertions show.
            /// </summary>
            [Association(Name = "FK_Medici_Reparti", Storage = "_medici", ThisKey = "Id", OtherKey = "RepartoId")]
            public EntitySet<Medico> Medici { get { return _medici; } set { _medici.Assign(value); } }
        }

        [Table(Name = "Medici")]
        public class Medico
        {
            [Column(IsPrimaryKey = true)] public int Id;
            [Column] public int RepartoId;
            /// <summary>
            /// DbType overrides the type derived from the CLR type, giving NVarChar(16) instead of
            /// the nvarchar(4000) a plain string gets.
            /// </summary>
            [Column(DbType = "NVarChar(16)")] public string CodiceFiscale;
            [Column] public bool Attivo;
            [Column] public DateTime? Assunzione;
            [Column] public decimal Stipendio;
            [Column] public Guid Chiave;
            [Column] public long Matricola;
            private EntityRef<Reparto> _reparto;
            /// <summary>
            /// IsForeignKey marks the Medico side as the dependent one, which matches the
            /// constraint being reported under the Medici table.
            /// </summary>
            [Association(Name = "FK_Medici_Reparti", Storage = "_reparto", ThisKey = "RepartoId", OtherKey = "Id", IsForeignKey = true)]
            public Reparto Reparto { get { return _reparto.Entity; } set { _reparto.Entity = value; } }
        }
    }

    // Medici without its foreign key, as a database built before the association existed.
    namespace V1b
    {
        public class Ospedale : DataContext
        {
            public Ospedale(SqlCeConnection c) : base(c) { }
            public Table<V2.Reparto> Reparti { get { return GetTable<V2.Reparto>(); } }
            public Table<Medico> Medici { get { return GetTable<Medico>(); } }
        }

        [Table(Name = "Medici")]
        public class Medico
        {
            [Column(IsPrimaryKey = true)] public int Id;
            [Column] public int RepartoId;
            [Column(DbType = "NVarChar(16)")] public string CodiceFiscale;
            [Column] public bool Attivo;
            [Column] public DateTime? Assunzione;
            [Column] public decimal Stipendio;
            [Column] public Guid Chiave;
            [Column] public long Matricola;
        }
    }

    // V2's association without names: each side is mapped under its member's name.
    namespace V2Anonima
    {
        public class Ospedale : DataContext
        {
            public Ospedale(IDbConnection c) : base(c) { }
            public Table<Reparto> Reparti { get { return GetTable<Reparto>(); } }
            public Table<Medico> Medici { get { return GetTable<Medico>(); } }
        }

        [Table(Name = "Reparti")]
        public class Reparto
        {
            [Column(IsPrimaryKey = true)] public int Id;
            private EntitySet<Medico> _medici = new EntitySet<Medico>();
            /// <summary>
            /// With no Name given, the tests expect the constraint to be called Medici, after the
            /// member, and a repeated run to find it under that name rather than add a second one.
            /// </summary>
            [Association(Storage = "_medici", ThisKey = "Id", OtherKey = "RepartoId")]
            public EntitySet<Medico> Medici { get { return _medici; } set { _medici.Assign(value); } }
        }

        [Table(Name = "Medici")]
        public class Medico
        {
            [Column(IsPrimaryKey = true)] public int Id;
            [Column] public int RepartoId;
            private EntityRef<Reparto> _reparto;
            [Association(Storage = "_reparto", ThisKey = "RepartoId", OtherKey = "Id", IsForeignKey = true)]
            public Reparto Reparto { get { return _reparto.Entity; } set { _reparto.Entity = value; } }
        }
    }

    /// <summary>
    /// Gives ScriptHelper.Column a byte[] member, a type it rejects.
    /// </summary>
    [Table(Name = "Documenti")]
    public class Documento
    {
        [Column(IsPrimaryKey = true)] public int Id;
        [Column] public byte[] Firma;
    }

    public class DbSyncTests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance of the class for every test, so each test gets its own
        /// folder and no two tests share an .sdf file.
        /// </summary>
        readonly string dir = Path.Combine(Path.GetTempPath(), "dbsync-tests-" + Guid.NewGuid().ToString("N"));

        public DbSyncTests() { Directory.CreateDirectory(dir); }
        public void Dispose() { Directory.Delete(dir, true); }

        /// <summary>
        /// Query recognizes a Compact connection string by its trailing .sdf, so every Compact
        /// string must be built here.
        /// </summary>
        string Sdf(string name) { return "Data Source=" + Path.Combine(dir, name + ".sdf"); }

        static List<string> Query(string cs, string sql, params object[] values)
        {
            var r = new List<string>();
            using (var c = cs.EndsWith(".sdf") ? new SqlCeConnection(cs) : (DbConnection)new SqlConnection(cs))
            {
                c.Open();
                var cmd = c.CreateCommand(); cmd.CommandText = sql;
                for (int i = 0; i < values.Length; i++) { var p = cmd.CreateParameter(); p.ParameterName = "@p" + i; p.Value = values[i]; cmd.Parameters.Add(p); }
                using (var rd = cmd.ExecuteReader())
                    while (rd.Read()) r.Add(string.Join("|", Enumerable.Range(0, rd.FieldCount).Select(i => Convert.ToString(rd.GetValue(i)))));
            }
            return r;
        }

        static string Columns(string cs, string table)
        {
            // Returns column names in ordinal order joined by commas, for example Id,Nome,Posti.
            return string.Join(",", Query(cs, "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @p0 ORDER BY ORDINAL_POSITION", table));
        }

        static string ForeignKeys(string cs)
        {
            // Returns each constraint as name|table, joined by commas; an empty string means there
            // is no constraint. CONSTRAINT_TABLE_NAME belongs to the Compact view, which is why
            // the SQL Server tests read sys.foreign_keys instead.
            return string.Join(",", Query(cs, "SELECT CONSTRAINT_NAME, CONSTRAINT_TABLE_NAME FROM INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS"));
        }

        [Fact] // SYNC-1
        public void CreatesAMissingCompactDatabaseFromTheContext()
        {
            string cs = Sdf("nuovo");
            // The .sdf file does not exist yet, so SyncDB must create the database and every
            // mapped table.
            new SyncDB(new V2.Ospedale(new SqlCeConnection(cs)), DbMode.Compact35).Execute();

            Assert.Equal("Id,Nome,Posti", Columns(cs, "Reparti"));
            Assert.Equal("Id,RepartoId,CodiceFiscale,Attivo,Assunzione,Stipendio,Chiave,Matricola", Columns(cs, "Medici"));
            Assert.Equal("FK_Medici_Reparti|Medici", ForeignKeys(cs));
        }

        [Fact] // SYNC-1 in SqlServer mode: SqlClient, and the constraint found again through sys.foreign_keys
        public void CreatesAMissingSqlServerDatabaseAndFindsItsForeignKeyOnTheNextRun()
        {
            var server = new SqlServerStandIn.Server(Path.Combine(dir, "sqlserver"));
            // The server keeps its files under the test folder, and its port is read back from
            // Port once it has started.
            server.Start(0);
            try
            {
                // Pooling=false makes every Close end the physical connection, so no connection
                // stays open when the server stops.
                string cs = "Data Source=127.0.0.1," + server.Port + ";User Id=sa;Password=x;Pooling=false;Initial Catalog=Ospedale";
                new SyncDB(new V2.Ospedale(new SqlConnection(cs)), DbMode.SqlServer).Execute();
                // A second run must find the constraint the first run made instead of adding it
                // again, as the single row from sys.foreign_keys confirms.
                new SyncDB(new V2.Ospedale(new SqlConnection(cs)), DbMode.SqlServer).Execute();

                Assert.Equal("Id,RepartoId,CodiceFiscale,Attivo,Assunzione,Stipendio,Chiave,Matricola", Columns(cs, "Medici"));
                Assert.Equal(new[] { "FK_Medici_Reparti|Medici|Reparti" }, Query(cs, "SELECT f.name, p.name, r.name FROM sys.foreign_keys f JOIN sys.objects p ON p.object_id = f.parent_object_id JOIN sys.objects r ON r.object_id = f.referenced_object_id"));
                // No Reparti row has Id 99, so the server must reject this insert with a
                // SqlException whose Number is checked.
                Assert.Equal(547, Assert.Throws<SqlException>(() => Query(cs, "INSERT INTO Medici (Id, RepartoId, Attivo, Stipendio, Chiave, Matricola) VALUES (1, 99, 1, 0, @p0, 7)", Guid.NewGuid())).Number);
            }
            finally { server.Stop(); }
        }

        [Fact] // SYNC-2
        public void AlignsAnExistingCompactDatabaseAndKeepsItsRows()
        {
            string cs = Sdf("esistente");
            new SyncDB(new V1.Ospedale(new SqlCeConnection(cs)), DbMode.Compact35).Execute();
            // A row is stored under the V1 schema so the upgrade can be shown to keep it.
            Query(cs, "INSERT INTO Reparti (Id, Nome, Piano) VALUES (@p0, @p1, @p2)", 1, "Cardiologia", "2");

            // V2 drops Piano, adds the nullable Posti and creates Medici with its constraint,
            // while the existing row must survive.
            new SyncDB(new V2.Ospedale(new SqlCeConnection(cs)), DbMode.Compact35).Execute();

            Assert.Equal("Id,Nome,Posti", Columns(cs, "Reparti"));
            Assert.Equal("Id,RepartoId,CodiceFiscale,Attivo,Assunzione,Stipendio,Chiave,Matricola", Columns(cs, "Medici"));
            // The old row has no Posti value, so it reads back as 1|Cardiologia| with an empty
            // last field.
            Assert.Equal(new[] { "1|Cardiologia|" }, Query(cs, "SELECT * FROM Reparti"));
            // A second run finds the constraint by its name and adds nothing.
            new SyncDB(new V2.Ospedale(new SqlCeConnection(cs)), DbMode.Compact35).Execute();
            Assert.Equal("FK_Medici_Reparti|Medici", ForeignKeys(cs));
        }

        [Fact] // SYNC-2 in SqlServer mode: DbBuilder drops Piano on a connection that asks for MARS
        public void AlignsAnExistingSqlServerDatabaseDroppingAColumnOverMars()
        {
            var server = new SqlServerStandIn.Server(Path.Combine(dir, "sqlserver"));
            server.Start(0);
            try
            {
                string login = "Data Source=127.0.0.1," + server.Port + ";User Id=sa;Password=x;Pooling=false;";
                string cs = login + "MultipleActiveResultSets=True;Initial Catalog=Ospedale";
                new SyncDB(new V1.Ospedale(new SqlConnection(cs)), DbMode.SqlServer).Execute();
                Query(cs, "INSERT INTO Reparti (Id, Nome, Piano) VALUES (@p0, @p1, @p2)", 1, "Cardiologia", "2");

                new SyncDB(new V2.Ospedale(new SqlConnection(cs)), DbMode.SqlServer).Execute();
                Assert.Equal("Id,Nome,Posti", Columns(cs, "Reparti"));
                Assert.Equal("Id,RepartoId,CodiceFiscale,Attivo,Assunzione,Stipendio,Chiave,Matricola", Columns(cs, "Medici"));
                Assert.Equal(new[] { "1|Cardiologia|" }, Query(cs, "SELECT * FROM Reparti"));
                // Another V2 run must still leave exactly one constraint.
                new SyncDB(new V2.Ospedale(new SqlConnection(cs)), DbMode.SqlServer).Execute();
                Assert.Equal(new[] { "FK_Medici_Reparti|Medici|Reparti" }, Query(cs, "SELECT f.name, p.name, r.name FROM sys.foreign_keys f JOIN sys.objects p ON p.object_id = f.parent_object_id JOIN sys.objects r ON r.object_id = f.referenced_object_id"));
            }
            finally { server.Stop(); }
        }

        [Fact] // SYNC-2, Compact35: a NOT NULL column goes into an empty table (after its columns, before LINQ's key constraint), not into one with rows
        public void AddsANotNullColumnToAnEmptyCompactTableOnly()
        {
            // Two separate files: vuota gets the new column while Reparti is still empty, and
            // piena only after a row exists.
            string vuota = Sdf("vuota"), piena = Sdf("piena");
            new SyncDB(new V1.Ospedale(new SqlCeConnection(vuota)), DbMode.Compact35).Execute();
            // Letti is an int, so V1Letti adds it as NOT NULL to the existing Reparti table.
            new SyncDB(new V1Letti.Ospedale(new SqlCeConnection(vuota)), DbMode.Compact35).Execute();
            Assert.Equal("Id,Nome,Piano,Letti", Columns(vuota, "Reparti"));
            Assert.Equal(new[] { "NO" }, Query(vuota, "SELECT IS_NULLABLE FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'Reparti' AND COLUMN_NAME = 'Letti'"));
            Query(vuota, "INSERT INTO Reparti (Id, Nome, Letti) VALUES (1, 'Cardiologia', 12)");
            // Reusing Id 1 must fail, showing the primary key still holds after Letti was added.
            Assert.ThrowsAny<Exception>(() => Query(vuota, "INSERT INTO Reparti (Id, Nome, Letti) VALUES (1, 'Doppione', 3)"));

            new SyncDB(new V1.Ospedale(new SqlCeConnection(piena)), DbMode.Compact35).Execute();
            Query(piena, "INSERT INTO Reparti (Id, Nome) VALUES (1, 'Cardiologia')");
            // Once Reparti has a row, the V1Letti run must throw, and the table must keep its old
            // columns and its row.
            Assert.ThrowsAny<Exception>(() => new SyncDB(new V1Letti.Ospedale(new SqlCeConnection(piena)), DbMode.Compact35).Execute());
            Assert.Equal("Id,Nome,Piano", Columns(piena, "Reparti"));
            Assert.Equal(new[] { "1|Cardiologia|" }, Query(piena, "SELECT * FROM Reparti"));
        }

        [Fact]
        public void MapsClrTypesToColumnTypesUnlessTheMappingNamesOne()
        {
            // Builds the attribute mapping model for V2 without any connection, so Column is
            // checked on metadata alone.
            var model = new AttributeMappingSource().GetModel(typeof(V2.Ospedale));
            // Only persistent, non-association members are kept, which excludes the Reparto
            // reference.
            var columns = model.GetMetaType(typeof(V2.Medico)).DataMembers.Where(m => m.IsPersistent && !m.IsAssociation).Select(ScriptHelper.Column);
            // Non-nullable value types give NOT NULL, while nullable types and strings give NULL.
            // The key member adds PRIMARY KEY, and decimal maps to numeric with no precision.
            Assert.Equal(new[] {
                "Id int NOT NULL PRIMARY KEY", "RepartoId int NOT NULL", "CodiceFiscale NVarChar(16) NULL", "Attivo bit NOT NULL",
                "Assunzione datetime NULL", "Stipendio numeric NOT NULL", "Chiave uniqueidentifier NOT NULL", "Matricola bigint NOT NULL" }, columns);
            Assert.Equal("Nome nvarchar(4000) NULL", ScriptHelper.Column(model.GetMetaType(typeof(V2.Reparto)).DataMembers.Single(m => m.Name == "Nome")));

            var firma = model.GetMetaType(typeof(Documento)).DataMembers.Single(m => m.Name == "Firma");
            // byte[] has no mapping, so Column throws an ApplicationException whose message ends
            // with the type's full name.
            Assert.Equal("Tipo non gestito System.Byte[]", Assert.Throws<ApplicationException>(() => ScriptHelper.Column(firma)).Message);
        }

        [Fact]
        public void AddsForeignKeysThatHoldAndFailsOnRowsThatBreakThem()
        {
            string cs = Sdf("chiavi");
            // V1b creates Medici with no constraint, so a Medico row can point at a Reparto that
            // does not exist.
            new SyncDB(new V1b.Ospedale(new SqlCeConnection(cs)), DbMode.Compact35).Execute();
            Query(cs, "INSERT INTO Reparti (Id, Nome) VALUES (@p0, @p1)", 1, "Cardiologia");
            // RepartoId 99 matches no Reparti row, and this orphan row must stop the constraint
            // from being added.
            Query(cs, "INSERT INTO Medici (Id, RepartoId, Attivo, Stipendio, Chiave, Matricola) VALUES (@p0, @p1, 1, 0, @p2, 7)", 1, 99, Guid.NewGuid());

            // SyncDB fails with the ALTER TABLE statement it attempted as the message, and it
            // leaves no constraint behind.
            var ex = Assert.Throws<ApplicationException>(() => new SyncDB(new V2.Ospedale(new SqlCeConnection(cs)), DbMode.Compact35).Execute());
            Assert.Equal("ALTER TABLE Medici ADD CONSTRAINT FK_Medici_Reparti FOREIGN KEY (RepartoId) REFERENCES Reparti(Id)", ex.Message);
            Assert.Equal("", ForeignKeys(cs));

            // Once the orphan points at Reparto 1, the same run adds the constraint, and a later
            // insert with RepartoId 99 is rejected.
            Query(cs, "UPDATE Medici SET RepartoId = 1");
            new SyncDB(new V2.Ospedale(new SqlCeConnection(cs)), DbMode.Compact35).Execute();
            Assert.Equal("FK_Medici_Reparti|Medici", ForeignKeys(cs));
            Assert.ThrowsAny<Exception>(() => Query(cs, "INSERT INTO Medici (Id, RepartoId, Attivo, Stipendio, Chiave, Matricola) VALUES (2, 99, 1, 0, @p0, 8)", Guid.NewGuid()));

            // an association without names: the constraint is checked under the name it was added with
            string anonima = Sdf("anonima");
            // V1 first, then V2Anonima twice. The second V2Anonima run must find the constraint
            // the first one added, so only one constraint is listed, as Medici|Medici (name,
            // table).
            new SyncDB(new V1.Ospedale(new SqlCeConnection(anonima)), DbMode.Compact35).Execute();
            new SyncDB(new V2Anonima.Ospedale(new SqlCeConnection(anonima)), DbMode.Compact35).Execute();
            new SyncDB(new V2Anonima.Ospedale(new SqlCeConnection(anonima)), DbMode.Compact35).Execute();
            Assert.Equal("Medici|Medici", ForeignKeys(anonima));
        }
    }
}
