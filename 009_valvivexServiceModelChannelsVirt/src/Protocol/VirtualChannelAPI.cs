/*
 * Opens a Remote Desktop Services virtual channel in the current session through Wtsapi32 and
 * exchanges UTF-16 text over it. After Open, a three-second timer polls the channel. Each tick
 * reassembles one chunked message from its First chunk to its Last chunk and raises OnDataReceived
 * with the text. Read is a synchronous alternative that drains whatever chunks are waiting, and
 * Write sends raw bytes in one call. Open must come before Read, Write and polling, and Close
 * releases the handle and stops the timer.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Runtime.CompilerServices;
using System.IO;
using EventHandler = System.EventHandler;
using Timer = System.Timers.Timer;

namespace valvivex.ServiceModel.Channels.VirtualChannel.Protocol
{
    public class VirtualChannelAPI : IVirtualChannel
    {
        private static class WtsApi32
        {
            // WTSVirtualChannelOpen
            // The handle returned by the WTSVirtualChannelOpen function is not valid for use with the standard 
            // input, output and error related functions declared in winbase.h, such as ReadFile, 
            // WriteFile, CloseHandle, and so on.
            [DllImport("Wtsapi32.dll", EntryPoint = "WTSVirtualChannelOpen")]
            public static extern IntPtr WTSVirtualChannelOpen(IntPtr server, int sessionId, [MarshalAs(UnmanagedType.LPStr)] string virtualName);

            // WTSVirtualChannelWrite
            [DllImport("Wtsapi32.dll", EntryPoint = "WTSVirtualChannelWrite", SetLastError = true)]
            public static extern bool WTSVirtualChannelWrite(IntPtr channelHandle, byte[] data, int length, ref int bytesWritten);

            // WTSVirtualChannelRead
            [DllImport("Wtsapi32.dll", EntryPoint = "WTSVirtualChannelRead", SetLastError = true)]
            public static extern bool WTSVirtualChannelRead(IntPtr channelHandle, UInt32 timeOut, byte[] data, UInt32 length, ref UInt32 bytesReaded);

            // WTSVirtualChannelClose
            [DllImport("Wtsapi32.dll", EntryPoint = "WTSVirtualChannelClose")]
            public static extern bool WTSVirtualChannelClose(IntPtr channelHandle);

            /// <summary>
            /// Open variant that takes a session id and option flags; it is the one Open calls.
            /// </summary>
            [DllImport("Wtsapi32.dll", EntryPoint = "WTSVirtualChannelOpenEx")]
            public static extern IntPtr WTSVirtualChannelOpenEx(int sessionId, [MarshalAs(UnmanagedType.LPStr)] string pVirtualName, int flags);

            /// <summary>
            /// Session ids for the open calls; Open passes WTS_CURRENT_SESSION.
            /// </summary>
            public const int WTS_CURRENT_SESSION = -1;
            public const int WTS_ANY_SESSION = -2;

            /// <summary>
            /// Option bits for WTSVirtualChannelOpenEx; Open passes 0, which sets none of them.
            /// </summary>
            public const int WTS_CHANNEL_OPTION_DYNAMIC = 0x00000001;
            public const int WTS_CHANNEL_OPTION_DYNAMIC_PRI_LOW = 0x00000000;
            public const int WTS_CHANNEL_OPTION_DYNAMIC_PRI_MED = 0x00000002;
            public const int WTS_CHANNEL_OPTION_DYNAMIC_PRI_HIGH = 0x00000004;
            public const int WTS_CHANNEL_OPTION_DYNAMIC_PRI_REAL = 0x00000006;
            public const int WTS_CHANNEL_OPTION_DYNAMIC_NO_COMPRESS = 0x00000008;

            /// <summary>
            /// Values of the flags word in each chunk header that ReadLoop decodes. Only equals
            /// First | Last, so a message sent as a single chunk both starts and ends a reassembly.
            /// </summary>
            [Flags]
            public enum ChannelFlags
            {
                First = 0x00000001,
                Last = 0x00000002,
                Only = 0x00000003,
                Middle = 0x00000000,
                Fail = 0x00000100,
                ShowProtocol = 0x00000010,
                Suspend = 0x00000020,
                Resume = 0x00000040
            }
        }


        private readonly string _vchannelName;

        /// <summary>
        /// Channel handle that stays IntPtr.Zero until Open succeeds; Close checks it to skip the
        /// shutdown.
        /// </summary>
        private IntPtr _handle;

        /// <summary>
        /// Polling timer created by Open and stopped and disposed by Close.
        /// </summary>
        private Timer _timer;
        private bool closing;

        public VirtualChannelAPI(string vchannelName)
        {
            _vchannelName = vchannelName;
        }

        public void Open()
        {
            _handle = WtsApi32.WTSVirtualChannelOpenEx(WtsApi32.WTS_CURRENT_SESSION, _vchannelName, 0);
            // A zero handle means the channel could not be opened, so Open throws and no timer is
            // started.
            if (_handle == IntPtr.Zero)
            {
                throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error());
            }

            // The timer is created only after the handle is valid, because each tick reads from
            // it; it fires every 3000 ms while running.
            _timer = new Timer(3000);
            _timer.Enabled = true;
            _timer.Elapsed += TimerElapsed;
            _timer.Start();
        }

        /// <summary>
        /// Runs on a thread-pool thread on each tick; the timer is stopped while the tick reads the
        /// channel and subscribers handle data, so ticks that come meanwhile are lost and no two
        /// ticks read the same message.
        /// </summary>
        private void TimerElapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            _timer.Stop();
            var readedData = ReadLoop();
            // An empty result, from a timed-out or failed read, raises no event.
            if (!string.IsNullOrEmpty(readedData))
            {
                var args = new DataReceivedEventArgs();
                args.Data = readedData;
                DataReceived(args);
            }
            _timer.Start();
        }

        public event EventHandler<DataReceivedEventArgs> OnDataReceived;

        /// <summary>
        /// Copying the delegate first keeps a concurrent unsubscribe from leaving a null handler
        /// between the check and the call.
        /// </summary>
        private void DataReceived(DataReceivedEventArgs e)
        {
            var handler = OnDataReceived;
            if (handler != null) handler(this, e);
        }

        public string Read()
        {
            // A zero timeout makes each read call return at once when no chunk is waiting.
            return Read(TimeSpan.Zero);
        }

        /// <summary>
        /// Reads chunks until none is left and returns their payloads (without the 8-byte header)
        /// decoded as UTF-16. The timeout uses only the TimeSpan's Milliseconds component, so 2
        /// seconds gives 0 and 1.5 seconds gives 500.
        /// </summary>
        public string Read(TimeSpan timeout)
        {
            var buffer = new byte[1608];
            uint readedBytes = 0;
            var bigsb = new StringBuilder();

            // Chunks are appended in arrival order without looking at their flags, so several
            // queued messages come back joined as one string; the loop stops once a call yields
            // zero bytes.
            do
            {
                WtsApi32.WTSVirtualChannelRead(_handle, (uint) timeout.Milliseconds, buffer, (uint) buffer.Length, ref readedBytes);
                // The first 8 bytes of each chunk are its header, and Math.Max keeps the count at
                // 0 for reads shorter than that. Example: 108 bytes read leave 100 payload bytes,
                // decoded as 50 UTF-16 characters.
                bigsb.Append(Encoding.Unicode.GetString(buffer, 8, Math.Max(0, (int) readedBytes - 8)));
            } while (readedBytes != 0);

            return bigsb.ToString();
        }

        /// <summary>
        /// Reassembles one message. It waits up to 2000 ms per chunk, starts a fresh stream at a
        /// chunk flagged First, appends each payload after its 8-byte header, and stops at a chunk
        /// flagged Last. Chunks that arrive before any First are dropped because no stream exists
        /// yet. A failed or timed-out read returns an empty string, since nothing is added to sb
        /// before the loop ends.
        /// </summary>
        private string ReadLoop()
        {
            var sb = new StringBuilder();
            MemoryStream ms = null;
            var buffer = new byte[1608];
            uint readedBytes;
            while (true)
            {
                readedBytes = 0;
                if (!WtsApi32.WTSVirtualChannelRead(_handle, 2000, buffer, (uint) buffer.Length, ref readedBytes))
                {
                    return sb.ToString();
                }

                if (readedBytes > 0)
                {
                    var length = BitConverter.ToInt32(buffer, 0);
                    // Only the low byte of the flags word is kept, so Fail and any higher bits
                    // never reach the First and Last tests.
                    var flags = (WtsApi32.ChannelFlags) (0xff & BitConverter.ToInt32(buffer, 4));
                    // A second First chunk replaces the stream and discards a partly collected
                    // message. Example: chunks flagged First, Middle, Last give three payloads
                    // written in order and a break on the third.
                    if ((flags & WtsApi32.ChannelFlags.First) == WtsApi32.ChannelFlags.First)
                    {
                        ms = new MemoryStream();
                    }

                    if (ms != null)
                    {
                        ms.Write(buffer, 8, (int) readedBytes - 8);
                        if ((flags & WtsApi32.ChannelFlags.Last) == WtsApi32.ChannelFlags.Last)
                        {
                            break;
                        }
                    }
                }
            }
            // This point is reached only through the break, so ms is set; the whole stream is
            // copied out and decoded as UTF-16.
            ms.Position = 0;
            var ret = new byte[ms.Length];
            ms.Read(ret, 0, ret.Length);
            ms.Close();
            sb.Append(Encoding.Unicode.GetString(ret));
            return sb.ToString();
        }

        public bool Write(string input)
        {
            // The string is sent as UTF-16 bytes, the same encoding both read paths decode.
            return Write(Encoding.Unicode.GetBytes(input));
        }

        public bool Write(byte[] input)
        {
            var bytesWritten = 0;
            bool result = WtsApi32.WTSVirtualChannelWrite(_handle, input, input.Length, ref bytesWritten);

            // Returns true only when the call succeeds and reports every byte written, so a
            // partial write counts as failure.
            return result && bytesWritten == input.Length;
        }

        public void Close()
        {
            // Nothing to release when Open never succeeded.
            if (_handle == IntPtr.Zero)
                return;

            WtsApi32.WTSVirtualChannelClose(_handle);

            // Stopping and disposing the timer ends the polling that Open started.
            if (_timer != null)
            {
                _timer.Stop();
                _timer.Dispose();
            }

        }
    }
}
