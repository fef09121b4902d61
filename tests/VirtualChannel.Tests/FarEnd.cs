/*
 * Acts as the remote side of the virtual channel for one test. It listens on a free loopback port,
 * publishes that port in VCHANNEL_STUB_PORT, and accepts a single connection on a background
 * thread. Messages in both directions are a 4-byte length from BitConverter followed by that many
 * bytes of UTF-16 text. Each message received is stored in Received and signalled on Got, and it
 * is answered at once if an answer function was given.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace VirtualChannel.Tests
{
    /// <summary>
    /// A test's own far end of the channel: takes one connection from the Wtsapi32 stand-in, keeps
    /// every message it gets (UTF-16 text) and writes the ones it is given to send.
    /// </summary>
    public sealed class FarEnd : IDisposable
    {
        /// <summary>
        /// Port 0 lets the OS choose a free port, which the constructor reads back.
        /// </summary>
        private readonly TcpListener _listener = new TcpListener(IPAddress.Loopback, 0);
        /// <summary>
        /// Stays null until the background thread accepts the connection, so Send works only after
        /// that.
        /// </summary>
        private Stream _stream;
        public readonly List<string> Received = new List<string>();
        /// <summary>
        /// Auto-reset: each Set releases one waiter and then clears.
        /// </summary>
        public readonly AutoResetEvent Got = new AutoResetEvent(false);

        public FarEnd(Func<string, string> answer = null, string sendOnConnect = null)
        {
            _listener.Start();
            Port = ((IPEndPoint)_listener.LocalEndpoint).Port;
            Environment.SetEnvironmentVariable("VCHANNEL_STUB_PORT", Port.ToString());
            new Thread(() =>
            {
                _stream = _listener.AcceptTcpClient().GetStream();
                if (sendOnConnect != null) Send(sendOnConnect);
                var length = new byte[4];
                while (Read(length))
                {
                    // The length uses the machine's byte order, as Send writes it; for example, 10
                    // gives a 10-byte buffer, which is five UTF-16 chars.
                    var data = new byte[BitConverter.ToInt32(length, 0)];
                    if (!Read(data)) return;
                    var text = Encoding.Unicode.GetString(data);
                    lock (Received) Received.Add(text);
                    Got.Set();
                    // The reply goes out on this thread before the next message is read.
                    if (answer != null) Send(answer(text));
                }
            }) { IsBackground = true }.Start();
        }

        public int Port { get; private set; }

        public void Send(string text)
        {
            var bytes = Encoding.Unicode.GetBytes(text);
            _stream.Write(BitConverter.GetBytes(bytes.Length), 0, 4);
            _stream.Write(bytes, 0, bytes.Length);
        }

        private bool Read(byte[] buffer)
        {
            try
            {
                // Stream.Read may return fewer bytes than asked, so the loop runs until the buffer
                // is full. A 0 return means the peer closed, and an IOException is treated the
                // same way; either one ends the reading thread.
                for (int done = 0, n; done < buffer.Length; done += n)
                {
                    if ((n = _stream.Read(buffer, done, buffer.Length - done)) <= 0) return false;
                }
                return true;
            }
            catch (IOException)
            {
                return false;
            }
        }

        public void Dispose()
        {
            _listener.Stop();
        }
    }
}
