/*
 * Tests the host as a net.tcp service by sending it messages shaped like the connector's: SOAP 1.2
 * with WS-Addressing over a duplex session, with integraAction, integraMethod and integraEndpoint
 * headers. HostFixture runs one STA thread with a message loop and creates hosts on it through
 * Control.Invoke. It is shared by all the tests in HostTests, and a test that needs its own host
 * starts another one on the same thread. EchoController and TickController serve the Echo/Say
 * action and the scheduled Tick/Count1 action that the tests expect.
 */
using System;
using System.Collections.Specialized;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using valvivex.Integra;
using valvivex.Integra.Commons;
using valvivex.Integra.Controllers;
using valvivex.Integra.Messages;
using valvivex.Integra.Triggers;
using valvivex.Integra.WindowsForms;
using Xunit;
using Message = System.ServiceModel.Channels.Message;

namespace Host.Tests
{
    public class EchoController : Controller
    {
        /// <summary>
        /// The return value becomes the reply body: ciao comes back as eco:ciao.
        /// </summary>
        public string Say(string text)
        {
            return "eco:" + text;
        }
    }

    public class TickController : Controller
    {
        /// <summary>
        /// The test thread polls this count while the trigger increments it, so it is static and
        /// updated with Interlocked.
        /// </summary>
        public static int Count;

        [Trigger(1)]
        public void Count1()
        {
            Interlocked.Increment(ref Count);
        }
    }

    /// <summary>
    /// Hosts run on one UI thread (as Application.Run would run them), on free 127.0.0.1 ports.
    /// </summary>
    public class HostFixture : IDisposable
    {
        private readonly Control _ui;
        public readonly valvivex.IntegraSISS.Host.Host Host;
        public readonly string Endpoint;

        public HostFixture()
        {
            // The control is created on the new thread, so its handle, and with it every Invoke,
            // belongs to that thread. ready holds the constructor back until the handle exists,
            // because Invoke needs one.
            Control ui = null;
            var ready = new ManualResetEvent(false);
            var thread = new Thread(() =>
            {
                ui = new Control();
                ui.CreateControl();
                ready.Set();
                // With no form, Run keeps the message loop going until ExitThread, which Dispose
                // posts through Invoke.
                Application.Run();
            });
            thread.SetApartmentState(ApartmentState.STA);
            // As a background thread, a loop that is never exited cannot keep the test process
            // alive.
            thread.IsBackground = true;
            thread.Start();
            ready.WaitOne();
            _ui = ui;
            this.Host = this.Start(out this.Endpoint);
        }

        /// <summary>
        /// Reserves a free port the same way GatewayFixture.FreePort does, then builds and shows
        /// the host on the UI thread and returns it along with its endpoint. The port may be taken
        /// by another process before the host binds it.
        /// </summary>
        public valvivex.IntegraSISS.Host.Host Start(out string endpoint)
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            var address = endpoint = "net.tcp://127.0.0.1:" + port + "/IntegraSISS/test/A";
            // Invoke waits for the delegate to finish, so the host has been shown by the time
            // Start returns.
            return (valvivex.IntegraSISS.Host.Host)_ui.Invoke(new Func<object>(() =>
            {
                var host = new valvivex.IntegraSISS.Host.Host(address);
                host.Show();
                return host;
            }));
        }

        public void OnUi(Action action)
        {
            _ui.Invoke(action);
        }

        public void Dispose()
        {
            _ui.Invoke(new Action(Application.ExitThread));
        }
    }

    public class HostTests : IClassFixture<HostFixture>
    {
        private readonly HostFixture _fixture;

        public HostTests(HostFixture fixture)
        {
            _fixture = fixture;
        }

        /// <summary>
        /// Sends one message as 005's SendHelper builds it and returns the callback reply.
        /// </summary>
        private static Message Send(string endpoint, string wireAction, string action, object body, out UniqueId messageId)
        {
            var binding = new CustomBinding(new NetTcpBinding());
            binding.Elements.Find<BinaryMessageEncodingBindingElement>().MessageVersion = MessageVersion.Soap12WSAddressing10;
            // A duplex session channel is used because the host answers by sending on the same
            // session, not as a request-reply.
            var factory = binding.BuildChannelFactory<IDuplexSessionChannel>();
            factory.Open();
            var channel = factory.CreateChannel(new EndpointAddress(endpoint));
            channel.Open();
            var message = Message.CreateMessage(MessageVersion.Soap12WSAddressing10, wireAction, body);
            message.Headers.Add(MessageHeader.CreateHeader("integraAction", string.Empty, action));
            message.Headers.Add(MessageHeader.CreateHeader("integraMethod", string.Empty, "SendActionAndWaitResponse"));
            message.Headers.Add(MessageHeader.CreateHeader("integraEndpoint", string.Empty, endpoint));
            // The id is handed back so the caller can compare it with the reply's RelatesTo.
            message.Headers.MessageId = messageId = new UniqueId(Guid.NewGuid());
            channel.Send(message);
            // Waits up to 20 seconds for the host's message; if none arrives, Receive throws
            // instead of returning.
            var reply = channel.Receive(TimeSpan.FromSeconds(20));
            // The reply is copied into a buffer before the channel is aborted, so the message
            // returned to the caller no longer depends on the channel.
            var buffer = reply.CreateBufferedCopy(int.MaxValue);
            channel.Abort();
            factory.Abort();
            return buffer.CreateMessage();
        }

        [Fact]
        public void StartSetsTheContextFromTheEndpoint()
        {
            // No argument: Main returns at once.
            typeof(valvivex.IntegraSISS.Host.Host).Assembly.EntryPoint.Invoke(null, new object[] { new string[0] });

            // Hosts are built on the UI thread, as the fixture's hosts are. A host's endpoint path
            // sets the shared context: .../IntegraSISS/test/B gives project IntegraSISS and type
            // B. An endpoint ending in AMdR makes an MdR host but, as asserted, leaves
            // TipoApplicazione at B.
            _fixture.OnUi(() =>
            {
                using (var host = new valvivex.IntegraSISS.Host.Host("net.tcp://127.0.0.1:1/IntegraSISS/test/B"))
                {
                    Assert.False(host.MdrHost);
                }
                Assert.Equal("IntegraSISS", IntegraContext.Current.ProjectName);
                Assert.Equal("B", IntegraContext.Current.TipoApplicazione);
                using (var host = new valvivex.IntegraSISS.Host.Host("net.tcp://127.0.0.1:1/IntegraSISS/test/AMdR"))
                {
                    Assert.True(host.MdrHost);
                }
                Assert.Equal("B", IntegraContext.Current.TipoApplicazione);
            });
        }

        [Fact]
        public void SendAndWaitActionGetsTheHandlersReply()
        {
            UniqueId id;
            // Echo/Say must reach EchoController.Say, and its result must come back with the reply
            // action and RelatesTo set to the request id.
            var reply = Send(_fixture.Endpoint, "sendandwaitaction", "Echo/Say", "ciao", out id);

            Assert.Equal("onsendandwaitactionreply", reply.Headers.Action);
            Assert.Equal(id, reply.Headers.RelatesTo);
            Assert.Equal("eco:ciao", reply.GetBody<string>());
        }

        [Fact]
        public void SetContextFromTheMdrDispatcherChangesTheContext()
        {
            var context = new StringDictionary();
            var session = Guid.NewGuid().ToString();
            context.Add("SessionId", session);
            context.Add("Channel", "FileSystem");

            UniqueId id;
            // A sendaction still gets an onsendactionreply, and the SessionId and Channel entries
            // of the dictionary must end up in the shared context.
            var reply = Send(_fixture.Endpoint, "sendaction", "AISConnector/SetContext", context, out id);

            Assert.Equal("onsendactionreply", reply.Headers.Action);
            Assert.False(reply.IsFault);
            Assert.Equal(session, IntegraContext.Current.SessionId);
            Assert.Equal("FileSystem", IntegraContext.Current.Channel);
        }

        [Fact]
        public void UnknownActionGetsAFaultReply()
        {
            UniqueId id;
            // An action with no handler must come back as a fault that keeps the reply action and
            // RelatesTo and names the action in its reason.
            var reply = Send(_fixture.Endpoint, "sendandwaitaction", "App/Sconosciuta", null, out id);

            Assert.True(reply.IsFault);
            Assert.Equal("onsendandwaitactionreply", reply.Headers.Action);
            Assert.Equal(id, reply.Headers.RelatesTo);
            Assert.Contains("App/Sconosciuta", MessageFault.CreateFault(reply, int.MaxValue).Reason.GetMatchingTranslation().Text);
        }

        [Fact]
        public void CloseHostRaisesClosedHostAndClosesTheService()
        {
            string endpoint;
            // A separate host on its own port, so closing it leaves the fixture's host running for
            // the other tests.
            var host = _fixture.Start(out endpoint);
            UniqueId id;
            Assert.False(Send(endpoint, "sendandwaitaction", "Echo/Say", "x", out id).IsFault);
            var closed = false;
            host.ClosedHost += (sender, e) => closed = true;

            // CloseHost runs on the UI thread. ClosedHost must have fired by the time Invoke
            // returns, and a later send must fail because nothing is listening any more.
            _fixture.OnUi(host.CloseHost);

            Assert.True(closed);
            Assert.ThrowsAny<Exception>(() => Send(endpoint, "sendandwaitaction", "Echo/Say", "x", out id));
        }

        [Fact]
        public void StartedHostRunsScheduledActions()
        {
            // A host that is not MdR passes its CanExecuteScheduledAction, so its scheduler sends Tick/Count1.
            var deadline = DateTime.Now.AddSeconds(10);
            // Polls for up to 10 seconds because the scheduler fires on its own timing. The count
            // is static, so ticks from any host started in this process also count.
            while (TickController.Count == 0 && DateTime.Now < deadline)
            {
                Thread.Sleep(100);
            }
            Assert.True(TickController.Count > 0);
        }

        [Fact]
        public void BrokerMessageBecomesABalloon()
        {
            MessageBroker.Instance.Publish(NotifyMessage.Show("Messaggio di prova"));

            string text = null;
            // notifyIcon is a private instance field of BaseHost, so it is read by reflection, and
            // its text is then read on the UI thread that owns it.
            var icon = (NotifyIcon)typeof(BaseHost).GetField("notifyIcon", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(_fixture.Host);
            _fixture.OnUi(() => text = icon.BalloonTipText);
            Assert.Equal("Messaggio di prova", text);
        }
    }
}
