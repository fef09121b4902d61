// Stand-in for the remote-desktop client add-in (the far end of the MDRVCH virtual channel).
// It listens on 127.0.0.1:<port> for the channel connections that the Wtsapi32 stand-in
// (libWtsapi32.so) opens, and for each message (4-byte length + UTF-16 componentRequest envelope)
// it creates the component named by header/component/@progID, calls its ExecuteCommand with the
// body's escaped text and writes the answer back as <componentResponse><body>answer</body>.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Xml.Linq;
using Microsoft.VisualBasic;
using valvivex.Integra.Connector;

namespace VChannelClient
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            // Loads the connector, so CreateObject finds its [ProgId] classes.
            Console.WriteLine("VChannelClient: components in " + typeof(IMdrDispatcher).Assembly.GetName().Name);
            var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
            listener.Start();
            Console.WriteLine("VChannelClient: listening on " + listener.LocalEndpoint);
            while (true)
            {
                var client = listener.AcceptTcpClient();
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }

        private static void Serve(TcpClient client)
        {
            using (client)
            {
                var stream = client.GetStream();
                byte[] data;
                while ((data = ReadFrame(stream)) != null)
                {
                    string answer;
                    try
                    {
                        answer = Execute(Encoding.Unicode.GetString(data));
                    }
                    catch (Exception ex)
                    {
                        Console.WriteLine("VChannelClient: " + ex.GetType().Name + ": " + ex.Message);
                        continue;
                    }
                    var bytes = Encoding.Unicode.GetBytes(answer);
                    try
                    {
                        stream.Write(BitConverter.GetBytes(bytes.Length), 0, 4);
                        stream.Write(bytes, 0, bytes.Length);
                    }
                    catch (IOException)
                    {
                        // The server side closed its channel before the answer was ready.
                        return;
                    }
                }
            }
        }

        public static string Execute(string envelope)
        {
            var request = XElement.Parse(envelope);
            var progId = (string)request.Element("header").Element("component").Attribute("progID");
            var component = (IMdrDispatcher)Interaction.CreateObject(progId);
            Console.WriteLine("VChannelClient: " + progId + " request");
            var answer = component.ExecuteCommand(request.Element("body").FirstNode.ToString());
            return "<componentResponse><body>" + answer + "</body></componentResponse>";
        }

        private static byte[] ReadFrame(Stream stream)
        {
            var length = new byte[4];
            if (!ReadAll(stream, length)) return null;
            var data = new byte[BitConverter.ToInt32(length, 0)];
            return ReadAll(stream, data) ? data : null;
        }

        private static bool ReadAll(Stream stream, byte[] buffer)
        {
            for (int done = 0, n; done < buffer.Length; done += n)
            {
                if ((n = stream.Read(buffer, done, buffer.Length - done)) <= 0) return false;
            }
            return true;
        }
    }
}
