using System;
using System.IO;
using ELBERIA;
using Microsoft.Win32;
using valvivex.Integra.DAL.JALNENOR;

namespace JALNENOR.Tests
{
    /// <summary>
    /// Starts the SQL Server stand-in in-process on a free port with the archive's schema, writes this
    /// machine's connection, parameters and holder files and the registry values that name them
    /// (HKLM under the MONO_REGISTRY_PATH that JALNENOR.Tests.runsettings gives), and the holder and user records
    /// the connection reads. Utils.oGB and Global.GB are the same object, as in the host.
    /// </summary>
    public sealed class ArchivioFixture : IDisposable
    {
        /// <summary>
        /// Registry path under which the program looks up its current connection, parameters,
        /// holder and logged user.
        /// </summary>
        const string Registro = "HKEY_LOCAL_MACHINE\\SOFTWARE\\VALVIVEX\\JALNENOR\\Config";
        readonly SqlServerStandIn.Server server;
        /// <summary>
        /// The "N" format gives 32 hex digits with no hyphens, so each fixture instance gets its
        /// own folder.
        /// </summary>
        public readonly string Cartella = Path.Combine(Path.GetTempPath(), "jalnenor-tests-" + Guid.NewGuid().ToString("N"));
        public readonly string FileConnessione;

        public ArchivioFixture()
        {
            Directory.CreateDirectory(Cartella);
            string schema = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema");
            // The server keeps its data under Cartella, so deleting that folder in Dispose also
            // drops the databases.
            server = new SqlServerStandIn.Server(Path.Combine(Cartella, "dati"));
            server.Load("assistiti", Path.Combine(schema, "assistiti.sql"));
            server.Load("prontuario", Path.Combine(schema, "prontuario.sql"));
            // Port 0 is passed here, and the connection below uses the port read back from
            // server.Port rather than a fixed number.
            server.Start(0);

            Utils.oGB = new Data_Global();
            Global.GB = Utils.oGB;
            // Init runs before obj_Titolare is assigned and before Global.obj_Parametri is saved,
            // so those objects are written as they stand after initialisation.
            Utils.oGB.Init();
            Utils.oGB.obj_Titolare = new Data_Titolare();
            FileConnessione = Path.Combine(Cartella, "predefinita.connessione.xml");
            var conn = new Data_Connessione();
            conn.DataSource_Assistiti = conn.DataSource_Tabelle = "127.0.0.1," + server.Port;
            conn.InitialCatalog_Assistiti = "assistiti";
            conn.InitialCatalog_Tabelle = "prontuario";
            conn.UserId_Assistiti = conn.UserId_Tabelle = "sa";
            conn.Password_Assistiti = conn.Password_Tabelle = "standin";
            conn.Save(FileConnessione);
            Global.obj_Parametri.Save(Path.Combine(Cartella, "predefiniti.parametri.xml"));
            Utils.oGB.obj_Titolare.Save(Path.Combine(Cartella, "predefinito.titolare.xml"));
            Guid utente = Guid.NewGuid();
            Registry.SetValue(Registro, "current_connection", FileConnessione);
            Registry.SetValue(Registro, "parametri", Path.Combine(Cartella, "predefiniti.parametri.xml"));
            Registry.SetValue(Registro, "titolare", Path.Combine(Cartella, "predefinito.titolare.xml"));
            // With db_rete empty, the connection tests expect Parametri.Rete to read "N".
            Registry.SetValue(Registro, "db_rete", "");
            // The same GUID becomes the rowguid of the user row inserted below, which is how
            // ConnectCurrentDb finds a logged user (DAL1 expects its rc to be "OK").
            Registry.SetValue(Registro, "utenteLoggato", utente.ToString());

            var db = new SQL(ref Utils.oGB);
            db.setConnection(conn, SQL.enConnectionType.assistiti);
            // open reports through its return string: only "OK" counts as success.
            string aperto = db.open();
            // Any other text is raised as the exception message, so a failed setup stops the whole
            // test class at once.
            if (aperto != "OK") throw new InvalidOperationException(aperto);
            new Record_Titolare().ReadByTipo("timbro", ref db, true);
            new Record_Utenti { rowguid = utente, utente = "medico", cognome = "Bianchi", codice_fiscale = "BNCMRA60A01F205Z" }.Insert(ref db);
            // The connection is closed here, and each test reopens its own through
            // Utils.ConnectCurrentDb.
            db.close();
        }

        public void Dispose()
        {
            server.Stop();
            // The IOException is swallowed so that a file still held open does not fail teardown.
            try { Directory.Delete(Cartella, true); } catch (IOException) { }
        }
    }
}
