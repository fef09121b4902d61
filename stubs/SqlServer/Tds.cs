// Stand-in for the SQL Server instance (not SQL Server): the TDS 7.4 messages that
// System.Data.SqlClient sends and receives - packets, PRELOGIN, LOGIN7, SQL batch, RPC
// parameters, and the COLMETADATA/ROW/DONE/ERROR/ENVCHANGE tokens of the replies (MS-TDS).
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace SqlServerStandIn
{
    /// <summary>Reads whole TDS messages from the client and writes replies split into packets.</summary>
    public class TdsStream
    {
        readonly Stream s;
        public int PacketSize = 4096;
        public TdsStream(Stream s) { this.s = s; }

        void ReadExact(byte[] buf, int off, int len)
        {
            while (len > 0)
            {
                int n = s.Read(buf, off, len);
                if (n <= 0) throw new EndOfStreamException();
                off += n; len -= n;
            }
        }

        public bool Reset;

        /// <summary>Returns the message type and its payload (all packets joined), or -1 at end of stream.</summary>
        public int ReadMessage(out byte[] payload)
        {
            var ms = new MemoryStream();
            int type = -1;
            bool first = true;
            var head = new byte[8];
            while (true)
            {
                try { ReadExact(head, 0, 8); }
                catch (EndOfStreamException) { payload = null; return -1; }
                catch (IOException) { payload = null; return -1; }
                type = head[0];
                if (first) Reset = (head[1] & 0x18) != 0; // RESETCONNECTION / RESETCONNECTIONSKIPTRAN
                first = false;
                int len = (head[2] << 8) | head[3];
                var body = new byte[len - 8];
                ReadExact(body, 0, body.Length);
                ms.Write(body, 0, body.Length);
                if ((head[1] & 0x01) != 0) break;
            }
            payload = ms.ToArray();
            return type;
        }

        public void WriteMessage(byte type, byte[] data)
        {
            int max = PacketSize - 8, off = 0;
            byte id = 1;
            do
            {
                int n = Math.Min(max, data.Length - off);
                bool last = off + n >= data.Length;
                var pkt = new byte[n + 8];
                pkt[0] = type; pkt[1] = (byte)(last ? 1 : 0);
                pkt[2] = (byte)((n + 8) >> 8); pkt[3] = (byte)((n + 8) & 0xFF);
                // The SPID field of the packet header stays zero here, unlike SQL Server, which
                // fills it with the session's id in reply packets.
                pkt[6] = id++;
                Buffer.BlockCopy(data, off, pkt, 8, n);
                s.Write(pkt, 0, pkt.Length);
                off += n;
            } while (off < data.Length);
            s.Flush();
        }
    }

    /// <summary>The column types the stand-in sends in result sets.</summary>
    public enum ColType { Int, BigInt, SmallInt, TinyInt, Bit, Float, Decimal, DateTime, Guid, NVarChar, VarBinary }

    public class Column
    {
        public string Name;
        public ColType Type;
        public byte Precision = 38, Scale;
    }

    /// <summary>Builds the token stream of a reply.</summary>
    public class TokenWriter
    {
        public readonly MemoryStream Buf = new MemoryStream();
        public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // Latin1_General_CI_AS

        public void U8(int v) { Buf.WriteByte((byte)v); }
        public void U16(int v) { U8(v & 0xFF); U8((v >> 8) & 0xFF); }
        public void U32(uint v) { U16((int)(v & 0xFFFF)); U16((int)(v >> 16)); }
        public void U64(ulong v) { U32((uint)(v & 0xFFFFFFFF)); U32((uint)(v >> 32)); }
        public void Bytes(byte[] b) { Buf.Write(b, 0, b.Length); }
        public void BVarChar(string s) { s = s ?? ""; U8(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
        public void UsVarChar(string s) { s = s ?? ""; U16(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

        public void EnvChange(int type, string newValue, string oldValue)
        {
            var nb = Encoding.Unicode.GetBytes(newValue); var ob = Encoding.Unicode.GetBytes(oldValue);
            U8(0xE3); U16(3 + nb.Length + ob.Length); U8(type);
            U8(newValue.Length); Bytes(nb); U8(oldValue.Length); Bytes(ob);
        }

        public void EnvChangeCollation()
        {
            U8(0xE3); U16(1 + 1 + Collation.Length + 1); U8(7);
            U8(Collation.Length); Bytes(Collation); U8(0);
        }

        public void LoginAck()
        {
            var name = "SqlServerStandIn";
            // The server name and version in this acknowledgement are fixed values, not the ones a
            // SQL Server instance reports.
            U8(0xAD); U16(1 + 4 + 1 + name.Length * 2 + 4);
            U8(1); Bytes(new byte[] { 0x74, 0x00, 0x00, 0x04 });
            BVarChar(name); Bytes(new byte[] { 15, 0, 0x07, 0xD0 });
        }

        public void Error(int number, int cls, string message, string server)
        {
            var m = Encoding.Unicode.GetBytes(message); var sv = Encoding.Unicode.GetBytes(server);
            U8(0xAA); U16(4 + 1 + 1 + 2 + m.Length + 1 + sv.Length + 1 + 4);
            // The state is always 1, the procedure name empty and the line number 1, whereas SQL
            // Server reports the error's real state, procedure and line.
            U32((uint)number); U8(1); U8(cls);
            U16(message.Length); Bytes(m); U8(server.Length); Bytes(sv); U8(0); U32(1);
        }

        public const int DoneMore = 0x01, DoneError = 0x02, DoneCount = 0x10, DoneAttn = 0x20;
        public void Done(int token, int status, long rows, bool select = false)
        {
            // The current-command field takes one of two fixed values chosen by select, not the
            // statement's own command code as SQL Server sends it.
            U8(token); U16(status); U16(select ? 0xC1 : 0xC5); U64((ulong)rows);
        }

        public void ReturnStatus(int v) { U8(0x79); U32((uint)v); }

        public void ColMetadata(IList<Column> cols)
        {
            U8(0x81); U16(cols.Count);
            foreach (var c in cols)
            {
                // Every column goes out with user type 0 and only the nullable flag, whereas SQL
                // Server sends each column's real nullability, identity and other flags.
                U32(0); U16(0x0001);
                switch (c.Type)
                {
                    case ColType.Int: U8(0x26); U8(4); break;
                    case ColType.BigInt: U8(0x26); U8(8); break;
                    case ColType.SmallInt: U8(0x26); U8(2); break;
                    case ColType.TinyInt: U8(0x26); U8(1); break;
                    case ColType.Bit: U8(0x68); U8(1); break;
                    case ColType.Float: U8(0x6D); U8(8); break;
                    case ColType.Decimal: U8(0x6A); U8(17); U8(c.Precision); U8(c.Scale); break;
                    case ColType.DateTime: U8(0x6F); U8(8); break;
                    case ColType.Guid: U8(0x24); U8(16); break;
                    // Text and binary columns are always announced as MAX types with one fixed
                    // collation, whatever length and collation they were declared with.
                    case ColType.NVarChar: U8(0xE7); U16(0xFFFF); Bytes(Collation); break;
                    case ColType.VarBinary: U8(0xA5); U16(0xFFFF); break;
                }
                BVarChar(c.Name);
            }
        }

        public void Row(IList<Column> cols, object[] values)
        {
            U8(0xD1);
            for (int i = 0; i < cols.Count; i++) Value(cols[i], values[i]);
        }

        void Plp(byte[] b)
        {
            if (b == null) { U64(ulong.MaxValue); return; }
            U64((ulong)b.Length);
            if (b.Length > 0) { U32((uint)b.Length); Bytes(b); }
            U32(0);
        }

        void Value(Column c, object v)
        {
            if (v == null || v is DBNull)
            {
                if (c.Type == ColType.NVarChar || c.Type == ColType.VarBinary) Plp(null); else U8(0);
                return;
            }
            switch (c.Type)
            {
                case ColType.Int: U8(4); U32((uint)Convert.ToInt32(v)); break;
                case ColType.BigInt: U8(8); U64((ulong)Convert.ToInt64(v)); break;
                case ColType.SmallInt: U8(2); U16(Convert.ToInt16(v)); break;
                case ColType.TinyInt: U8(1); U8(Convert.ToByte(v)); break;
                case ColType.Bit: U8(1); U8(Convert.ToBoolean(v) ? 1 : 0); break;
                case ColType.Float: U8(8); U64((ulong)BitConverter.DoubleToInt64Bits(Convert.ToDouble(v))); break;
                case ColType.Decimal:
                    {
                        decimal d = Math.Round(Convert.ToDecimal(v), c.Scale);
                        for (int i = 0; i < c.Scale; i++) d *= 10;
                        var bits = decimal.GetBits(decimal.Truncate(d));
                        U8(17); U8(d < 0 ? 0 : 1);
                        U32((uint)bits[0]); U32((uint)bits[1]); U32((uint)bits[2]); U32(0);
                        break;
                    }
                case ColType.DateTime:
                    {
                        var dt = (DateTime)v;
                        var days = (dt.Date - new DateTime(1900, 1, 1)).Days;
                        var ticks = (uint)Math.Round(dt.TimeOfDay.TotalMilliseconds * 300 / 1000);
                        U8(8); U32((uint)days); U32(ticks);
                        break;
                    }
                case ColType.Guid: U8(16); Bytes(((Guid)v).ToByteArray()); break;
                case ColType.NVarChar: Plp(Encoding.Unicode.GetBytes(Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture))); break;
                case ColType.VarBinary: Plp((byte[])v); break;
            }
        }
    }

    /// <summary>Reads the client's messages: LOGIN7 fields, batch text, RPC name and parameters.</summary>
    public class TdsReader
    {
        readonly byte[] b; public int Pos;
        public TdsReader(byte[] b) { this.b = b; }
        public bool Eof { get { return Pos >= b.Length; } }
        public int U8() { return b[Pos++]; }
        public int U16() { int v = b[Pos] | (b[Pos + 1] << 8); Pos += 2; return v; }
        public uint U32() { uint v = (uint)(b[Pos] | (b[Pos + 1] << 8) | (b[Pos + 2] << 16) | (b[Pos + 3] << 24)); Pos += 4; return v; }
        public ulong U64() { ulong lo = U32(); ulong hi = U32(); return lo | (hi << 32); }
        public byte[] Bytes(int n) { var r = new byte[n]; Buffer.BlockCopy(b, Pos, r, 0, n); Pos += n; return r; }
        public string Unicode(int chars) { var s = Encoding.Unicode.GetString(b, Pos, chars * 2); Pos += chars * 2; return s; }

        public static string LoginField(byte[] p, int at)
        {
            int off = p[at] | (p[at + 1] << 8), len = p[at + 2] | (p[at + 3] << 8);
            return Encoding.Unicode.GetString(p, off, len * 2);
        }

        public void SkipAllHeaders()
        {
            // The ALL_HEADERS block, transaction descriptor included, is skipped unread, whereas
            // SQL Server uses it to tie the request to a transaction.
            if (b.Length >= 4) Pos = (int)U32();
        }

        /// <summary>Reads one RPC parameter: its name and its value as a .NET object.</summary>
        public KeyValuePair<string, object> Param()
        {
            string name = Unicode(U8());
            // The flag that marks an output parameter is not kept, unlike SQL Server, which sends
            // output values back.
            U8(); // status flags
            int type = U8();
            object v = null;
            switch (type)
            {
                case 0x26: case 0x68: case 0x6D: case 0x6F: case 0x24: case 0x6E: // INTN BITN FLTN DATETIMN GUID MONEYN
                    {
                        U8(); int len = U8();
                        if (len == 0) break;
                        var d = Bytes(len);
                        if (type == 0x26) v = len == 1 ? d[0] : len == 2 ? BitConverter.ToInt16(d, 0) : len == 4 ? BitConverter.ToInt32(d, 0) : (object)BitConverter.ToInt64(d, 0);
                        else if (type == 0x68) v = d[0] != 0;
                        else if (type == 0x6D) v = len == 4 ? BitConverter.ToSingle(d, 0) : BitConverter.ToDouble(d, 0);
                        else if (type == 0x24) v = new Guid(d);
                        else if (type == 0x6E) v = (len == 4 ? BitConverter.ToInt32(d, 0) : ((long)BitConverter.ToInt32(d, 0) << 32) | BitConverter.ToUInt32(d, 4)) / 10000m;
                        else if (len == 4) v = new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(d, 0)).AddMinutes(BitConverter.ToUInt16(d, 2));
                        else v = new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(d, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(d, 4) * 10 / 3.0));
                        break;
                    }
                case 0x30: v = (byte)U8(); break;
                case 0x34: v = (short)U16(); break;
                case 0x38: v = (int)U32(); break;
                case 0x7F: v = (long)U64(); break;
                case 0x32: v = U8() != 0; break;
                case 0x3E: v = BitConverter.Int64BitsToDouble((long)U64()); break;
                case 0x6A: case 0x6C: // DECIMALN NUMERICN
                    {
                        U8(); U8(); int scale = U8(); int len = U8();
                        if (len == 0) break;
                        int sign = U8(); var m = Bytes(len - 1); var w = new int[4];
                        for (int i = 0; i < m.Length; i++) w[i / 4] |= m[i] << (8 * (i % 4));
                        v = new decimal(w[0], w[1], w[2], sign == 0, (byte)scale);
                        break;
                    }
                case 0x28: // DATEN
                    {
                        int len = U8(); if (len == 0) break;
                        var d = Bytes(3); v = new DateTime(1, 1, 1).AddDays(d[0] | (d[1] << 8) | (d[2] << 16));
                        break;
                    }
                case 0x2A: // DATETIME2N
                    {
                        int scale = U8(); int len = U8(); if (len == 0) break;
                        var d = Bytes(len); ulong t = 0;
                        for (int i = 0; i < len - 3; i++) t |= (ulong)d[i] << (8 * i);
                        for (int i = scale; i < 7; i++) t *= 10;
                        int days = d[len - 3] | (d[len - 2] << 8) | (d[len - 1] << 16);
                        v = new DateTime(1, 1, 1).AddDays(days).AddTicks((long)t);
                        break;
                    }
                case 0xE7: case 0xEF: case 0xA7: case 0xAF: case 0xA5: case 0xAD:
                    {
                        bool chars = type != 0xA5 && type != 0xAD, unicode = type == 0xE7 || type == 0xEF;
                        int max = U16(); if (chars) Bytes(5);
                        byte[] data;
                        if (max == 0xFFFF)
                        {
                            ulong total = U64();
                            if (total == ulong.MaxValue) data = null;
                            else
                            {
                                var ms = new MemoryStream();
                                for (uint n = U32(); n != 0; n = U32()) ms.Write(Bytes((int)n), 0, (int)n);
                                data = ms.ToArray();
                            }
                        }
                        else { int len = U16(); data = len == 0xFFFF ? null : Bytes(len); }
                        // Non-Unicode text is decoded with code page 1252 whatever collation the
                        // client sent, whereas SQL Server uses the collation's code page.
                        if (data != null) v = !chars ? data : unicode ? Encoding.Unicode.GetString(data) : (object)Encoding.GetEncoding(1252).GetString(data);
                        break;
                    }
                case 0x22: case 0x23: case 0x63: // IMAGE TEXT NTEXT
                    {
                        U32(); if (type != 0x22) Bytes(5);
                        int len = (int)U32();
                        if (len == -1) break;
                        var data = Bytes(len);
                        v = type == 0x22 ? data : type == 0x63 ? Encoding.Unicode.GetString(data) : (object)Encoding.GetEncoding(1252).GetString(data);
                        break;
                    }
                // Types not handled above, such as time, datetimeoffset, xml or table-valued
                // parameters, throw here, though SQL Server accepts them.
                default: throw new NotSupportedException("RPC parameter type 0x" + type.ToString("X2"));
            }
            return new KeyValuePair<string, object>(name, v);
        }
    }
}
