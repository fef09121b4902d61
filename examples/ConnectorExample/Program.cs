using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using valvivex.Integra.Connector;
using valvivex.Integra.Connector.Context;

namespace ConnectorExample
{
    /// <summary>
    /// Plays the clinical program: creates the IntegraSISS COM proxy and runs StartHost, SendAction,
    /// SendActionAndWaitResponse and StopHost against the real host (Host.exe beside the connector).
    /// "--mdr" sets MdR: the sends go over the virtual channel to the MdR dispatcher.
    /// </summary>
    static class Program
    {
        static ExampleProxy _proxy;
        static string _endpoint;
        static Process _addIn;

        static int Main(string[] args)
        {
            var mdr = args.Contains("--mdr");
            _endpoint = string.Format("net.tcp://127.0.0.1:{0}/IntegraSISS/{1}/ABC{2}", FreePort(), Environment.UserName, mdr ? "MdR" : "");
            ConnectorContext.Current.IsMdR = mdr;
            if (mdr)
            {
                // The far end of the virtual channel: the client add-in stand-in, reached by the
                // Wtsapi32 stand-in on this port.
                var port = FreePort();
                Environment.SetEnvironmentVariable("VCHANNEL_STUB_PORT", port.ToString());
                var addIn = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VChannelClient.exe");
                _addIn = Process.Start(new ProcessStartInfo("mono", "\"" + addIn + "\" " + port) { UseShellExecute = false });
                for (var tries = 0; ; tries++)
                {
                    try { new TcpClient("127.0.0.1", port).Close(); break; }
                    catch (SocketException) { if (tries == 100) throw; System.Threading.Thread.Sleep(100); }
                }
            }
            _proxy = new ExampleProxy(new Uri(_endpoint));
            AppDomain.CurrentDomain.UnhandledException += OnUnhandledException;

            Step("StartHost(\"ABC\")", () => _proxy.StartHost("ABC"));
            Step("SendAction(\"App/PreloadTransform\", \"<Preload/>\")", () => { _proxy.SendAction("App/PreloadTransform", "<Preload/>"); return "sent"; });
            Step("SendActionAndWaitResponse(\"App/PreloadTransform\", \"<Preload/>\")", () => _proxy.SendActionAndWaitResponse("App/PreloadTransform", "<Preload/>"));
            ShowReply();
            return Finish();
        }

        static void Step(string name, Func<object> call)
        {
            var watch = Stopwatch.StartNew();
            Console.WriteLine("> " + name);
            try
            {
                Console.WriteLine("  returned [" + call() + "] after " + watch.Elapsed.TotalSeconds.ToString("0") + " s");
            }
            catch (Exception ex)
            {
                Console.WriteLine("  " + ex.GetType().Name + ": " + ex.Message + " after " + watch.Elapsed.TotalSeconds.ToString("0") + " s");
            }
        }

        static void ShowReply()
        {
            var reply = _proxy.Agent.Helper.Response;
            if (reply != null)
            {
                Console.WriteLine("  reply received by the connector: " + reply.Headers.Action + ", RelatesTo " + reply.Headers.RelatesTo + (reply.IsFault ? " (fault)" : ""));
            }
        }

        // On Mono the worker thread of RemoteHostAgent.SendActionAndWaitResponse dies with the
        // INTBASE_00001 that follows the duplex Close time-out (see README); the run ends here.
        static void OnUnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            Console.WriteLine("  worker thread ended with " + ((Exception)e.ExceptionObject).Message);
            ShowReply();
            Environment.Exit(Finish());
        }

        static int Finish()
        {
            Step("StopHost(\"ABC\")", () => { _proxy.StopHost("ABC"); return "done"; });
            // Mono cannot match the host process by name and command line (see README): the host
            // started above is ended by its id, found by its endpoint.
            var hosts = Directory.GetDirectories("/proc").Where(d => char.IsDigit(Path.GetFileName(d)[0])).Where(d =>
            {
                try { var cmd = File.ReadAllText(Path.Combine(d, "cmdline")); return cmd.Contains("Host.exe") && cmd.Contains(_endpoint); }
                catch (Exception) { return false; }
            }).Select(d => int.Parse(Path.GetFileName(d))).ToList();
            foreach (var id in hosts)
            {
                Process.GetProcessById(id).Kill();
                Console.WriteLine("host process " + id + " ended");
            }
            if (_addIn != null && !_addIn.HasExited)
            {
                _addIn.Kill();
            }
            // DiscoveryHandle's search thread keeps looping on Mono, so the process ends explicitly.
            Environment.Exit(0);
            return 0;
        }

        static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }
    }

    /// <summary>
    /// The IntegraSISS proxy with its agent built the way GetAgent builds it, but on the net.tcp
    /// endpoint form RemoteHostAgent(Uri) accepts (Mono serves no net.pipe duplex).
    /// </summary>
    class ExampleProxy : IntegraSISSCOMProxy
    {
        public ExampleProxy(Uri endpoint)
        {
            var context = ConnectorContext.Current;
            context.AppCode = "ABC";
            context.ProjectIdentifier = ProjectIdentifier;
            context.ProjectName = ProjectName;
            context.HostName = HostName;
            context.HostPath = Path.GetDirectoryName(Assembly.GetAssembly(typeof(BaseCOMProxy)).Location);
            _agent = new ExampleAgent(endpoint);
        }

        public ExampleAgent Agent
        {
            get { return (ExampleAgent)_agent; }
        }
    }

    class ExampleAgent : RemoteHostAgent
    {
        public ExampleAgent(Uri endpoint) : base(endpoint) { }

        public SendHelper Helper
        {
            get { return Sender; }
        }
    }
}
