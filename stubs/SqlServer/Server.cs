// Stand-in for the SQL Server instance (not SQL Server): listens on 127.0.0.1, answers each
// client's TDS messages on its own thread and keeps each database as one SQLite file in the
// data folder.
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
                    w.Start();
                }
            }) { IsBackground = true };
            th.Start();
        }

        public void Stop() { if (listener != null) listener.Stop(); }

        void Serve(TcpClient client)
        {
            using (client)
            using (var session = new Session(this))
            {
                client.NoDelay = true;
                var tds = new TdsStream(client.GetStream());
                try
                {
                    while (true)
                    {
                        byte[] msg;
                        int type = tds.ReadMessage(out msg);
                        if (type < 0) return;
                        if (tds.Reset && session.LoginDatabase != null) session.Reset();
                        var w = new TokenWriter();
                        switch (type)
                        {
                            case 0x12: tds.WriteMessage(0x04, Prelogin()); continue;
                            case 0x10: if (!Login(msg, session, w, tds)) { tds.WriteMessage(0x04, w.Buf.ToArray()); return; } break;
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
                        tds.WriteMessage(0x04, w.Buf.ToArray());
                    }
                }
                catch (IOException) { }
                catch (ObjectDisposedException) { }
            }
        }

        static byte[] Prelogin()
        {
            // VERSION, ENCRYPTION = NOT_SUP, INSTOPT, MARS, terminator
            var b = new List<byte>();
            int off = 4 * 5 + 1;
            Action<int, int> opt = (tok, len) => { b.Add((byte)tok); b.Add((byte)(off >> 8)); b.Add((byte)off); b.Add((byte)(len >> 8)); b.Add((byte)len); off += len; };
            opt(0, 6); opt(1, 1); opt(2, 1); opt(4, 1); b.Add(0xFF);
            b.AddRange(new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }); b.Add(2); b.Add(0); b.Add(0);
            return b.ToArray();
        }

        bool Login(byte[] p, Session s, TokenWriter w, TdsStream tds)
        {
            int packet = BitConverter.ToInt32(p, 8);
            string db = TdsReader.LoginField(p, 68);
            if (db == "") db = "master";
            s.LoginDatabase = db;
            try { s.Use(db); }
            catch (SqlError e) { w.Error(e.Number, 11, e.Message, Name); w.Done(0xFD, TokenWriter.DoneError, 0); return false; }
            w.EnvChange(1, s.Database, "master");
            w.EnvChangeCollation();
            if (packet >= 512 && packet <= 32767) tds.PacketSize = packet;
            w.EnvChange(4, tds.PacketSize.ToString(), "4096");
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
