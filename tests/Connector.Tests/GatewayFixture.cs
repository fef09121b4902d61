/*
 * Hosts a net.tcp service implementing IIntegraGatewayWCF on a free loopback port, using
 * binary-encoded SOAP 1.2 with WS-Addressing, for tests that need a gateway to talk to. WCF
 * creates the Gateway instances itself, so what they record goes to the static Received list.
 * Received therefore collects messages from every fixture in the process. Replies go back over the
 * caller's duplex callback channel, not as return values.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Xml.Linq;
using valvivex.Integra.Connector.localgateway;

namespace Connector.Tests
{
    /// <summary>
    /// A gateway of the host's contract on 127.0.0.1 (net.tcp, as the host serves on Mono): records
    /// "action|method|messageId" and answers a send-and-wait with &lt;reply&gt;action&lt;/reply&gt;,
    /// RelatesTo = request MessageId. Actions under "Silent/" get no answer.
    /// </summary>
    public class GatewayFixture : IDisposable
    {
        /// <summary>
        /// Gateway runs with ConcurrencyMode.Multiple, so calls can arrive at the same time; this
        /// is why Gateway adds entries under a lock on the list.
        /// </summary>
        public static readonly List<string> Received = new List<string>();
        private readonly ServiceHost _host;

        public GatewayFixture()
        {
            Endpoint = "net.tcp://127.0.0.1:" + FreePort() + "/IntegraSISS/test/ABC";
            var binding = new CustomBinding(new NetTcpBinding());
            // The CustomBinding exposes NetTcpBinding's binary encoder so its MessageVersion can
            // be set to Soap12WSAddressing10, matching the messages the clients in these tests
            // build.
            binding.Elements.Find<BinaryMessageEncodingBindingElement>().MessageVersion = MessageVersion.Soap12WSAddressing10;
            _host = new ServiceHost(typeof(Gateway));
            _host.AddServiceEndpoint(typeof(IIntegraGatewayWCF), binding, Endpoint);
            _host.Open();
        }

        public string Endpoint { get; private set; }

        /// <summary>
        /// Binds port 0 so the OS picks a free loopback port, reads the port back and releases it.
        /// Another process may take the port before the caller binds it.
        /// </summary>
        public static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        public void Dispose()
        {
            // Abort stops the host at once without waiting for open sessions to close.
            _host.Abort();
        }

        [ServiceBehavior(ConcurrencyMode = ConcurrencyMode.Multiple)]
        public class Gateway : IIntegraGatewayWCF
        {
            public void SendAction(Message request)
            {
                var action = request.Headers.GetHeader<string>("integraAction", "");
                lock (Received) Received.Add(action + "|" + request.Headers.GetHeader<string>("integraMethod", "") + "|" + request.Headers.MessageId);
                // Every message is recorded, but only a sendandwaitaction outside Silent/ is
                // answered. For example, integraAction Echo/Say gets a body of
                // <reply>Echo/Say</reply>.
                if (request.Headers.Action == "sendandwaitaction" && !action.StartsWith("Silent/"))
                {
                    var reply = Message.CreateMessage(MessageVersion.Soap12WSAddressing10, "onsendandwaitactionreply", XmlReader.Create(new StringReader(new XElement("reply", action).ToString())));
                    reply.Headers.RelatesTo = request.Headers.MessageId;
                    // The reply goes to the callback of the current operation's duplex session, so
                    // the client receives it on the same channel it sent from.
                    OperationContext.Current.GetCallbackChannel<IIntegraGatewayWCFCallback>().OnSendActionAndWait(reply);
                }
            }
        }
    }
}
