// Stand-in for the SQL Server instance (not SQL Server): MARS as SqlClient speaks it. After a
// PRELOGIN that agrees on MARS, the connection carries the session multiplexing protocol (SMP,
// [MC-SMP]): 16-byte headers (SMID 0x53, FLAGS, SID, LENGTH, SEQNUM, WNDW; little-endian). A SYN
// opens a session, which gets its own TDS stream served on its own thread; DATA packets carry that
// stream's bytes; ACK and DATA packets carry the window (the highest SEQNUM the sender of the
// packet accepts); FIN closes the session and is answered with a FIN. Nothing else is sent by
// SqlClient, so nothing else is read.
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;

namespace SqlServerStandIn
{
    public class SmpConnection
    {
        public const byte Smid = 0x53, Syn = 0x01, Ack = 0x02, Fin = 0x04, Data = 0x08;
        readonly Stream net;
        readonly Action<Stream> serve;
        readonly object sendLock = new object();
        readonly Dictionary<ushort, SmpSession> sessions = new Dictionary<ushort, SmpSession>();
        readonly List<Thread> threads = new List<Thread>();

        /// <summary>serve runs on its own thread for each session, with the session's TDS stream.</summary>
        public SmpConnection(Stream net, Action<Stream> serve) { this.net = net; this.serve = serve; }

        /// <summary>Reads the client's SMP packets until the connection ends, then closes every session.</summary>
        public void Run()
        {
            var head = new byte[16];
            try
            {
                while (ReadExact(head))
                {
                    if (head[0] != Smid) throw new InvalidDataException("SMP packet expected, got 0x" + head[0].ToString("X2"));
                    byte flags = head[1];
                    ushort sid = BitConverter.ToUInt16(head, 2);
                    uint length = BitConverter.ToUInt32(head, 4), window = BitConverter.ToUInt32(head, 12);
                    var data = new byte[length - 16];
                    if (!ReadExact(data)) break;
                    SmpSession s;
                    sessions.TryGetValue(sid, out s);
                    if (flags == Syn && s == null)
                    {
                        s = new SmpSession(this, sid);
                        sessions[sid] = s;
                        var th = new Thread(() => { try { using (s) serve(s); } catch { } }) { IsBackground = true };
                        threads.Add(th);
                        th.Start();
                    }
                    else if (s == null) continue;
                    else if (flags == Data) s.Received(data, window);
                    else if (flags == Ack) s.Grant(window);
                    else if (flags == Fin)
                    {
                        sessions.Remove(sid);
                        s.Close();
                        s.SendControl(Fin);
                    }
                }
            }
            catch (IOException) { }
            catch (ObjectDisposedException) { }
            finally
            {
                foreach (var s in sessions.Values) s.Close();
                foreach (var th in threads) th.Join(10000);
            }
        }

        bool ReadExact(byte[] buf)
        {
            for (int off = 0; off < buf.Length;)
            {
                int n = net.Read(buf, off, buf.Length - off);
                if (n <= 0) return false;
                off += n;
            }
            return true;
        }

        internal void Send(ushort sid, byte flags, uint seq, uint window, byte[] data, int off, int count)
        {
            var pkt = new byte[16 + count];
            pkt[0] = Smid; pkt[1] = flags;
            BitConverter.GetBytes(sid).CopyTo(pkt, 2);
            BitConverter.GetBytes((uint)pkt.Length).CopyTo(pkt, 4);
            BitConverter.GetBytes(seq).CopyTo(pkt, 8);
            BitConverter.GetBytes(window).CopyTo(pkt, 12);
            if (count > 0) Buffer.BlockCopy(data, off, pkt, 16, count);
            lock (sendLock) { net.Write(pkt, 0, pkt.Length); net.Flush(); }
        }
    }

    /// <summary>One SMP session as the TDS stream of its thread: reads return the DATA the client
    /// sent on it, each write goes out as one DATA packet once the client's window allows it.</summary>
    public class SmpSession : Stream
    {
        readonly SmpConnection conn;
        readonly ushort sid;
        readonly Queue<byte[]> received = new Queue<byte[]>();
        byte[] current; int currentPos;
        bool closed;
        uint sendSeq, sendHighwater = 4;                 // last DATA sent, highest one the client accepts
        uint recvHighwater = 4, recvHighwaterAcked = 4;  // highest DATA we accept, and the last one we told

        public SmpSession(SmpConnection conn, ushort sid) { this.conn = conn; this.sid = sid; }

        internal void Received(byte[] data, uint window)
        {
            lock (this) { received.Enqueue(data); Monitor.PulseAll(this); }
            Grant(window);
        }

        internal void Grant(uint window)
        {
            lock (this) { sendHighwater = window; Monitor.PulseAll(this); }
        }

        public override void Close()
        {
            lock (this) { closed = true; Monitor.PulseAll(this); }
            base.Close();
        }

        internal void SendControl(byte flags)
        {
            uint seq, window;
            lock (this) { seq = sendSeq; window = recvHighwater; recvHighwaterAcked = window; }
            conn.Send(sid, flags, seq, window, null, 0, 0);
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            bool ack = false;
            int n;
            lock (this)
            {
                while (current == null)
                {
                    if (received.Count > 0) { current = received.Dequeue(); currentPos = 0; }
                    else if (closed) return 0;
                    else Monitor.Wait(this);
                }
                n = Math.Min(count, current.Length - currentPos);
                Buffer.BlockCopy(current, currentPos, buffer, offset, n);
                currentPos += n;
                if (currentPos == current.Length)
                {
                    // a packet handed to TDS opens the window by one; the client hears of it on the
                    // next DATA, or on an ACK once it would otherwise run short
                    current = null;
                    recvHighwater++;
                    ack = recvHighwater - recvHighwaterAcked > 2;
                }
            }
            if (ack) SendControl(SmpConnection.Ack);
            return n;
        }

        /// <summary>TdsStream writes one TDS packet per call: it becomes one DATA packet.</summary>
        public override void Write(byte[] buffer, int offset, int count)
        {
            uint seq, window;
            lock (this)
            {
                while (!closed && (int)(sendHighwater - sendSeq) <= 0) Monitor.Wait(this);
                if (closed) throw new IOException("SMP session " + sid + " closed");
                seq = ++sendSeq;
                window = recvHighwater; recvHighwaterAcked = window;
            }
            conn.Send(sid, SmpConnection.Data, seq, window, buffer, offset, count);
        }

        public override void Flush() { }
        public override bool CanRead { get { return true; } }
        public override bool CanWrite { get { return true; } }
        public override bool CanSeek { get { return false; } }
        public override long Length { get { throw new NotSupportedException(); } }
        public override long Position { get { throw new NotSupportedException(); } set { throw new NotSupportedException(); } }
        public override long Seek(long offset, SeekOrigin origin) { throw new NotSupportedException(); }
        public override void SetLength(long value) { throw new NotSupportedException(); }
    }
}
