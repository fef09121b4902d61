/*
 * Tests three parts of the connector. First, IntegraSISSMdrDispatcher turns an HTML-encoded SOAP
 * 1.2 request into an HTML-encoded reply. Second, RemoteHostAgent launches a host process that
 * then listens at its endpoint. Third, a StudioBridge subclass forwards patient and clinical
 * events to an inner IStudioBridge. Requests are built in memory with the integra headers,
 * serialized to XML without a declaration and HTML-encoded before they reach ExecuteCommand.
 * Answers go the other way: they are decoded and parsed back into messages before being checked.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Web;
using System.Xml;
using valvivex.Integra.Connector;
using valvivex.Integra.Connector.Context;
using Xunit;

namespace Connector.Tests
{
    // These share ConnectorContext.Current, so they run one after the other.
    [CollectionDefinition("context")]
    public class ContextCollection { }

    [Collection("context")]
    public class MdrDispatcherTests
    {
        /// <summary>
        /// Serializes the whole envelope, headers included, to XML and HTML-encodes it, which is
        /// the form ExecuteCommand takes; the tests undo it with HtmlDecode before parsing the
        /// answer.
        /// </summary>
        private static string Encode(Message message)
        {
            var sw = new StringWriter();
            // Disposing the writer flushes it, so sw holds the complete envelope only once the
            // using statement has ended.
            using (var writer = XmlWriter.Create(sw, new XmlWriterSettings { OmitXmlDeclaration = true })) message.WriteMessage(writer);
            return HttpUtility.HtmlEncode(sw.ToString());
        }

        /// <summary>
        /// Builds a sendandwaitaction request with un-namespaced integra headers and a fresh
        /// MessageId, which the reply's RelatesTo must echo. Passing false for withEndpoint leaves
        /// out integraEndpoint so the dispatcher's header check can be exercised.
        /// </summary>
        private static Message Request(string action, bool withEndpoint)
        {
            var request = Message.CreateMessage(MessageVersion.Soap12WSAddressing10, "sendandwaitaction");
            request.Headers.Add(MessageHeader.CreateHeader("integraAction", "", action));
            request.Headers.Add(MessageHeader.CreateHeader("integraMethod", "", "SendActionAndWaitResponse"));
            if (withEndpoint) request.Headers.Add(MessageHeader.CreateHeader("integraEndpoint", "", "net.tcp://127.0.0.1:1/IntegraSISS/test/ABCMdR"));
            request.Headers.MessageId = new UniqueId(Guid.NewGuid());
            return request;
        }

        [Fact]
        public void ExecuteCommand_StopHost_AnswersWithEncodedReplyRelatedToTheRequest()
        {
            var request = Request("App/StopHost", true);
            var answer = new IntegraSISSMdrDispatcher().ExecuteCommand(Encode(request));

            // Parses the decoded answer as a SOAP 1.2 WS-Addressing message, allowing up to 4096
            // bytes of headers. The reply must carry the reply action, relate to the request's id,
            // name the original action in integraRelatesTo and hold a true body.
            var reply = Message.CreateMessage(XmlReader.Create(new StringReader(HttpUtility.HtmlDecode(answer))), 4096, MessageVersion.Soap12WSAddressing10);
            Assert.Equal("onsendandwaitactionreply", reply.Headers.Action);
            Assert.Equal(request.Headers.MessageId, reply.Headers.RelatesTo);
            Assert.Equal("App/StopHost", reply.Headers.GetHeader<string>("integraRelatesTo", ""));
            Assert.True(reply.GetBody<bool>());
        }

        [Fact]
        public void ExecuteCommand_RequiresTheIntegraHeaders()
        {
            // Without integraEndpoint the dispatcher must throw MessageHeaderException out of
            // ExecuteCommand instead of producing an answer.
            Assert.Throws<MessageHeaderException>(() => new IntegraSISSMdrDispatcher().ExecuteCommand(Encode(Request("App/StopHost", false))));
        }
    }

    [Collection("context")]
    public class StartHostTests
    {
        // CONN-1 with the real host of 007 (copied beside the connector). On Mono the handle-table
        // discovery fails (ntdll), so Start returns after its 30 s discovery wait.
        [Fact]
        public void StartHost_LaunchesTheHostAtItsEndpoint()
        {
            // The port was free only at the moment FreePort checked it, so the launched host must
            // bind it before anything else does.
            var port = GatewayFixture.FreePort();
            var endpoint = "net.tcp://127.0.0.1:" + port + "/IntegraSISS/test/ABC";
            var context = ConnectorContext.Current;
            context.ProjectName = "IntegraSISS";
            context.HostName = "Host";
            // HostPath is the test output folder, where the host executable is expected to sit
            // beside the connector assembly.
            context.HostPath = AppDomain.CurrentDomain.BaseDirectory;
            try
            {
                // Start must report success, and the endpoint's port must then accept a TCP
                // connection, showing that the launched host is listening.
                Assert.True(new RemoteHostAgent(new Uri(endpoint)).Start());
                using (var client = new TcpClient())
                {
                    client.Connect("127.0.0.1", port);
                }
            }
            finally
            {
                // StopHost cannot see a host Mono launched (see README), so the test ends it by id.
                foreach (var dir in Directory.GetDirectories("/proc").Where(d => char.IsDigit(Path.GetFileName(d)[0])))
                {
                    string cmdline;
                    // A process can exit or deny access between listing /proc and reading its
                    // cmdline, so such entries are skipped rather than failing the cleanup.
                    try { cmdline = File.ReadAllText(Path.Combine(dir, "cmdline")); } catch (IOException) { continue; } catch (UnauthorizedAccessException) { continue; }
                    // cmdline holds the process arguments. Matching both the executable name and
                    // this run's endpoint, with its unique port, selects only the host this test
                    // started.
                    if (cmdline.Contains("Host.exe") && cmdline.Contains(endpoint))
                    {
                        Process.GetProcessById(int.Parse(Path.GetFileName(dir))).Kill();
                    }
                }
            }
        }
    }

    public class StudioBridgeTests
    {
        private class Recorder : IStudioBridge
        {
            public string Last;
            public object CallerObject { set { Last = "caller"; } }
            public void DiarioClinicoUpdate(string a, string b, string c) { Last = "diario " + c; }
            public void EventoSezioneClinica(string a, string b, string c, string d) { Last = "evento " + c; }
            public void EventoSezioneClinicaValidate(string a, string b, string c, ref bool lCancel) { lCancel = true; }
            public void PatientClose(string x) { Last = "close " + x; }
            public void PatientDelete(string x) { Last = "delete " + x; }
            public void PatientInsert(string x) { Last = "insert " + x; }
            public void PatientOpen(string x) { Last = "open " + x; }
            public void PatientUpdate(string x) { Last = "update " + x; }
            public void ProgramEnd(string x) { }
            public void ProgramStart(string x) { }
            public void SendAction(string a, string x) { }
            public string SendActionAndWaitResponse(string a, string x) { return null; }
            public void SetDebugMode(bool debug) { }
            public string Show() { return null; }
        }

        private class Bridge : StudioBridge
        {
            public Bridge(IStudioBridge inner) : base(inner) { }
            public override void ProgramEnd(string xmlProgramEnd) { }
            public override void ProgramStart(string xmlProgramStart) { }
            public override void SendAction(string action, string xmlSerialization) { }
            public override string SendActionAndWaitResponse(string action, string xmlSerialization) { return null; }
            public override void SetDebugMode(bool debug) { }
            public override string Show() { return null; }
        }

        [Fact]
        public void PatientAndClinicalEvents_ReachTheInnerBridge()
        {
            var inner = new Recorder();
            var bridge = new Bridge(inner);
            bridge.PatientOpen("<p/>");
            Assert.Equal("open <p/>", inner.Last);
            var cancel = false;
            bridge.EventoSezioneClinicaValidate("2", "11", "<s/>", ref cancel);
            Assert.True(cancel);
        }
    }
}
