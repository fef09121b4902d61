// Stand-in for the SQL Server instance (not SQL Server): listens on 127.0.0.1, answers each
// client's TDS messages on its own thread (with MARS, each of the connection's SMP sessions on its
// own thread, over the connection's one engine session) and keeps each database as one SQLite
// file in the data folder.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SqlServerStandIn
{
    public class Server
    {
        public readonly string DataDir;
        TcpListener listener;
        public int Port { get; private set; }
        public const string Name = "SQLSTANDIN";

        public Server(string dataDir) { DataDir = Path.GetFullPath(dataDir); Directory.CreateDirectory(DataDir); }

        public string Canonical(string db) { return db.ToLowerInvariant(); }
        public string PathOf(string db) { return Path.Combine(DataDir, Canonical(db) + ".sqlite"); }
        public bool Exists(string db) { return Canonical(db) == "master" || File.Exists(PathOf(db)); }
        public IEnumerable<string> List() { return Directory.GetFiles(DataDir, "*.sqlite").Select(f => Path.GetFileNameWithoutExtension(f)).OrderBy(n => n); }

        public void Create(string db)
        {
            if (Exists(db)) throw new SqlError(1801, "Database '" + db + "' already exists. Choose a different database name.");
            using (File.Create(PathOf(db))) { }
        }

        public void Drop(string db)
        {
            if (!File.Exists(PathOf(db))) throw new SqlError(3701, "Cannot drop the database '" + db + "', because it does not exist or you do not have permission.");
            File.Delete(PathOf(db));
        }

        /// <summary>Creates the database from a T-SQL script (batches separated by GO) unless it already exists.</summary>
        public void Load(string db, string script)
        {
            if (Exists(db)) return;
            Create(db);
            try
            {
                using (var s = new Session(this))
                {
                    s.Use(db);
                    var text = File.ReadAllText(script);
                    foreach (var batch in System.Text.RegularExpressions.Regex.Split(text, @"^\s*GO\s*$", System.Text.RegularExpressions.RegexOptions.Multiline | System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                        if (batch.Trim().Length > 0) s.ExecuteBatch(batch, null);
                }
            }
            catch { File.Delete(PathOf(db)); throw; }
        }

        public void Start(int port)
        {
            listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            var th = new Thread(() =>
            {
                while (true)
                {
                    TcpClient c;
                    try { c = listener.AcceptTcpClient(); } catch { return; }
                    var w = new Thread(() => Serve(c)) { IsBackground = true };
                    lock (served) served[c] = w;
                    w.Start();
                }
            }) { IsBackground = true };
            th.Start();
        }

        readonly Dictionary<TcpClient, Thread> served = new Dictionary<TcpClient, Thread>();

        /// <summary>Stops listening and ends the connections still open (a client's pool keeps them),
        /// waiting for their threads: none is left blocked for the process's exit to abort.</summary>
        public void Stop()
        {
            if (listener != null) listener.Stop();
            List<KeyValuePair<TcpClient, Thread>> open;
            lock (served) open = served.ToList();
            foreach (var kv in open) kv.Key.Close();
            foreach (var kv in open) kv.Value.Join(10000);
        }

        /// <summary>What the sessions of one client connection share: its engine session (database
        /// context and transaction, as a MARS connection's sessions share them on SQL Server) and
        /// the packet size agreed at login.</summary>
        class Connection
        {
            public Session Session;
            public int PacketSize = 4096;
            public bool Mars;
        }

        void Serve(TcpClient client)
        {
            try
            {
                using (client)
                using (var session = new Session(this))
                {
                    client.NoDelay = true;
                    var net = client.GetStream();
                    var conn = new Connection { Session = session };
                    // With MARS agreed at PRELOGIN, SqlClient switches to SMP once the login is
                    // done: each session gets its own TDS stream over the one engine session.
                    if (ServeTds(new TdsStream(net), conn))
                        new SmpConnection(net, s => ServeTds(new TdsStream(s) { PacketSize = conn.PacketSize }, conn)).Run();
                }
            }
            catch (Exception e) when (!(e is IOException || e is ObjectDisposedException || e is ThreadAbortException))
            {
                Console.Error.WriteLine("SQL Server stand-in: connection dropped: " + e.Message);
            }
            catch (Exception) { }
            finally { lock (served) served.Remove(client); }
        }

        /// <summary>Answers one TDS stream's messages until it ends; true after a login on a connection
        /// whose PRELOGIN agreed on MARS, which then switches to SMP.</summary>
        bool ServeTds(TdsStream tds, Connection conn)
        {
            var session = conn.Session;
            while (true)
            {
                byte[] msg;
                int type = tds.ReadMessage(out msg);
                if (type < 0) return false;
                if (type == 0x12)
                {
                    conn.Mars = MarsRequested(msg);
                    tds.WriteMessage(0x04, Prelogin(conn.Mars));
                    continue;
                }
                var w = new TokenWriter();
                bool ok = true;
                // The engine session is one per connection: its requests run one at a time, and
                // each reply goes out after the lock, so a session whose client is not reading
                // does not hold up the others.
                lock (conn)
                {
                    if (tds.Reset && session.LoginDatabase != null) session.Reset();
                    switch (type)
                    {
                        case 0x10:
                            ok = Login(msg, session, w, conn);
                            tds.PacketSize = conn.PacketSize;
                            break;
                        case 0x01:
                            {
                                var r = new TdsReader(msg); r.SkipAllHeaders();
                                string sql = Encoding.Unicode.GetString(msg, r.Pos, msg.Length - r.Pos);
                                Reply(w, () => session.ExecuteBatch(sql, null), false);
                                break;
                            }
                        case 0x03: Rpc(msg, session, w); break;
                        case 0x0E: TransactionManager(msg, session, w); break;
                        case 0x06: w.Done(0xFD, TokenWriter.DoneAttn, 0); break;
                        default: w.Error(40000, 20, "Unsupported TDS message type " + type, Name); w.Done(0xFD, TokenWriter.DoneError, 0); break;
                    }
                }
                tds.WriteMessage(0x04, w.Buf.ToArray());
                if (!ok) return false;
                if (type == 0x10 && conn.Mars) return true;
            }
        }

        /// <summary>The client's PRELOGIN MARS option (token 4): 1 when it asks for MARS.</summary>
        static bool MarsRequested(byte[] p)
        {
            for (int i = 0; i + 4 < p.Length && p[i] != 0xFF; i += 5)
            {
                int off = (p[i + 1] << 8) | p[i + 2], len = (p[i + 3] << 8) | p[i + 4];
                if (p[i] == 4 && len >= 1 && off < p.Length) return p[off] == 1;
            }
            return false;
        }

        static byte[] Prelogin(bool mars)
        {
            // VERSION, ENCRYPTION = NOT_SUP, INSTOPT, MARS (as the client asked), terminator
            var b = new List<byte>();
            int off = 4 * 5 + 1;
            Action<int, int> opt = (tok, len) => { b.Add((byte)tok); b.Add((byte)(off >> 8)); b.Add((byte)off); b.Add((byte)(len >> 8)); b.Add((byte)len); off += len; };
            opt(0, 6); opt(1, 1); opt(2, 1); opt(4, 1); b.Add(0xFF);
            b.AddRange(new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }); b.Add(2); b.Add(0); b.Add((byte)(mars ? 1 : 0));
            return b.ToArray();
        }

        bool Login(byte[] p, Session s, TokenWriter w, Connection conn)
        {
            int packet = BitConverter.ToInt32(p, 8);
            string db = TdsReader.LoginField(p, 68);
            if (db == "") db = "master";
            s.LoginDatabase = db;
            try { s.Use(db); }
            catch (SqlError e) { w.Error(e.Number, 11, e.Message, Name); w.Done(0xFD, TokenWriter.DoneError, 0); return false; }
            w.EnvChange(1, s.Database, "master");
            w.EnvChangeCollation();
            if (packet >= 512 && packet <= 32767) conn.PacketSize = packet;
            w.EnvChange(4, conn.PacketSize.ToString(), "4096");
            w.LoginAck();
            w.Done(0xFD, 0, 0);
            return true;
        }

        void Rpc(byte[] msg, Session s, TokenWriter w)
        {
            var r = new TdsReader(msg); r.SkipAllHeaders();
            int nameLen = r.U16();
            string proc = nameLen == 0xFFFF ? (r.U16() == 10 ? "sp_executesql" : "?") : r.Unicode(nameLen);
            r.U16(); // option flags
            var prms = new List<KeyValuePair<string, object>>();
            while (!r.Eof) prms.Add(r.Param());
            if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
            {
                string sql = Convert.ToString(prms[0].Value);
                var dict = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                foreach (var kv in prms.Skip(2)) dict[kv.Key] = kv.Value;
                Reply(w, () => s.ExecuteBatch(sql, dict), true);
            }
            else
            {
                var sb = new StringBuilder("EXEC " + proc);
                var dict = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                for (int i = 0; i < prms.Count; i++)
                {
                    string n = prms[i].Key != "" ? prms[i].Key : "@p" + i;
                    dict[n] = prms[i].Value;
                    sb.Append(i == 0 ? " " : ", ").Append(prms[i].Key != "" ? n + " = " + n : n);
                }
                Reply(w, () => s.ExecuteBatch(sb.ToString(), dict), true);
            }
        }

        void TransactionManager(byte[] msg, Session s, TokenWriter w)
        {
            var r = new TdsReader(msg); r.SkipAllHeaders();
            int req = r.U16();
            string sql = req == 5 ? "BEGIN TRANSACTION" : req == 7 ? "COMMIT" : req == 8 ? "ROLLBACK" : "";
            try
            {
                s.ExecuteBatch(sql, null);
                if (req == 5) { w.U8(0xE3); w.U16(1 + 1 + 8 + 1); w.U8(8); w.U8(8); w.U64(1); w.U8(0); }
                else if (req == 7 || req == 8) { w.U8(0xE3); w.U16(1 + 1 + 1 + 8); w.U8(req == 7 ? 9 : 10); w.U8(0); w.U8(8); w.U64(1); }
                w.Done(0xFD, 0, 0);
            }
            catch (SqlError e) { w.Error(e.Number, 16, e.Message, Name); w.Done(0xFD, TokenWriter.DoneError, 0); }
        }

        /// <summary>Writes the results of a batch or RPC: one DONE per statement, MORE on all but the last.</summary>
        static void Reply(TokenWriter w, Func<List<Result>> run, bool rpc)
        {
            List<Result> results;
            try { results = run(); }
            catch (SqlError e)
            {
                w.Error(e.Number, 16, e.Message, Name);
                if (rpc) { w.ReturnStatus(-6); w.Done(0xFE, TokenWriter.DoneError, 0); }
                else w.Done(0xFD, TokenWriter.DoneError, 0);
                return;
            }
            catch (Exception e)
            {
                w.Error(50000, 16, e.GetType().Name + ": " + e.Message, Name);
                w.Done(rpc ? 0xFE : 0xFD, TokenWriter.DoneError, 0);
                return;
            }
            for (int i = 0; i < results.Count; i++)
            {
                var res = results[i];
                bool last = i == results.Count - 1 && !rpc;
                if (res.NewDatabase != null) w.EnvChange(1, res.NewDatabase, res.OldDatabase);
                long count = res.Count;
                if (res.Cols != null)
                {
                    w.ColMetadata(res.Cols);
                    foreach (var row in res.Rows) w.Row(res.Cols, row);
                    count = res.Rows.Count;
                }
                int status = (last ? 0 : TokenWriter.DoneMore) | (count >= 0 ? TokenWriter.DoneCount : 0);
                w.Done(rpc ? 0xFF : 0xFD, status, Math.Max(0, count), res.Cols != null);
            }
            if (rpc) { w.ReturnStatus(0); w.Done(0xFE, 0, 0); }
            else if (results.Count == 0) w.Done(0xFD, 0, 0);
        }
    }
}
