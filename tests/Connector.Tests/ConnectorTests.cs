/*
 * Drives SendHelper and RemoteHostAgent against the GatewayFixture host, which records every
 * message it gets in Received as "action|method|message id". Each send test lives in its own class
 * so each gets its own fixture and the long closes overlap. ErrorCodeTests needs no host: it uses
 * free ports, a hand-built fault and a missing executable to check which Integra codes and
 * messages come out. Its named collection keeps it from running beside other classes of that
 * collection, since one test changes the process-wide ConnectorContext.Current.
 */
using System;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Xml;
using valvivex.Integra.Connector;
using valvivex.Integra.Connector.Exceptions;
using Xunit;

namespace Connector.Tests
{
    // On Mono every duplex client Close() ends in a TimeoutException after 60 s (see the README),
    // which SendHelper maps to INTBASE_00001 after the message went out and any reply came in.
    // One class per send, so the three 60 s closes run in parallel.
    public abstract class SendTestBase : IClassFixture<GatewayFixture>
    {
        protected readonly GatewayFixture _gateway;

        protected SendTestBase(GatewayFixture gateway)
        {
            _gateway = gateway;
        }

        /// <summary>
        /// A null exception passes, so the test also holds where the close completes without error.
        /// </summary>
        protected static void AssertMonoClose(Exception ex)
        {
            if (ex != null)
            {
                var ie = Assert.IsType<IntegraException>(ex);
                Assert.Equal("[INTBASE_00001] Errore nell'invio del messaggio all'applicazione host.", ie.Message);
            }
        }

    }

    public class SendActionTest : SendTestBase
    {
        public SendActionTest(GatewayFixture gateway) : base(gateway) { }

        [Fact]
        public void SendAction_ReachesHostAsOneWayAction()
        {
            var ex = Record.Exception(() => new SendHelper(_gateway.Endpoint).SendAction("App/Notify", XmlReader.Create(new StringReader("<a/>"))));
            AssertMonoClose(ex);
            // Received is read under its own lock. The entry shows the action arrived via
            // SendAction with a urn:uuid message id.
            lock (GatewayFixture.Received) Assert.Contains(GatewayFixture.Received, r => r.StartsWith("App/Notify|SendAction|urn:uuid:"));
        }

    }

    public class SendAndWaitTest : SendTestBase
    {
        public SendAndWaitTest(GatewayFixture gateway) : base(gateway) { }

        [Fact]
        public void SendActionAndWaitResponse_GetsTheReplyRelatedToItsMessage()
        {
            var sender = new SendHelper(_gateway.Endpoint);
            var response = string.Empty;
            var ex = Record.Exception(() => sender.SendActionAndWaitResponse("App/Echo", XmlReader.Create(new StringReader("<a/>")), ref response));
            AssertMonoClose(ex);
            string sent;
            lock (GatewayFixture.Received) sent = GatewayFixture.Received.Single(r => r.StartsWith("App/Echo|SendActionAndWaitResponse|"));
            // The third field of the recorded entry is the sent message id, which the reply's
            // RelatesTo must repeat.
            Assert.Equal(sent.Split('|')[2], sender.Response.Headers.RelatesTo.ToString());
            // Mono hands out the body reader before its first node (Windows: on it), hence MoveToContent.
            var body = sender.Response.GetReaderAtBodyContents();
            body.MoveToContent();
            Assert.Equal("<reply>App/Echo</reply>", body.ReadOuterXml());
        }

    }

    public class WaitTimeoutTest : SendTestBase
    {
        public WaitTimeoutTest(GatewayFixture gateway) : base(gateway) { }

        [Fact]
        public void SendActionAndWaitResponse_WithoutReply_GivesUpAfterTheWait()
        {
            var sender = new SendHelper(_gateway.Endpoint);
            var response = string.Empty;
            var started = DateTime.UtcNow;
            var ex = Record.Exception(() => sender.SendActionAndWaitResponse("Silent/Wait", XmlReader.Create(new StringReader("<a/>")), ref response));
            // Silent/Wait never answers, so the call blocks for the whole wait. response stays the
            // empty string and Response stays null.
            Assert.True(DateTime.UtcNow - started >= TimeSpan.FromSeconds(59));
            AssertMonoClose(ex);
            Assert.Equal(string.Empty, response);
            Assert.Null(sender.Response);
        }
    }

    [Collection("context")]
    public class ErrorCodeTests
    {
        // Mono reports a refused net.tcp connection as a SocketException (Windows WCF: an
        // EndpointNotFoundException, which maps to INTBASE_00010), so it is wrapped as INTBASE_00001.
        [Fact]
        public void NoHostListening_IsWrappedWithItsCause()
        {
            // FreePort supplies a port nobody listens on, so the connection is refused. The cause
            // is kept as the inner exception.
            var ex = Assert.Throws<IntegraException>(() => new SendHelper("net.tcp://127.0.0.1:" + GatewayFixture.FreePort() + "/IntegraSISS/test/ABC").SendAction("App/Notify"));
            Assert.Equal("INTBASE_00001", ex.Code);
            Assert.Equal("[INTBASE_00001] Errore nell'invio del messaggio all'applicazione host.", ex.Message);
            Assert.IsType<System.Net.Sockets.SocketException>(ex.InnerException);

            // the agent sends on a pool thread: the same error reaches its caller
            string response = null;
            // The agent runs the send on a pool thread, yet its caller still gets INTBASE_00001 as
            // an exception.
            var agent = new RemoteHostAgent(new Uri("net.tcp://127.0.0.1:" + GatewayFixture.FreePort() + "/IntegraSISS/test/ABC"));
            Assert.Equal("INTBASE_00001", Assert.Throws<IntegraException>(() => agent.SendActionAndWaitResponse("App/Echo", ref response)).Code);
        }

        [Fact]
        public void FaultReply_IsINTBASE_00015()
        {
            // A fault reply handed straight to OnSendAction maps to INTBASE_00015.
            var fault = Message.CreateMessage(MessageVersion.Soap12WSAddressing10, MessageFault.CreateFault(FaultCode.CreateReceiverFaultCode("x", ""), "errore"), "onsendactionreply");
            var ex = Assert.Throws<IntegraException>(() => new SendHelper("net.tcp://127.0.0.1:1/x").OnSendAction(fault));
            Assert.Equal("[INTBASE_00015] L'applicazione host ha risposto con un errore.", ex.Message);
        }

        [Fact]
        public void HostExecutableMissing_IsINTCONNECTOR_02000WithProjectName()
        {
            var context = valvivex.Integra.Connector.Context.ConnectorContext.Current;
            context.ProjectName = "IntegraSISS";
            context.HostName = "Host";
            // A fresh GUID-named path under the temp folder does not exist, so Start cannot launch
            // the host. The message names the configured ProjectName.
            context.HostPath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            var agent = new RemoteHostAgent(new Uri("net.tcp://127.0.0.1:1/IntegraSISS/test/ABC"));
            var ex = Assert.Throws<ConnectorException>(() => agent.Start());
            Assert.Equal("[INTCONNECTOR_02000] Impossibile avviare l'applicazione host del progetto IntegraSISS.", ex.Message);
        }
    }
}
